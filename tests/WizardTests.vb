Imports Gui.Wizard

Public Class WizardTests
    ''' <summary>
    ''' Searches one level inside each child of the wizard, where the navigation buttons sit. It
    ''' returns Nothing when no button has that caption, which lets the NotNull checks test whether
    ''' a button is shown.
    ''' </summary>
    Private Shared Function WizardButton(ByVal wizWizard As Wizard, ByVal strText As String) As Button
        For Each ctlStrip As Control In wizWizard.Controls
            For Each ctlButton As Control In ctlStrip.Controls
                If TypeOf ctlButton Is Button AndAlso ctlButton.Text = strText Then Return DirectCast(ctlButton, Button)
            Next
        Next
        Return Nothing
    End Function

    <Fact>
    Public Sub StepsThroughThePagesSkippingTheEmptySerialPageBothWaysAndFinishCloses()
        Ui.Run(Sub()
                   Dim frmForm = Ui.ShownForm()
                   Dim wizWizard = DirectCast(Ui.GetField(frmForm, "wizard1"), Wizard)
                   Assert.Equal(0, wizWizard.PageIndex)
                   Assert.True(wizWizard.Pages(0).Visible)
                   ' On the first page, Back is disabled.
                   Assert.False(WizardButton(wizWizard, "< Back").Enabled)

                   WizardButton(wizWizard, "Next >").PerformClick()
                   Assert.Equal(1, wizWizard.PageIndex)
                   Assert.True(wizWizard.Pages(1).Visible AndAlso Not wizWizard.Pages(0).Visible)

                   ' The serial page's info text is empty, so Next and Back both pass over it.
                   WizardButton(wizWizard, "Next >").PerformClick()
                   ' Because page 2 is skipped, a single Next from page 1 lands on page 3, the
                   ' first page that shows a Finish button.
                   Assert.Equal(3, wizWizard.PageIndex)
                   Assert.NotNull(WizardButton(wizWizard, "Finish"))
                   WizardButton(wizWizard, "< Back").PerformClick()
                   Assert.Equal(1, wizWizard.PageIndex)

                   ' The pages after the finish page are reached with Next too; the last has no Next.
                   For intPage As Integer = 2 To 6
                       WizardButton(wizWizard, "Next >").PerformClick()
                   Next
                   Assert.Equal(6, wizWizard.PageIndex)
                   Assert.False(WizardButton(wizWizard, "Next >").Enabled)
                   Assert.NotNull(WizardButton(wizWizard, "Cancel"))

                   ' Finish is on page 3, so the index is set back there before clicking it, and
                   ' the click disposes the form.
                   wizWizard.PageIndex = 3
                   WizardButton(wizWizard, "Finish").PerformClick()
                   Assert.True(frmForm.IsDisposed)
               End Sub)
    End Sub
End Class
