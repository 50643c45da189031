Imports System.ComponentModel
Imports System.Threading
Imports O400ConfigWizard

''' <summary>
''' Each test drives a Form1 on the UI thread through Ui, and either the device process from
''' Device.Start or a FakeDevice conversation answers its link; test parallelization is off, so only
''' one test at a time changes the O400_DEVICE_PORT variable that FakeDevice swaps.
''' </summary>
Public Class DownloadTests
    Private Shared Function Bytes(ByVal intCount As Integer) As Byte()
        ' Byte i holds i modulo 256, so a part shows in the device's dumps as a counting run:
        ' Bytes(130) begins 00 01 02, and its byte at offset 64 is 40.
        Return Enumerable.Range(0, intCount).Select(Function(i) CByte(i And &HFF)).ToArray()
    End Function

    ''' <summary>
    ''' The bootloader's side up to the erase: answers the handshake, has an empty log, takes the
    ''' clock and asks for the erase. False when the link is not the bootloader's.
    ''' </summary>
    Private Shared Function Handshake(ByVal stmLink As Stream) As Boolean
        ' Any first byte other than "I" means the connection is not the bootloader's, and the
        ' caller then skips its conversation.
        If stmLink.ReadByte() <> Asc("I") Then Return False
        stmLink.WriteByte(CByte(Asc("A")))
        ' Every byte before "S" is read and dropped, however many arrive.
        Do Until stmLink.ReadByte() = Asc("S")
        Loop
        stmLink.WriteByte(255)
        ' The eight clock bytes are only consumed, so that the next read lines up with the first
        ' erase frame.
        FakeDevice.ReadBytes(stmLink, 8)
        ' After "E" the form sends five-byte erase frames, which the conversation given to
        ' FailedBootload reads.
        stmLink.WriteByte(CByte(Asc("E")))
        Return True
    End Function

    <Fact>
    Public Sub DownloadButtonFlashesConfiguresAndRebootsTheDevice()
        ' Only the first call starts the device process and waits for its "listening" line; later
        ' calls return at once.
        Device.Start()
        Dim strFolder As String = TestFiles.NewFolder()
        ' The picture descriptor's StartAddress 7995392 is &H7A0000, the row where its 70-byte
        ' image is expected below.
        Dim strPackage As String = TestFiles.MakePackage(Path.Combine(strFolder, "device.opf"), New Dictionary(Of String, Byte()) From {
            {"/fw.srecord.srec", System.Text.Encoding.ASCII.GetBytes("03AABBCC" & vbCrLf & "02DDEEFF" & vbCrLf & "0411223344" & vbCrLf)},
            {"/device.settings", TestFiles.Encrypted(TestFiles.SettingsTable(New Object() {5, ChrW(5) & ChrW(1) & ChrW(&H2C)}, New Object() {8, ChrW(8) & ChrW(&H10)}, New Object() {253, "1"}), "SETTINGS")},
            {"/lngFile.xlanguage", Bytes(130)},
            {"/logo.xpicture", System.Text.Encoding.ASCII.GetBytes("<FileName><File>logo.bin</File><StartAddress>7995392</StartAddress></FileName>")},
            {"/logo.bin", Bytes(70)}})
        ' The device process and its line list outlive each test, so the mark limits the checks to
        ' lines printed from here on.
        Dim intMark As Integer = Device.Mark()
        Dim strMessages As String = Nothing
        Ui.Run(Sub()
                   Dim frmForm = Ui.ShownForm()
                   ' MessageText is read as soon as the click handler returns, so the completion
                   ' text checked below must already be there by then.
                   DirectCast(Ui.GetField(frmForm, "SRecordPathText"), TextBox).Text = strPackage
                   Ui.CallPrivate(frmForm, "DownloadButton_Click", Nothing, EventArgs.Empty)
                   strMessages = Ui.ControlText(frmForm, "MessageText")
                   frmForm.Close()
               End Sub, 120)
        ' The device's lines reach the list on OutputDataReceived, after the form has finished, so
        ' the test waits up to 10 s for the picture's last row before reading the rest.
        Assert.True(SpinWait.SpinUntil(Function() Device.Lines(intMark).Any(Function(l) l.StartsWith("flash row 7A0040")), 10000), "The picture's last row did not arrive")

        Dim strDevice As String = String.Join(vbLf, Device.Lines(intMark))
        Assert.Contains("bootloader erase count: 130", strDevice)
        ' A line's count byte says how many of its bytes go out: "02DDEEFF" sends DD EE.
        Assert.Contains("firmware line 1: AA BB CC" & vbLf & "firmware line 2: DD EE" & vbLf & "firmware line 3: 11 22 33 44" & vbLf & "firmware flashed: 3 lines", strDevice)
        ' Only the date of the clock is compared, because the time moves on between sending and
        ' checking.
        Assert.Contains("clock set: " & DateTime.Now.ToString("yyyy-MM-dd"), strDevice)
        ' The values of settings 5 and 8 arrive back to back, in table order.
        Assert.Contains("settings records: 05 01 2C 08 10", strDevice)
        Assert.Contains("command 246: 0A 01", strDevice)
        ' The 130-byte language file is sent in 64-byte rows from 780000, stepping by &H40: 64 +
        ' 64 + 2 = 130, so three messages, the last carrying bytes 80 and 81.
        Assert.Contains("flash row 780000: message 0 of 3, 64 bytes: 00 01 02", strDevice)
        Assert.Contains("flash row 780040: message 1 of 3, 64 bytes: 40 41", strDevice)
        Assert.Contains("flash row 780080: message 2 of 3, 2 bytes: 80 81", strDevice)
        ' The 70-byte image splits the same way into 64 + 6 bytes, its second row at 7A0040
        ' starting with byte 40.
        Assert.Contains("flash row 7A0000: message 0 of 2, 64 bytes", strDevice)
        Assert.Contains("flash row 7A0040: message 1 of 2, 6 bytes: 40 41 42 43 44 45", strDevice)

        Assert.Contains("Connected with O400cfg Date", strMessages)
        Assert.Contains("Settings is changed", strMessages)
        Assert.Contains("Erase number", strMessages)
        ' Completion is also reported after errors, so the absence of the failure text is what
        ' shows that no step broke.
        Assert.DoesNotContain("Download failed", strMessages)
        Assert.Contains("Rebooting device", strMessages)
        Assert.Contains("Download to device completed", strMessages)
    End Sub

    ''' <summary>
    ''' Runs Bootload on a firmware file of the given text against the bootloader conversation,
    ''' which must end it in an error, and returns the messages shown.
    ''' </summary>
    Private Shared Function FailedBootload(ByVal strLines As String, ByVal conversation As Action(Of Stream)) As String
        ' A fresh folder for each call keeps the tests from sharing a firmware file.
        Dim strFirmware As String = Path.Combine(TestFiles.NewFolder(), "fw.srecord.srec")
        File.WriteAllText(strFirmware, strLines)
        Dim strMessages As String = Nothing
        ' Until it is disposed, the FakeDevice points O400_DEVICE_PORT at its own listener, so the
        ' form reaches this conversation instead of the device process.
        Using New FakeDevice(Sub(stmLink) If Handshake(stmLink) Then conversation(stmLink))
            Ui.Run(Sub()
                       Dim frmForm = Ui.ShownForm()
                       ' Setting strFirmware and calling Bootload directly runs only the firmware
                       ' stage, without the download button.
                       Ui.SetField(frmForm, "strFirmware", strFirmware)
                       Ui.CallPrivate(frmForm, "Bootload")
                       ' Messages are pumped until the form sets bolDownloadComplete, which must
                       ' happen on the error path too, or the wait fails after 30 s.
                       Ui.WaitUntil(Function() CBool(Ui.GetField(frmForm, "bolDownloadComplete")), 30)
                       Assert.True(CBool(Ui.GetField(frmForm, "bolBootloadError")))
                       strMessages = Ui.ControlText(frmForm, "MessageText")
                       frmForm.Close()
                   End Sub, 40)
        End Using
        Return strMessages
    End Function

    <Fact>
    Public Sub AnEraseFrameCarriesItsChecksumAndARefusedEraseEndsTheFlash()
        Dim bytFirstErase() As Byte = Nothing
        ' A bootloader that refuses the first erase.
        Dim strMessages As String = FailedBootload("03AABBCC" & vbCrLf, Sub(stmLink)
                                                                          ' The frame is type, three address bytes and
                                                                          ' checksum: &H40 + &H7F + &HF4 + 0 = 435, which is
                                                                          ' 179 modulo 256, and 255 - 179 = 76 = &H4C.
                                                                          bytFirstErase = FakeDevice.ReadBytes(stmLink, 5)
                                                                          ' 0 refuses the erase; the next test answers 128 to
                                                                          ' accept one.
                                                                          stmLink.WriteByte(0)
                                                                          stmLink.ReadByte()
                                                                      End Sub)
        Assert.Contains("Erasing of FLASH failed", strMessages)
        ' Sector &H7FF400 of type &H40; the checksum is 255 less the byte sum, modulo 256.
        Assert.Equal(New Byte() {&H40, &H7F, &HF4, 0, &H4C}, bytFirstErase)
    End Sub

    <Fact>
    Public Sub AFirmwareLineShorterThanItsCountIsReportedAndTheDeviceIsClosed()
        ' The conversation thread sets bolClosed, and SpinUntil polls it after Bootload has
        ' failed.
        Dim bolClosed As Boolean = False
        ' A bootloader that takes every erase up to the last (type 0), then asks for the lines.
        FailedBootload("05AA" & vbCrLf, Sub(stmLink)
                                            Dim bytErase() As Byte
                                            ' Each erase is accepted with 128 until one of type 0
                                            ' arrives.
                                            Do
                                                bytErase = FakeDevice.ReadBytes(stmLink, 5)
                                                stmLink.WriteByte(128)
                                            Loop Until bytErase(0) = 0
                                            ' "R" asks for the lines; once the form reports the
                                            ' short line and closes the link, the next read
                                            ' returns -1.
                                            stmLink.WriteByte(CByte(Asc("R")))
                                            bolClosed = stmLink.ReadByte() = -1
                                        End Sub)
        Assert.True(SpinWait.SpinUntil(Function() bolClosed, 5000), "The device was left open")
    End Sub

    <Fact>
    Public Sub AFlashWriteReplyWithAnotherMessageNumberFailsTheBinaryDownload()
        ' 130 bytes would need three 64-byte rows, but the first reply should stop the download
        ' after one.
        Dim strLanguage As String = Path.Combine(TestFiles.NewFolder(), "lngFile.xlanguage")
        File.WriteAllBytes(strLanguage, Bytes(130))
        Dim intWrites As Integer = 0
        ' Answers the erase, then every row with message number 5.
        Using New FakeDevice(Sub(stmLink)
                                 Do
                                     ' Byte 3 of the payload is the command; 21 is answered as the
                                     ' erase, anything else as a row write.
                                     Dim bytRequest() As Byte = New PlusOBDCom.Message(FakeDevice.ReadFrame(stmLink), True).Payload
                                     Dim bytAnswer() As Byte
                                     If bytRequest(3) = 21 Then
                                         bytAnswer = New Byte() {1, 4, 6, 21, 1, 0}
                                     Else
                                         Interlocked.Increment(intWrites)
                                         ' The last byte, 5, is the message number; the first row
                                         ' sent is message 0, so this reply does not match it.
                                         bytAnswer = New Byte() {1, 4, 7, 17, 0, 0, 5}
                                     End If
                                     Dim bytFrame() As Byte = FakeDevice.ReplyFrame(bytAnswer)
                                     stmLink.Write(bytFrame, 0, bytFrame.Length)
                                 Loop
                             End Sub)
            Ui.Run(Sub()
                       Dim frmForm = Ui.ShownForm()
                       ' The monitor must run for the replies to be read; StopMonitor and the wait
                       ' on bgwMonitor end it before the form closes.
                       Ui.CallPrivate(frmForm, "StartMonitor")
                       Ui.CallPrivate(frmForm, "SendLanguage", strLanguage)
                       Ui.WaitUntil(Function() CBool(Ui.GetField(frmForm, "m_LanguageSent")), 30)
                       Assert.Contains("Download failed and is stopped", Ui.ControlText(frmForm, "MessageText"))
                       Ui.CallPrivate(frmForm, "StopMonitor")
                       Ui.WaitUntil(Function() Not DirectCast(Ui.GetField(frmForm, "bgwMonitor"), BackgroundWorker).IsBusy, 10)
                       frmForm.Close()
                   End Sub, 60)
        End Using
        ' A single write shows that the form sent no further rows after the mismatched reply.
        Assert.Equal(1, intWrites)
    End Sub

    <Fact>
    Public Sub TheMonitorPassesOverAShortMessageAndTakesAFrameThatArrivesInTwoParts()
        ' A one-byte payload is too short to be a reply, and the monitor must pass over it and
        ' still find the next frame.
        Dim bytShort() As Byte = FakeDevice.ReplyFrame(New Byte() {1})
        Dim bytErased() As Byte = FakeDevice.ReplyFrame(New Byte() {1, 4, 6, 21, 7, 0})
        ' Waits until the monitor runs, then pauses in the middle of the second frame.
        Using New FakeDevice(Sub(stmLink)
                                 ' The one-second pause lets StartMonitor begin before any byte
                                 ' arrives.
                                 Thread.Sleep(1000)
                                 stmLink.Write(bytShort, 0, bytShort.Length)
                                 ' The erase reply is split after 12 bytes with a 300 ms gap, so
                                 ' the monitor has to join a frame that arrives in two reads.
                                 stmLink.Write(bytErased, 0, 12)
                                 Thread.Sleep(300)
                                 stmLink.Write(bytErased, 12, bytErased.Length - 12)
                                 ' The blocking read keeps the connection open until the form
                                 ' closes it.
                                 stmLink.ReadByte()
                             End Sub)
            Ui.Run(Sub()
                       Dim frmForm = Ui.ShownForm()
                       Ui.CallPrivate(frmForm, "StartMonitor")
                       ' The 7 at index 4 of the erase payload is the number shown in "Erase
                       ' number 7 OK".
                       Ui.WaitUntil(Function() Ui.ControlText(frmForm, "MessageText").Contains("Erase number 7 OK"), 15)
                       Ui.CallPrivate(frmForm, "StopMonitor")
                       Ui.WaitUntil(Function() Not DirectCast(Ui.GetField(frmForm, "bgwMonitor"), BackgroundWorker).IsBusy, 10)
                       frmForm.Close()
                   End Sub, 30)
        End Using
    End Sub

    <Fact>
    Public Sub LogEntriesAreDecodedFromTheirTenBytes()
        Ui.Run(Sub()
                   Dim frmForm = Ui.ShownForm()
                   ' In the first ten-byte entry, byte 3 (&H3C) is the failed byte, bytes 6 and 7
                   ' (&H04D2 = 1234) give A/D0 as 12.34, and bytes 8 and 9 give R A/D1 as 1 * 256
                   ' + 2 = 258.
                   Dim bytLog() As Byte = {&HAA, 1, 2, &H3C, 4, 5, &H4, &HD2, 1, 2,
                                           1, 0, 0, 0, 0, 0, 0, 0, 0, 0}
                   ' The handler is called directly, first with report 1 carrying one byte, then
                   ' with report 2 carrying the twenty log bytes, in that order.
                   Ui.CallPrivate(frmForm, "bgwDownloader_ProgressChanged", Nothing, New ProgressChangedEventArgs(1, CByte(1)))
                   Ui.CallPrivate(frmForm, "bgwDownloader_ProgressChanged", Nothing, New ProgressChangedEventArgs(2, bytLog))
                   Dim strMessages As String = Ui.ControlText(frmForm, "MessageText")
                   Assert.Contains("Entry nr 1", strMessages)
                   Assert.Contains("Failed Byte = 3C", strMessages)
                   ' The expected number is formatted with the current culture, so the check holds
                   ' whatever the decimal separator is.
                   Assert.Contains("Converted A/D0 = " & (12.34).ToString("G"), strMessages)
                   Assert.Contains("R A/D1 = 258", strMessages)
                   Assert.Contains("Erase on startup", strMessages)
                   Assert.Contains("Set EF2 during startup", strMessages)
                   frmForm.Close()
               End Sub)
    End Sub
End Class
