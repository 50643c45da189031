Public Class MessageTests
    <Fact>
    Public Sub AMessageIsFramedWithEscapesAndADamagedFrameIsRefused()
        ' Destination address 02 03 1B 04 holds all three bytes that a frame escapes.
        Dim bytMessage() As Byte = {48, 2, 3, &H1B, 4, 7, 5, 6, 7, 8, 4, 255, 5, 13, 9}
        Dim objSent As New PlusOBDCom.Message(bytMessage, False)
        Dim bytFrame() As Byte = objSent.ToEscapedBytes()
        Assert.Equal(New Byte() {2, 48, &H1B, &H82, &H1B, &H83, &H1B, &H9B, 4}, bytFrame.Take(9).ToArray())
        Assert.Equal(3, bytFrame.Last())

        ' Source type 7 is not the analyser's, so the payload is everything from byte 10 on.
        Dim objReceived As New PlusOBDCom.Message(bytFrame, True)
        Assert.Equal(bytMessage.Skip(10).ToArray(), objReceived.Payload)
        ' A message followed by its own CRC gives a CRC of 0, 0.
        Assert.Equal(New Byte() {0, 0}, objSent.CalcCRC(objSent.ToBytes()))
        Assert.Equal(New Byte() {&HA0, 1}, objSent.CalcCRC(New Byte() {1}))

        bytFrame(9) = bytFrame(9) Xor CByte(&H10)
        Dim objDamaged As New PlusOBDCom.Message(bytFrame, True)
        Assert.False(objDamaged.Success)
        Assert.Null(objDamaged.Payload)
    End Sub

    <Fact>
    Public Sub AnAnalyserMessageTakesEachStatusFlagFromItsOwnStatusByte()
        ' Source type 41 is the analyser's: command 37, a status block of two bytes, then payload 9.
        Dim objSent As New PlusOBDCom.Message(New Byte() {48, 0, 0, 0, 0, 41, 0, 0, 0, 0, 37, 2, 5, &H80, 9}, False)
        Dim objReceived As New PlusOBDCom.Message(objSent.ToEscapedBytes(), True)
        For Each objMessage As PlusOBDCom.Message In {objSent, objReceived}
            ' A flag's id is its byte's index times 10 plus its bit: bits 0 and 2 of 5, bit 7 of &H80.
            Assert.Equal({0, 2, 17}, objMessage.Status.Cast(Of Integer)())
            Assert.Equal(New Byte() {9}, objMessage.Payload)
        Next
    End Sub
End Class
