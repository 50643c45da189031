Namespace Gui.Wizard
    ''' <summary>
    ''' Shows one of its Pages at a time above a strip with Back, Next and Cancel. Next raises
    ''' CloseFromNext on the page it leaves and ShowFromNext on the page it shows; Back raises
    ''' ShowFromBack. Cancel, or Finish on a finish page, closes the form.
    ''' </summary>
    Public Class Wizard
        Inherits UserControl

        Private ReadOnly m_Pages As New List(Of WizardPage)
        Private m_PageIndex As Integer
        Private ReadOnly pnlButtons As New FlowLayoutPanel
        Private WithEvents cmdBack As New Button
        Private WithEvents cmdNext As New Button
        Private WithEvents cmdCancel As New Button

        Public Sub New()
            pnlButtons.Dock = DockStyle.Bottom
            pnlButtons.Height = 48
            pnlButtons.FlowDirection = FlowDirection.RightToLeft
            pnlButtons.Padding = New Padding(8, 10, 8, 0)
            cmdBack.Text = "< Back"
            cmdNext.Text = "Next >"
            cmdCancel.Text = "Cancel"
            For Each cmdButton As Button In New Button() {cmdCancel, cmdNext, cmdBack}
                cmdButton.Size = New Size(75, 23)
                pnlButtons.Controls.Add(cmdButton)
            Next
            Controls.Add(pnlButtons)
            Size = New Size(571, 355)
        End Sub

        Public ReadOnly Property Pages As List(Of WizardPage)
            Get
                Return m_Pages
            End Get
        End Property

        ''' <summary>
        ''' Shows the page at this index and raises its ShowFromNext when moving forward, or its
        ''' ShowFromBack when moving back.
        ''' </summary>
        Public Property PageIndex As Integer
            Get
                Return m_PageIndex
            End Get
            Set(ByVal value As Integer)
                Dim bolForward As Boolean = value >= m_PageIndex
                m_PageIndex = value
                ShowPage()
                If bolForward Then
                    m_Pages(value).OnShowFromNext()
                Else
                    m_Pages(value).OnShowFromBack()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Does what the Next button does.
        ''' </summary>
        Public Sub [Next]()
            If m_PageIndex >= m_Pages.Count - 1 Then
                Return
            End If
            m_Pages(m_PageIndex).OnCloseFromNext()
            PageIndex = m_PageIndex + 1
        End Sub

        Private Sub ShowPage()
            For i As Integer = 0 To m_Pages.Count - 1
                m_Pages(i).Visible = (i = m_PageIndex)
            Next
            cmdBack.Enabled = m_PageIndex > 0
            cmdNext.Enabled = m_PageIndex < m_Pages.Count - 1
            cmdCancel.Text = If(m_Pages(m_PageIndex).IsFinishPage, "Finish", "Cancel")
        End Sub

        ''' <summary>
        ''' Keeps the button strip docked first, so the pages fill the space above it.
        ''' </summary>
        Protected Overrides Sub OnControlAdded(ByVal e As ControlEventArgs)
            MyBase.OnControlAdded(e)
            pnlButtons.SendToBack()
        End Sub

        ''' <summary>
        ''' Shows the page already chosen, which Form1_Load may have set before this load.
        ''' </summary>
        Protected Overrides Sub OnLoad(ByVal e As EventArgs)
            MyBase.OnLoad(e)
            If m_Pages.Count > 0 Then
                ShowPage()
            End If
        End Sub

        Private Sub cmdBack_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdBack.Click
            PageIndex = m_PageIndex - 1
        End Sub

        Private Sub cmdNext_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdNext.Click
            [Next]()
        End Sub

        Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdCancel.Click
            FindForm().Close()
        End Sub
    End Class
End Namespace
