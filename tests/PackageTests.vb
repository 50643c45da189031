Imports O400ConfigWizard

Public Class PackageTests
    ''' <summary>
    ''' Builds a package with one part of each kind that the opener reports: an srec firmware, an
    ''' encrypted settings table, a 130-byte zeroed language file (Byte(129) is an upper bound, not
    ''' a length) and a picture descriptor naming a file.
    ''' </summary>
    Private Shared Function FourPartPackage(ByVal strFolder As String) As String
        Return TestFiles.MakePackage(Path.Combine(strFolder, "device.opf"), New Dictionary(Of String, Byte()) From {
            {"/fw.srecord.srec", System.Text.Encoding.ASCII.GetBytes("03AABBCC" & vbCrLf)},
            {"/device.settings", TestFiles.Encrypted(TestFiles.SettingsTable(New Object() {5, "AB"}), "SETTINGS")},
            {"/lngFile.xlanguage", New Byte(129) {}},
            {"/logo.xpicture", System.Text.Encoding.ASCII.GetBytes("<FileName><File>logo.bin</File><StartAddress>7864320</StartAddress></FileName>")}})
    End Function

    <Fact>
    Public Sub OpeningAPackageFindsItsFirmwareSettingsLanguageAndPictureParts()
        Dim strPackage As String = FourPartPackage(TestFiles.NewFolder())
        Ui.Run(Sub()
                   Dim frmForm = Ui.ShownForm()
                   ' OpenPackFile is private, so it is reached through reflection inside Ui.Run,
                   ' and its result is cast to Boolean because reflection returns Object.
                   Assert.True(CBool(Ui.CallPrivate(frmForm, "OpenPackFile", strPackage)))
                   Dim strMessages As String = Ui.ControlText(frmForm, "MessageText")
                   Assert.Contains("Found Firmware", strMessages)
                   Assert.Contains("Found Settings file", strMessages)
                   Assert.Contains("Found x-Language file", strMessages)
                   Assert.Contains("Found leading x-Picture file", strMessages)
                   ' The firmware field holds the path of the extracted file rather than its
                   ' contents, so reading its first line proves the srec text survived extraction
                   ' unchanged.
                   Assert.Equal("03AABBCC", File.ReadAllLines(CStr(Ui.GetField(frmForm, "strFirmware")))(0))
                   frmForm.Close()
               End Sub)
    End Sub

    <Fact>
    Public Sub APackageYieldsOnlyItsKnownPartsAndNoPartLeavesTheTempFolder()
        Dim strFolder As String = TestFiles.NewFolder()
        ' The package mixes two srec parts, two xpicture parts and a bin part, so the assertions
        ' below can tell firmware, pictures, other parts and the thumbnail apart.
        Dim strPackage As String = TestFiles.MakePackage(Path.Combine(strFolder, "mixed.opf"), New Dictionary(Of String, Byte()) From {
            {"/a.srec", New Byte() {1}}, {"/b.xpicture", New Byte() {2}}, {"/c.xpicture", New Byte() {3}},
            {"/logo.bin", New Byte() {4}}, {"/thumbnail.srec", New Byte() {5}}})
        ' A thumbnail.srec left in the temp folder by an earlier run is removed first, so the
        ' check that it does not exist proves it was not extracted this time.
        File.Delete(Path.Combine(Path.GetTempPath(), "thumbnail.srec"))
        Ui.Run(Sub()
                   Dim frmForm = Ui.ShownForm()
                   Assert.True(CBool(Ui.CallPrivate(frmForm, "OpenPackFileSilent", strPackage)))
                   ' Of the two srec parts, only a.srec becomes the firmware, extracted under its
                   ' own name at the root of the temp folder.
                   Assert.Equal(Path.Combine(Path.GetTempPath(), "a.srec"), Ui.GetField(frmForm, "strFirmware"))
                   ' With no settings or language part in the package, both fields stay empty
                   ' strings rather than Nothing.
                   Assert.Equal("", Ui.GetField(frmForm, "strSettings"))
                   Assert.Equal("", Ui.GetField(frmForm, "strLanguage"))
                   ' Both xpicture parts are queued, so the queue holds two entries.
                   Assert.Equal(2, DirectCast(Ui.GetField(frmForm, "quePicture"), Queue).Count)
                   ' Parts that are not of a known kind are extracted beside them; thumbnails are not.
                   Assert.Equal(New Byte() {4}, File.ReadAllBytes(Path.Combine(Path.GetTempPath(), "logo.bin")))
                   Assert.False(File.Exists(Path.Combine(Path.GetTempPath(), "thumbnail.srec")))
                   frmForm.Close()
               End Sub)

        Dim strTemp As String = Path.GetTempPath()
        ' GetExtractPath is shared, so it is called on the type; a relative name in a subfolder
        ' resolves to a path that still starts with the temp folder.
        Assert.StartsWith(strTemp, CStr(Ui.CallPrivate(GetType(Form1), "GetExtractPath", strTemp, "sub" & Path.DirectorySeparatorChar & "x.bin")))
        ' A name that climbs out with ".." throws an IOException instead of returning a path
        ' outside the folder.
        Assert.Throws(Of IOException)(Function() Ui.CallPrivate(GetType(Form1), "GetExtractPath", strTemp, ".." & Path.DirectorySeparatorChar & "x.bin"))
    End Sub
End Class
