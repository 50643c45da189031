Namespace Gui.Wizard
    ''' <summary>
    ''' Arguments of a wizard page event, such as CloseFromNext.
    ''' </summary>
    Public Class PageEventArgs
        Inherits EventArgs
    End Class
End Namespace
