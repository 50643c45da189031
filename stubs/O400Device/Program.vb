Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' Stand-in for the O400 device, reached through the FTDI driver stand-in (stubs/FTD2XX). It
''' listens on 127.0.0.1, port O400_DEVICE_PORT (4400 when unset), and answers one conversation per
''' connection: the bootloader's, which starts with "I", or the OBDp frames, which start with STX.
''' It keeps its log, clock, flash, settings and language strings while it runs, and prints one line
''' for each thing it receives.
''' </summary>
Module Program
    Private Const STX As Byte = 2
    Private Const ETX As Byte = 3
    Private Const ESC As Byte = &H1B
    ''' <summary>
    ''' Module and command numbers of the frames it answers.
    ''' </summary>
    Private Const GP_MODULE As Byte = 4
    Private Const READ_RTC As Byte = 12
    Private Const WRITE_RTC As Byte = 13
    Private Const WRITE_FLASH As Byte = 17
    Private Const ERASE_FLASH As Byte = 21
    Private Const WRITE_SETTINGS As Byte = 30
    Private Const SET_SETUP_PARAM As Byte = 246
    Private Const SET_STRING_INFO As Byte = 9

    Private ReadOnly m_Lock As New Object
    Private ReadOnly m_Log As New List(Of Byte())
    Private ReadOnly m_Flash As New Dictionary(Of Integer, Byte())
    Private ReadOnly m_Settings As New List(Of Byte)
    Private ReadOnly m_LanguageStrings As New List(Of String)
    Private m_ClockOffset As TimeSpan
    Private m_intFlashErases As Integer
    Private ReadOnly m_CrcTable As Integer() = CrcTable()

    Sub Main()
        Dim intPort As Integer = CInt(If(Environment.GetEnvironmentVariable("O400_DEVICE_PORT"), "4400"))
        Dim lsnDevice As New TcpListener(IPAddress.Loopback, intPort)
        lsnDevice.Start()
        Say("O400 device stand-in listening on 127.0.0.1:" & intPort)
        Do
            Dim tcpLink As TcpClient = lsnDevice.AcceptTcpClient()
            tcpLink.NoDelay = True
            Dim thrConversation As New Thread(Sub() Converse(tcpLink))
            thrConversation.IsBackground = True
            thrConversation.Start()
        Loop
    End Sub

    Private Sub Say(ByVal strLine As String)
        SyncLock m_Lock
            Console.WriteLine(strLine)
        End SyncLock
    End Sub

    Private Function Hex(ByVal bytData As IEnumerable(Of Byte)) As String
        Return String.Join(" ", bytData.Select(Function(b) b.ToString("X2")))
    End Function

    Private Sub Converse(ByVal tcpLink As TcpClient)
        Using tcpLink
            Dim stmLink As NetworkStream = tcpLink.GetStream()
            Try
                Dim bytFirst As Byte = ReadByte(stmLink)
                If bytFirst = Asc("I") Then
                    Bootloader(stmLink)
                ElseIf bytFirst = STX Then
                    Frames(stmLink)
                End If
            Catch ex As EndOfStreamException
            Catch ex As IOException
            End Try
        End Using
    End Sub

    Private Function ReadByte(ByVal stmLink As Stream) As Byte
        Dim intByte As Integer = stmLink.ReadByte()
        If intByte < 0 Then Throw New EndOfStreamException()
        Return CByte(intByte)
    End Function

    Private Function ReadBytes(ByVal stmLink As Stream, ByVal intCount As Integer) As Byte()
        Dim bytData(intCount - 1) As Byte
        For i As Integer = 0 To intCount - 1
            bytData(i) = ReadByte(stmLink)
        Next
        Return bytData
    End Function

