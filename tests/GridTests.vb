Imports O400ConfigWizard

''' <summary>
''' Both tests load files through Form1's private methods or its download button and check the
''' grids' DataTables, not what the grids display.
''' </summary>
Public Class GridTests
    <Fact>
    Public Sub SettingsAndLanguageStringsFilesLoadIntoTheirGrids()
        Dim strFolder As String = TestFiles.NewFolder()
        Dim strSettings As String = Path.Combine(strFolder, "a.settings")
        ' Setting 8's value is character 1 followed by character &HEF, which must come back from
        ' the grid unchanged.
        File.WriteAllBytes(strSettings, TestFiles.Encrypted(TestFiles.SettingsTable(New Object() {5, "AB"}, New Object() {8, ChrW(1) & ChrW(&HEF)}), "SETTINGS"))
        Dim strTexts As String = Path.Combine(strFolder, "a.newtext")
        File.WriteAllBytes(strTexts, TestFiles.Encrypted(TestFiles.TextsTable(New Object() {1, 20, "Start"}), "TEXT"))
        Ui.Run(Sub()
                   Dim frmForm = Ui.ShownForm()
                   Ui.SetField(frmForm, "strSettings", strSettings)
                   Assert.True(CBool(Ui.CallPrivate(frmForm, "ReadSettingsXml", strSettings)))
                   Dim tblSettings = DirectCast(DirectCast(Ui.GetField(frmForm, "dgvSettings"), DataGridView).DataSource, DataTable)
                   ' The grid has one row for each table row, in file order, so row 1 is setting
                   ' 8.
                   Assert.Equal(2, tblSettings.Rows.Count)
                   Assert.Equal(ChrW(1) & ChrW(&HEF), tblSettings.Rows(1)(PlusOBDCom.STR_VALUE))

                   Assert.True(CBool(Ui.CallPrivate(frmForm, "ReadTextsXml", strTexts)))
                   Dim tblTexts = DirectCast(DirectCast(Ui.GetField(frmForm, "dgvTexts"), DataGridView).DataSource, DataTable)
                   ' The language-strings table has a single row, which the grid shows as row 0.
                   Assert.Equal("Start", tblTexts.Rows(0)(PlusOBDCom.STR_BUTTON_STRING))
                   frmForm.Close()
               End Sub)
    End Sub

    <Fact>
    Public Sub ACorruptSettingsFileOrAPictureWithoutItsImageInAPackageDoesNotStopTheDownload()
        Dim strFolder As String = TestFiles.NewFolder()
        ' The five bytes do not form an encrypted table, and the picture names an image with a
        ' fresh random name that the package does not hold.
        Dim strPackage As String = TestFiles.MakePackage(Path.Combine(strFolder, "corrupt.opf"), New Dictionary(Of String, Byte()) From {
            {"/corrupt.settings", New Byte() {1, 2, 3, 4, 5}},
            {"/a.xpicture", System.Text.Encoding.ASCII.GetBytes("<FileName><File>" & Guid.NewGuid().ToString("N") & ".bin</File><StartAddress>7995392</StartAddress></FileName>")}})
        Ui.Run(Sub()
                   Dim frmForm = Ui.ShownForm()
                   DirectCast(Ui.GetField(frmForm, "SRecordPathText"), TextBox).Text = strPackage
                   Ui.CallPrivate(frmForm, "DownloadButton_Click", Nothing, EventArgs.Empty)
                   Dim strMessages As String = Ui.ControlText(frmForm, "MessageText")
                   ' The settings error and completion both appear, so the download goes on past
                   ' the bad settings part and the picture without its image.
                   Assert.Contains("Error in settings file", strMessages)
                   Assert.Contains("Download to device completed", strMessages)
                   ' A settings file that fails to load leaves dgvSettings without any data
                   ' source.
                   Assert.Null(DirectCast(Ui.GetField(frmForm, "dgvSettings"), DataGridView).DataSource)
                   frmForm.Close()
               End Sub, 60)
    End Sub
End Class
