Imports System.Threading
Imports System.Threading.Tasks
Imports PlusOBDCom

Public Class FrameTests
    ''' <summary>
    ''' Runs the request on a PlusOBDCom over the FTDI channel, as the program joins them, and
    ''' returns the payloads (the bytes from index 10 on) of the frames that reach the device.
    ''' </summary>
    Private Shared Function SentPayloads(ByVal intCount As Integer, ByVal request As Action(Of PlusOBDCom.PlusOBDCom)) As List(Of Byte())
        Dim lstPayloads As New List(Of Byte())
        Using New FakeDevice(Sub(stmLink)
                                 Do
                                     Dim bytPayload() As Byte = New Message(FakeDevice.ReadFrame(stmLink), True).Payload
                                     SyncLock lstPayloads
                                         lstPayloads.Add(bytPayload)
                                     End SyncLock
                                 Loop
                             End Sub)
            Dim chnFtdi As New FTDI()
            Assert.Equal(Channel.ChannelResult.chResults.OK, chnFtdi.OpenPort().Result)
            Assert.True(Task.Run(Sub() request(New PlusOBDCom.PlusOBDCom(chnFtdi))).Wait(10000), "The request did not end")
            Assert.True(SpinWait.SpinUntil(Function() lstPayloads.Count >= intCount, 10000), "The frames did not arrive")
            chnFtdi.ClosePort()
        End Using
        Return lstPayloads
    End Function

    <Fact>
    Public Sub TheDebugRequestIsAModuleFrameOfItsDeclaredLength()
        ' Module 2, 255, the length 4, then command 39.
        Assert.Equal(New Byte() {2, 255, 4, 39}, SentPayloads(1, Sub(objCom) objCom.ReadOBDDebug())(0))
    End Sub

    <Fact>
    Public Sub ASettingThatOverflowsTheFrameGoesInTheNextOne()
        Dim queSettings As New Queue()
        For intFile As Integer = 1 To 4
            queSettings.Enqueue(New O400Setting(O400SettingType.S_SETTINGS_FILE, "file" & intFile))
        Next
        ' 4 file names of 25 bytes end the frame at index 111; this record of 85 would end it at 196.
        queSettings.Enqueue(New O400Setting(O400SettingType.S_ACC_TEST_SEQUENCE, New Byte(83) {}))
        Dim lstPayloads As List(Of Byte()) = SentPayloads(2, Sub(objCom) objCom.SetSettings(queSettings))
        ' Command 244, the records, then &HEF.
        Assert.Equal({102, 87}, lstPayloads.Select(Function(b) b.Length))
        Assert.Equal(&H16, lstPayloads(1)(1))
    End Sub
End Class