#Region "Bootloader"
    ''' <summary>
    ''' I/A, S, the log, the clock, E, the erase frames, R, then the firmware lines until a 0 count.
    ''' A 0 right after the log ends a log-only session.
    ''' </summary>
    Private Sub Bootloader(ByVal stmLink As Stream)
        stmLink.WriteByte(CByte(Asc("A")))
        Dim bytNext As Byte
        Do
            bytNext = ReadByte(stmLink)
        Loop While bytNext = Asc("I")
        If bytNext <> Asc("S") Then Return
        SendLog(stmLink)

        bytNext = ReadByte(stmLink)
        If bytNext = 0 Then
            Say("bootloader: log read")
            Return
        End If
        Dim bytClock() As Byte = ReadBytes(stmLink, 7)
        Say(String.Format("bootloader clock: {0:X2} 20{1:00}-{2:00}-{3:00} {4:00}:{5:00}", bytNext, bytClock(0), bytClock(1), bytClock(2), bytClock(3), bytClock(4)))

        stmLink.WriteByte(CByte(Asc("E")))
        Dim intErases As Integer = 0
        Do
            Dim bytErase() As Byte = ReadBytes(stmLink, 5)
            Dim bolValid As Boolean = ((255 - (CInt(bytErase(0)) + bytErase(1) + bytErase(2) + bytErase(3))) And &HFF) = bytErase(4)
            stmLink.WriteByte(If(bolValid, CByte(128), CByte(0)))
            If Not bolValid Then
                Say("bootloader erase refused, checksum wrong: " & Hex(bytErase))
                Continue Do
            End If
            intErases += 1
            If bytErase(0) = 0 Then Exit Do
        Loop
        Say("bootloader erase count: " & intErases)

        stmLink.WriteByte(CByte(Asc("R")))
        Dim intLines As Integer = 0
        Dim intBytes As Integer = 0
        Do
            Dim bytCount As Byte = ReadByte(stmLink)
            If bytCount = 0 Then Exit Do
            Dim bytLine() As Byte = ReadBytes(stmLink, bytCount)
            stmLink.WriteByte(128)
            intLines += 1
            intBytes += bytCount
            Say("firmware line " & intLines & ": " & Hex(bytLine))
        Loop
        Say("firmware flashed: " & intLines & " lines, " & intBytes & " bytes")
        SyncLock m_Lock
            ' Event &H55 (erase after startup); byte 1 holds the low byte of the line count.
            If m_Log.Count < 255 Then m_Log.Add(New Byte() {&H55, CByte(intLines And &HFF), 0, 0, 0, 0, 0, 0, 0, 0})
        End SyncLock
    End Sub

    ''' <summary>
    ''' A count byte, 255 when the log is empty, else the entry count less one; then the 10-byte
    ''' entries and one closing byte.
    ''' </summary>
    Private Sub SendLog(ByVal stmLink As Stream)
        Dim lstLog As New List(Of Byte)
        SyncLock m_Lock
            If m_Log.Count = 0 Then
                lstLog.Add(255)
            Else
                lstLog.Add(CByte(m_Log.Count - 1))
                For Each bytEntry As Byte() In m_Log
                    lstLog.AddRange(bytEntry)
                Next
                lstLog.Add(0)
            End If
        End SyncLock
        stmLink.Write(lstLog.ToArray(), 0, lstLog.Count)
    End Sub
#End Region

