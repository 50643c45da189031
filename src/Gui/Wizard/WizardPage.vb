Namespace Gui.Wizard
    ''' <summary>
    ''' One page of a Wizard. The wizard raises its events as it leaves or shows the page.
    ''' </summary>
    Public Class WizardPage
        Inherits Panel

        Public Event CloseFromNext As PageEventHandler
        Public Event ShowFromNext As EventHandler
        Public Event ShowFromBack As EventHandler

        ''' <summary>
        ''' On a finish page the wizard's Cancel button reads Finish.
        ''' </summary>
        Public Property IsFinishPage As Boolean

        Friend Sub OnCloseFromNext()
            RaiseEvent CloseFromNext(Me, New PageEventArgs())
        End Sub

        Friend Sub OnShowFromNext()
            RaiseEvent ShowFromNext(Me, EventArgs.Empty)
        End Sub

        Friend Sub OnShowFromBack()
            RaiseEvent ShowFromBack(Me, EventArgs.Empty)
        End Sub
    End Class
End Namespace
