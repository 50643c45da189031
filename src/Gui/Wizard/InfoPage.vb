Namespace Gui.Wizard
    ''' <summary>
    ''' Welcome or closing page: Image at the left, PageTitle large and PageText under it.
    ''' </summary>
    Public Class InfoPage
        Inherits UserControl

        Private m_strPageTitle As String = String.Empty
        Private m_strPageText As String = String.Empty
        Private m_Image As Image

        Public Sub New()
            ' ResizeRedraw repaints the whole control on resize, since every position in OnPaint
            ' depends on Width and Height.
            SetStyle(ControlStyles.ResizeRedraw, True)
        End Sub

        Public Property PageTitle As String
            Get
                Return m_strPageTitle
            End Get
            Set(ByVal value As String)
                m_strPageTitle = value
                Invalidate()
            End Set
        End Property

        Public Property PageText As String
            Get
                Return m_strPageText
            End Get
            Set(ByVal value As String)
                m_strPageText = value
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
            ' The text column starts 16 pixels in and moves right by the image's width when there
            ' is an image.
            Dim intLeft As Integer = 16
            If m_Image IsNot Nothing Then
                ' The image keeps its own width but is stretched to the control's full height.
                e.Graphics.DrawImage(m_Image, 0, 0, m_Image.Width, Height)
                intLeft += m_Image.Width
            End If
            ' The title uses a 16-point bold font in the control's font family, and the Using
            ' block disposes it after drawing.
            Using fntTitle As New Font(Font.FontFamily, 16, FontStyle.Bold)
                ' For example, with Width 500 and a 164-pixel image, intLeft is 180 and the title
                ' box is 304 wide and 40 high.
                e.Graphics.DrawString(m_strPageTitle, fntTitle, Brushes.Black, New RectangleF(intLeft, 16, Width - intLeft - 16, 40))
            End Using
            ' The text box runs from y 64 to 16 pixels above the bottom.
            e.Graphics.DrawString(m_strPageText, Font, Brushes.Black, New RectangleF(intLeft, 64, Width - intLeft - 16, Height - 80))
        End Sub
    End Class
End Namespace
