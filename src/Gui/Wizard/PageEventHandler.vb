' Defines the method signature that handlers of wizard page events must match.
Namespace Gui.Wizard
    Public Delegate Sub PageEventHandler(ByVal sender As Object, ByVal e As PageEventArgs)
End Namespace