#Region "Frames"
    ''' <summary>
    ''' Table-driven CRC-16, high byte first: entry 1 is &amp;HA001, entry 2x is entry x shifted
    ''' left once, XOR &amp;HA001 when bit 15 was set, and entry x XOR y is entry x XOR entry y.
    ''' </summary>
    Private Function CrcTable() As Integer()
        Dim intTable(255) As Integer
        Dim intBit As Integer = &HA001
        Dim intPower As Integer = 1
        Do While intPower < 256
            For i As Integer = 0 To intPower - 1
                intTable(intPower + i) = intBit Xor intTable(i)
            Next
            intBit = ((intBit << 1) And &HFFFF) Xor If((intBit And &H8000) <> 0, &HA001, 0)
            intPower *= 2
        Loop
        Return intTable
    End Function

    Private Function Crc(ByVal bytData As IList(Of Byte), ByVal intCount As Integer) As Integer
        Dim intCrc As Integer = 0
        For i As Integer = 0 To intCount - 1
            intCrc = ((intCrc << 8) And &HFFFF) Xor m_CrcTable(((intCrc >> 8) Xor bytData(i)) And &HFF)
        Next
        Return intCrc
    End Function

    ''' <summary>
    ''' Reads frames, STX first (already read for the first frame), until the link closes.
    ''' </summary>
    Private Sub Frames(ByVal stmLink As Stream)
        Do
            Dim lstMessage As New List(Of Byte)
            Dim bytNext As Byte = ReadByte(stmLink)
            Do Until bytNext = ETX
                If bytNext = STX Then
                    lstMessage.Clear()
                ElseIf bytNext = ESC Then
                    lstMessage.Add(ReadByte(stmLink) Xor CByte(&H80))
                Else
                    lstMessage.Add(bytNext)
                End If
                bytNext = ReadByte(stmLink)
            Loop
            If lstMessage.Count > 13 AndAlso Crc(lstMessage, lstMessage.Count) = 0 Then
                Dim bytReply() As Byte = Answer(lstMessage.GetRange(0, lstMessage.Count - 2))
                If bytReply IsNot Nothing Then
                    Dim bytFrame() As Byte = Frame(lstMessage, bytReply)
                    stmLink.Write(bytFrame, 0, bytFrame.Length)
                End If
            Else
                Say("frame refused, CRC wrong: " & Hex(lstMessage))
            End If
            Do Until ReadByte(stmLink) = STX
            Loop
        Loop
    End Sub

    ''' <summary>
    ''' The reply to a frame from the PC, addressed back to it with source type 48, so that the
    ''' program takes the bytes from index 10 on as the payload: destination module, source module,
    ''' length (header included), command, data.
    ''' </summary>
    Private Function Frame(ByVal lstRequest As List(Of Byte), ByVal bytReply() As Byte) As Byte()
        Dim lstMessage As New List(Of Byte)
        lstMessage.Add(lstRequest(5))
        lstMessage.AddRange(lstRequest.GetRange(6, 4))
        lstMessage.Add(48)
        lstMessage.AddRange(lstRequest.GetRange(1, 4))
        lstMessage.AddRange(bytReply)
        Dim intCrc As Integer = Crc(lstMessage, lstMessage.Count)
        lstMessage.Add(CByte(intCrc >> 8))
        lstMessage.Add(CByte(intCrc And &HFF))
        Dim lstFrame As New List(Of Byte) From {STX}
        For Each bytByte As Byte In lstMessage
            If bytByte = STX OrElse bytByte = ETX OrElse bytByte = ESC Then
                lstFrame.Add(ESC)
                lstFrame.Add(bytByte Xor CByte(&H80))
            Else
                lstFrame.Add(bytByte)
            End If
        Next
        lstFrame.Add(ETX)
        Return lstFrame.ToArray()
    End Function

    ''' <summary>
    ''' Keeps what a message carries and returns the reply's module payload, or Nothing when the
    ''' device does not answer it. Module frames hold the module at 10, 255 at 11, the length at 12
    ''' and the command at 13; command frames hold the command at 10.
    ''' </summary>
    Private Function Answer(ByVal lstMessage As List(Of Byte)) As Byte()
        If lstMessage(11) <> 255 Then
            If lstMessage(10) = SET_SETUP_PARAM AndAlso lstMessage(11) = SET_STRING_INFO Then
                Dim intLength As Integer = lstMessage(16) - 1
                Dim strText As String = System.Text.Encoding.GetEncoding(1252).GetString(lstMessage.GetRange(17, intLength).ToArray())
                Dim strLine As String = String.Format("language string: language {0}, button {1}, ""{2}""", lstMessage(12) * 256 + lstMessage(13), lstMessage(14) * 256 + lstMessage(15), strText)
                SyncLock m_Lock
                    m_LanguageStrings.Add(strLine)
                End SyncLock
                Say(strLine)
            Else
                Say("command " & lstMessage(10) & ": " & Hex(lstMessage.Skip(11)))
            End If
            Return Nothing
        End If

        Dim bytCommand As Byte = lstMessage(13)
        Dim lstData As List(Of Byte) = lstMessage.GetRange(14, lstMessage.Count - 14)
        If lstMessage(10) <> GP_MODULE Then
            Say("module " & lstMessage(10) & " command " & bytCommand & ": " & Hex(lstData))
            Return Nothing
        End If
        Select Case bytCommand
            Case WRITE_RTC
                Dim datSet As New DateTime(2000 + lstData(0), lstData(1), lstData(3), lstData(4), lstData(5), lstData(6))
                SyncLock m_Lock
                    m_ClockOffset = datSet - DateTime.Now
                End SyncLock
                Say("clock set: " & datSet.ToString("yyyy-MM-dd HH:mm:ss"))
                Return New Byte() {1, GP_MODULE, 5, WRITE_RTC, 0}
            Case READ_RTC
                Dim datNow As DateTime
                SyncLock m_Lock
                    datNow = DateTime.Now + m_ClockOffset
                End SyncLock
                Say("clock read: " & datNow.ToString("yyyy-MM-dd HH:mm:ss"))
                Return New Byte() {1, GP_MODULE, 11, READ_RTC, CByte(datNow.Year - 2000), CByte(datNow.Month), CByte(datNow.DayOfWeek),
                                   CByte(datNow.Day), CByte(datNow.Hour), CByte(datNow.Minute), CByte(datNow.Second)}
            Case WRITE_SETTINGS
                ' The records run up to the closing &HEF; the length at index 12 counts from index
                ' 10 through the &HEF.
                Dim lstRecords As List(Of Byte) = lstData.GetRange(0, lstMessage(12) - 5)
                SyncLock m_Lock
                    m_Settings.AddRange(lstRecords)
                End SyncLock
                Say("settings records: " & Hex(lstRecords))
                Return New Byte() {1, GP_MODULE, 5, WRITE_SETTINGS, 0}
            Case ERASE_FLASH
                Dim intErase As Integer
                SyncLock m_Lock
                    m_intFlashErases += 1
                    intErase = m_intFlashErases
                End SyncLock
                Say("flash erase " & intErase & ", address type " & lstData(0))
                Return New Byte() {1, GP_MODULE, 6, ERASE_FLASH, CByte(intErase And &HFF), 0}
            Case WRITE_FLASH
                Dim intAddress As Integer = lstData(0) * 65536 + lstData(1) * 256 + lstData(2)
                Dim bytRow() As Byte = lstData.GetRange(7, lstData.Count - 7).ToArray()
                SyncLock m_Lock
                    m_Flash(intAddress) = bytRow
                End SyncLock
                Say(String.Format("flash row {0:X6}: message {1} of {2}, {3} bytes: {4}", intAddress, lstData(3) * 256 + lstData(4), lstData(5) * 256 + lstData(6), bytRow.Length, Hex(bytRow)))
                Return New Byte() {1, GP_MODULE, 7, WRITE_FLASH, 0, lstData(3), lstData(4)}
        End Select
        Say("module 4 command " & bytCommand & ": " & Hex(lstData))
        Return Nothing
    End Function
#End Region
End Module
