Imports System.Threading
Imports Gui.Wizard

Public Class PageTests
    ''' <summary>
    ''' The page index is set directly, without stepping through the wizard, and the named button
    ''' field is then clicked, so its handler runs as if that page were open.
    ''' </summary>
    Private Shared Sub Click(ByVal frmForm As Form, ByVal intPage As Integer, ByVal strButton As String)
        DirectCast(Ui.GetField(frmForm, "wizard1"), Wizard).PageIndex = intPage
        DirectCast(Ui.GetField(frmForm, strButton), Button).PerformClick()
    End Sub

    <Fact>
    Public Sub TheLanguagePageSendsEachLoadedStringInOrder()
        Device.Start()
        Dim strTexts As String = Path.Combine(TestFiles.NewFolder(), "a.newtext")
        ' The encrypted text table holds two records of language, button and text, written in the
        ' order the device is expected to receive them.
        File.WriteAllBytes(strTexts, TestFiles.Encrypted(TestFiles.TextsTable(New Object() {1, 20, "Start"}, New Object() {2, 300, "Stopp"}), "TEXT"))
        ' The mark is taken after setup, so Device.Lines returns only the lines logged after this
        ' point.
        Dim intMark As Integer = Device.Mark()
        Ui.Run(Sub()
                   Dim frmForm = Ui.ShownForm()
                   Ui.CallPrivate(frmForm, "ReadTextsXml", strTexts)
                   ' Page 4 is the language page; ReadTextsXml must run first, or there are no
                   ' loaded strings to send.
                   Click(frmForm, 4, "cmdSendStrings")
                   frmForm.Close()
               End Sub)
        ' The device log is filled outside the test's control, so SpinUntil polls for up to 10000
        ' ms until both language lines have arrived.
        Assert.True(SpinWait.SpinUntil(Function() Device.Lines(intMark).Where(Function(l) l.StartsWith("language string")).Count() = 2, 10000), "The strings did not arrive")
        ' The asserted order matches the order of the records in the file; the doubled quotes are
        ' VB escapes for one quote each.
        Assert.Equal({"language string: language 1, button 20, ""Start""", "language string: language 2, button 300, ""Stopp"""},
                     Device.Lines(intMark).Where(Function(l) l.StartsWith("language string")))
    End Sub

    <Fact>
    Public Sub TheSettingsPageSendsALoadedTableWithoutADownloadBeforeItInFramesOfTheirOwnLength()
        Device.Start()
        Dim strSettings As String = Path.Combine(TestFiles.NewFolder(), "a.settings")
        ' The last record does not fit in the frame of the others, so it goes in a second frame.
        File.WriteAllBytes(strSettings, TestFiles.Encrypted(TestFiles.SettingsTable(New Object() {5, ChrW(5) & ChrW(0) & ChrW(&H3C)}, New Object() {8, ChrW(8) & ChrW(&H12)},
            New Object() {238, ChrW(238) & New String("A"c, 100)}, New Object() {238, ChrW(238) & New String("B"c, 100)}), "SETTINGS"))
        Dim intMark As Integer = Device.Mark()
        Ui.Run(Sub()
                   Dim frmForm = Ui.ShownForm()
                   ' The path field is set directly and the table is read from it, so sending
                   ' starts from a loaded table with no download step before it.
                   Ui.SetField(frmForm, "strSettings", strSettings)
                   Ui.CallPrivate(frmForm, "ReadSettingsXml", strSettings)
                   Click(frmForm, 5, "cmdSendSettings")
                   frmForm.Close()
               End Sub)
        ' The first frame joins the records for 5, 8 and the first 238 as hex: 3 + 2 + 101 = 106
        ' bytes, with 0x41 for each "A".
        Dim strFirst As String = "settings records: 05 00 3C 08 12 EE" & String.Concat(Enumerable.Repeat(" 41", 100))
        ' The test waits for the second frame, which holds the 101-byte record of "B"s (0x42)
        ' alone, then checks that the first frame was logged too.
        Assert.True(SpinWait.SpinUntil(Function() Device.Lines(intMark).Contains("settings records: EE" & String.Concat(Enumerable.Repeat(" 42", 100))), 10000), "The settings did not arrive")
        Assert.Contains(strFirst, Device.Lines(intMark))
    End Sub

    <Fact>
    Public Sub ACustomerFileHoldsTheChosenFilesAndOpensAsAPackage()
        Dim strFolder As String = TestFiles.NewFolder()
        Dim strFirmware As String = Path.Combine(strFolder, "fw.srecord.srec")
        File.WriteAllText(strFirmware, "03AABBCC" & vbCrLf)
        Dim strSettings As String = Path.Combine(strFolder, "device.settings")
        File.WriteAllBytes(strSettings, New Byte() {1, 2, 3})
        Ui.Run(Sub()
                   Dim frmForm = Ui.ShownForm()
                   DirectCast(Ui.GetField(frmForm, "txtCustFirmware"), TextBox).Text = strFirmware
                   DirectCast(Ui.GetField(frmForm, "txtCustSettings"), TextBox).Text = strSettings
                   ' Page 6 is the customer page. The output name comes from the firmware name
                   ' with its last extension replaced, so fw.srecord.srec gives fw.srecord.opf in
                   ' the same folder.
                   Click(frmForm, 6, "cmdMakeCustomerFile")
                   Dim strOutput As String = Ui.ControlText(frmForm, "txtCustOutput")
                   Assert.Equal(Path.Combine(strFolder, "fw.srecord.opf"), strOutput)

                   ' Opening the written file as a package is a round trip: the firmware text and
                   ' the settings bytes come back as they were, and the language, which was never
                   ' chosen, stays empty.
                   Assert.True(CBool(Ui.CallPrivate(frmForm, "OpenPackFileSilent", strOutput)))
                   Assert.Equal("03AABBCC" & vbCrLf, File.ReadAllText(CStr(Ui.GetField(frmForm, "strFirmware"))))
                   Assert.Equal(New Byte() {1, 2, 3}, File.ReadAllBytes(CStr(Ui.GetField(frmForm, "strSettings"))))
                   Assert.Equal("", Ui.GetField(frmForm, "strLanguage"))
                   frmForm.Close()
               End Sub)
    End Sub

    <Fact>
    Public Sub AnEmptyCustomerPageWritesNothingAndSaysSo()
        ' The caption is captured by the closure and checked only after Ui.Run returns.
        Dim strCaption As String = Nothing
        Ui.Run(Sub()
                   Dim frmForm = Ui.ShownForm()
                   ' Closes the message box once it shows.
                   Dim tmrAnswer As New Windows.Forms.Timer With {.Interval = 50}
                   ' PerformClick blocks while the message box is modal, but the timer still ticks
                   ' on the UI thread, so it can find the one form that is not Form1, record its
                   ' caption and close it.
                   AddHandler tmrAnswer.Tick, Sub()
                                                  For Each frmOpen As Form In Application.OpenForms
                                                      If TypeOf frmOpen IsNot O400ConfigWizard.Form1 Then
                                                          strCaption = frmOpen.Text
                                                          tmrAnswer.Stop()
                                                          frmOpen.Close()
                                                          Exit For
                                                      End If
                                                  Next
                                              End Sub
                   tmrAnswer.Start()
                   Click(frmForm, 6, "cmdMakeCustomerFile")
                   tmrAnswer.Dispose()
                   Assert.Equal("", Ui.ControlText(frmForm, "txtCustOutput"))
                   frmForm.Close()
               End Sub)
        Assert.Equal("Make customer file", strCaption)
    End Sub
End Class
