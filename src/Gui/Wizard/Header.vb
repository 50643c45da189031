Namespace Gui.Wizard
    ''' <summary>
    ''' Page header: Title in bold, Description under it and Image at the right.
    ''' </summary>
    Public Class Header
        Inherits UserControl

        Private m_strTitle As String = String.Empty
        Private m_strDescription As String = String.Empty
        Private m_Image As Image

        Public Sub New()
            ' ResizeRedraw makes every resize repaint the whole control, because OnPaint lays
            ' everything out from the current Width and Height.
            SetStyle(ControlStyles.ResizeRedraw, True)
        End Sub

        Public Property Title As String
            Get
                Return m_strTitle
            End Get
            Set(ByVal value As String)
                m_strTitle = value
                ' Each setter invalidates, so the next paint shows the new value without the
                ' caller having to refresh.
                Invalidate()
            End Set
        End Property

        Public Property Description As String
            Get
                Return m_strDescription
            End Get
            Set(ByVal value As String)
                m_strDescription = value
                Invalidate()
            End Set
        End Property

        Public Property Image As Image
            Get
                Return m_Image
            End Get
            Set(ByVal value As Image)
                m_Image = value
                Invalidate()
            End Set
        End Property

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            ' For example, with Width 500 and a 48-pixel image, the text width is 500 - 24 - (48 +
            ' 8) = 420.
            Dim intTextWidth As Integer = Width - 24
            If m_Image IsNot Nothing Then
                ' The image sits 8 pixels from the right edge and is centred vertically by integer
                ' division, so Height 60 and an image 48 high give y = 6.
                e.Graphics.DrawImage(m_Image, Width - m_Image.Width - 8, (Height - m_Image.Height) \ 2)
                intTextWidth -= m_Image.Width + 8
            End If
            Using fntTitle As New Font(Font, FontStyle.Bold)
                e.Graphics.DrawString(m_strTitle, fntTitle, Brushes.Black, 8, 8)
            End Using
            ' The description wraps inside this rectangle, which starts below the title line.
            e.Graphics.DrawString(m_strDescription, Font, Brushes.Black, New RectangleF(16, 26, intTextWidth, Height - 28))
            e.Graphics.DrawLine(SystemPens.ControlDark, 0, Height - 1, Width, Height - 1)
        End Sub
    End Class
End Namespace
