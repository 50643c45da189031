' Decodes the device list, opens and configures one USB serial adapter through the FTDI D2XX
' driver calls, and moves framed bytes over it as a Channel. OpenPort keeps the devices whose
' description contains "PLUSOBD" and probes each with Initialize, which configures the device and
' then closes it. OpenPort then reopens the first device that passed, by its serial number. Send
' writes escaped message bytes under a process-wide mutex and returns a zero placeholder. Monitor
' blocks until one STX…ETX frame has arrived and returns it. Send and Monitor reopen by the stored
' serial when the driver reports the device not opened, so OpenPort has to succeed first.
Option Strict On

Imports System.Threading

Namespace PlusOBDCom
    Public Class FTDI
        Inherits Channel

        ''' <summary>
        ''' Shared, so this one lock covers every FTDI instance in the process; of the methods here,
        ''' only Send takes it.
        ''' </summary>
        Private Shared m_mut As New Mutex
        ''' <summary>
        ''' Filled by FT_CreateDeviceInfoList in OpenPort and used as the bound of the enumeration
        ''' loop.
        ''' </summary>
        Private m_intDeviceCount As Integer
        Private m_intDeviceIndex As Integer
        ''' <summary>
        ''' Serial of the device OpenPort chose; Send and Monitor reopen by it, so it stays Nothing
        ''' until OpenPort succeeds.
        ''' </summary>
        Private m_strSerialNumber As String

        ''' <summary>
        ''' Probes one device: opens it, resets it, purges both buffers, sets 115200 baud, 8 data
        ''' bits with zero codes for stop bits and parity, and 50 ms read / 1000 ms write timeouts,
        ''' then closes it. A failing step closes the handle and returns that stage's error code
        ''' plus the driver status, e.g. CH_FT_BAUD_ERROR + status, so the caller sees both stage
        ''' and cause.
        ''' </summary>
        Private Function Initialize(ByVal strSerialNumber As String) As ChannelResult

            FT_Status = FT_OpenBySerialNumber(strSerialNumber, 1, FT_Handle)
            If FT_Status <> FT_OK Then
                Return New ChannelResult(ChannelResult.chErrors.CH_FT_OPEN_ERROR + FT_Status)
            End If

            FT_Status = FT_ResetDevice(FT_Handle)
            If FT_Status <> FT_OK Then
                FT_Close(FT_Handle)
                Return New ChannelResult(ChannelResult.chErrors.CH_FT_RESET_ERROR + FT_Status)
            End If

            FT_Status = FT_Purge(FT_Handle, FT_PURGE_RX Or FT_PURGE_TX)
            If FT_Status <> FT_OK Then
                FT_Close(FT_Handle)
                Return New ChannelResult(ChannelResult.chErrors.CH_FT_PURGE_ERROR + FT_Status)
            End If

            FT_Status = FT_SetBaudRate(FT_Handle, 115200)
            If FT_Status <> FT_OK Then
                FT_Close(FT_Handle)
                Return New ChannelResult(ChannelResult.chErrors.CH_FT_BAUD_ERROR + FT_Status)
            End If

            FT_Status = FT_SetDataCharacteristics(FT_Handle, 8, 0, 0)
            If FT_Status <> FT_OK Then
                FT_Close(FT_Handle)
                Return New ChannelResult(ChannelResult.chErrors.CH_FT_DATACAR_ERROR + FT_Status)
            End If

            FT_Status = FT_SetTimeouts(FT_Handle, 50, 1000)
            If FT_Status <> FT_OK Then
                FT_Close(FT_Handle)
                Return New ChannelResult(ChannelResult.chErrors.CH_FT_TIMEOUT_SET_ERROR + FT_Status)
            End If

            FT_Status = FT_Close(FT_Handle)
            If FT_Status <> FT_OK Then
                FT_Close(FT_Handle)
                Return New ChannelResult(ChannelResult.chErrors.CH_FT_CLOSE_ERROR + FT_Status)
            End If

            ' Reached only after the close returned FT_OK, so this wraps the success status.
            Return New ChannelResult(FT_Status)
        End Function

        ''' <summary>
        ''' Needs an open FT_Handle; sets three CBUS bit-bang patterns in turn, with 25 ms and then
        ''' 150 ms pauses between them, and does not check the returned statuses.
        ''' </summary>
        Friend Overrides Sub Reboot()
            Try
                FT_SetBitMode(FT_Handle, &HCC, FT_BITMODE_RESET Or FT_BITMODE_CBUS_BITBANG)
                Thread.Sleep(25)
                FT_SetBitMode(FT_Handle, &HC8, FT_BITMODE_RESET Or FT_BITMODE_CBUS_BITBANG)
                Thread.Sleep(150)
                FT_SetBitMode(FT_Handle, &HC0, FT_BITMODE_RESET Or FT_BITMODE_CBUS_BITBANG)
            Catch ex As Exception
                Throw ex
            End Try

        End Sub

        ''' <summary>
        ''' Returns 100 + status if listing fails, or 200 if no description contains "PLUSOBD".
        ''' Otherwise it tries each match in list order and keeps the first that initialises; when
        ''' none does, it returns the last failure and opens nothing.
        ''' </summary>
        Public Overrides Function OpenPort() As ChannelResult

            FT_Status = FT_CreateDeviceInfoList(m_intDeviceCount)
            If FT_Status <> FT_OK Then
                Return New ChannelResult(ChannelResult.chErrors.CH_FT_CREATE_LIST_ERROR + FT_Status)
            End If

            Dim strDescription As String
            Dim intFlags As Integer, intType As Integer, intId As Integer, intLocId As Integer

            Dim i As Integer
            Dim j As Integer
            Dim strSerialNumbers() As String
            Dim strNewSerialNumber As String
            Dim result As ChannelResult

            'Get ComPort List from FT Driver
            i = 0
            j = 0
            While (i < m_intDeviceCount)
                ' The Space padding pre-sizes the strings as 16- and 64-character buffers for the
                ' driver to fill.
                strNewSerialNumber = Space(16)
                strDescription = Space(64)
                FT_Status = FT_GetDeviceInfoDetail(i, intFlags, intType, intId, intLocId, strNewSerialNumber, strDescription, FT_Handle)
                If FT_Status = FT_OK Then
                    If strDescription.Contains("PLUSOBD") Then
                        ' Grows the array by one slot per match. The first match creates one slot.
                        ' Later matches resize to the current length, which equals j, so index j
                        ' is the new last slot: after two matches the length is 2, and ReDim
                        ' Preserve (2) opens index 2.
                        If j = 0 Then
                            ReDim Preserve strSerialNumbers(0)
                            strSerialNumbers(0) = strNewSerialNumber
                        Else
                            ReDim Preserve strSerialNumbers(strSerialNumbers.Length)
                            strSerialNumbers(j) = strNewSerialNumber
                        End If
                        j = j + 1
                    End If
                End If
                i = i + 1
            End While

            ' The array is still Nothing when no description matched, including when the driver
            ' reported zero devices.
            If strSerialNumbers Is Nothing Then
                Return New ChannelResult(ChannelResult.chErrors.CH_FT_NO_RF_USB_FOUND)
            End If

            ' Only chooses a device, since Initialize closes each device it probes; after a
            ' failure, result holds that error for the next try or for the return below.
            For i = 0 To strSerialNumbers.Length - 1
                result = Initialize(strSerialNumbers(i))
                If (result.Result = ChannelResult.chResults.OK) Then
                    m_strSerialNumber = strSerialNumbers(i)
                    Exit For
                End If
            Next

            If result Is Nothing Then
                result = New ChannelResult(ChannelResult.chErrors.CH_FT_UNKNOWN_ERROR)
            End If
            If result.Result <> ChannelResult.chResults.OK Then
                Return result
            End If

            ' Reopens the chosen device because Initialize left it closed. Then it sets 2000 ms
            ' read and 250 ms write timeouts for normal traffic, without checking that call's
            ' status.
            FT_Status = FT_OpenBySerialNumber(m_strSerialNumber, 1, FT_Handle)
            If FT_Status <> FT_OK Then
                Return New ChannelResult(ChannelResult.chErrors.CH_FT_OPEN_ERROR + FT_Status)
            End If
            FT_SetTimeouts(FT_Handle, 2000, 250)
            Return result

        End Function

        ''' <summary>
        ''' Writes the escaped bytes while holding m_mut; if the mutex is not free within 500 ms, it
        ''' throws without writing.
        ''' </summary>
        Friend Overrides Function Send(ByRef objMessage As Message, Optional ByVal intExpectedLength As Integer = 0) As Message

            Dim intBytesWritten As Integer
            ' The reply is a placeholder of zeros, since replies come through Monitor. Message.ToBytes
            ' adds two CRC bytes in a 501-byte buffer, so the placeholder holds at most 499.
            Dim objResponse(498) As Byte

            Try

                If m_mut.WaitOne(500) Then

                    Dim bytearray() As Byte = objMessage.ToEscapedBytes()
                    ' The buffer is passed by its first element, so an empty escaped message
                    ' throws IndexOutOfRangeException here before anything is written.
                    FT_Status = FT_Write_Bytes(FT_Handle, bytearray(0), bytearray.Length, intBytesWritten)
                    ' A device reported as not opened is reopened by serial and the write is
                    ' retried once; any other failing status throws at once.
                    If FT_Status = FT_DEVICE_NOT_OPENED Then
                        Console.WriteLine("First write failed, The time is: " & Now().ToString & "Millisecond " & Now.Millisecond)
                        FT_Status = FT_OpenBySerialNumber(m_strSerialNumber, 1, FT_Handle)
                        If FT_Status <> FT_OK Then
                            ' Every throw inside the lock releases m_mut first, because the Catch
                            ' below only rethrows and would leave the mutex owned.
                            m_mut.ReleaseMutex()
                            Throw New CIOChannelException("Cannot open serial port.")
                        End If
                        FT_Status = FT_Write_Bytes(FT_Handle, bytearray(0), bytearray.Length, intBytesWritten)
                        If FT_Status <> FT_OK Then
                            m_mut.ReleaseMutex()
                            Console.WriteLine("Second write failed, the time is: " & Now().ToString & "Millisecond " & Now.Millisecond)
                            Throw New CIOChannelException("Cannot write to port.")
                        End If
                    ElseIf FT_Status <> FT_OK Then
                        Console.WriteLine("Other write failed, the time is: " & Now().ToString & "Millisecond " & Now.Millisecond)
                        m_mut.ReleaseMutex()
                        Throw New CIOChannelException("An error [" & FT_Status & "] occurred while writing to the port.")
                    End If

                    If FT_Status <> FT_OK Then
                        FT_Close(FT_Handle)
                        m_mut.ReleaseMutex()
                        Throw New CIOChannelException("An error occured while writing to the port.")
                    End If

                    m_mut.ReleaseMutex()
                    Return New Message(objResponse, False)

                Else
                    Throw New CIOChannelException("Send message function is interlocked.")
                End If

            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Blocks until one complete frame arrives. It polls the receive queue every 1 ms, then
        ''' reads one byte at a time, and returns the frame from STX to ETX inclusive. Any exception
        ''' closes the handle before it is rethrown.
        ''' </summary>
        Friend Overrides Function Monitor() As Byte()
            Dim intReadLen As Integer
            Dim objResponse(1000) As Byte
            Dim bolStartSet As Boolean = False
            Dim bRespArr() As Byte
            Dim bRet As Byte
            Dim intRetEventCount As Integer

            Dim i As Integer = 0
            Try
                While (True)
                    intRetEventCount = 0
                    FT_Status = FT_GetQueueStatus(FT_Handle, intRetEventCount)
                    If FT_Status = FT_OK Then
                        If intRetEventCount > 0 Then
                            ' Continue While and the ETX exit both act on this inner loop. Once a
                            ' byte has been queued, the method keeps reading here through read
                            ' timeouts until a frame completes or an error is thrown.
                            While True
                                FT_Status = FT_Read_Bytes(FT_Handle, bRet, 1, intReadLen)
                                'Reopen the connection if the device is no longer open
                                If FT_Status = FT_DEVICE_NOT_OPENED Then
                                    FT_Status = FT_OpenBySerialNumber(m_strSerialNumber, 1, FT_Handle)
                                    If FT_Status <> FT_OK Then
                                        Throw New CIOChannelException("Cannot open serial port.")
                                    End If
                                    FT_Status = FT_Read_Bytes(FT_Handle, bRet, 1, intReadLen)
                                    If FT_Status <> FT_OK Then
                                        Throw New CIOChannelException("Cannot write to port.")
                                    End If

                                ElseIf FT_Status <> FT_OK Then
                                    Throw New CIOChannelException("An error [" & FT_Status & "] occurred while reading port.")
                                End If
                                ' A read that timed out brings no byte, and bRet still holds the last one.
                                If intReadLen = 0 Then Continue While

                                ' A new STX restarts the frame at index 0, dropping any partial
                                ' frame, and sets 50 ms read and 250 ms write timeouts.
                                If bRet = STX Then
                                    i = 0
                                    objResponse(i) = bRet
                                    bolStartSet = True
                                    FT_SetTimeouts(FT_Handle, 50, 250)
                                    i += 1

                                ElseIf bRet = ETX Then
                                    ' An ETX seen before any STX is ignored.
                                    If bolStartSet Then
                                        objResponse(i) = bRet
                                        ' Trims the buffer to i + 1 bytes so the result holds
                                        ' exactly STX through ETX; Exit Try skips the Catch and
                                        ' reaches the Return.
                                        ReDim Preserve objResponse(i)
                                        bRespArr = objResponse
                                        Exit Try
                                    End If
                                Else
                                    If bolStartSet Then
                                        ' Data fills indices 1 to 999, and the ETX can still land
                                        ' at index 1000, so the longest frame is 1001 bytes. A
                                        ' data byte arriving when i is 1000 clears the start flag,
                                        ' and bytes are skipped until the next STX.
                                        If i < objResponse.Length - 1 Then
                                            objResponse(i) = bRet
                                            i += 1
                                        Else
                                            'Frame too long for the buffer, wait for the next start byte
                                            bolStartSet = False
                                        End If
                                    End If

                                End If
                            End While
                        End If
                    Else
                        Throw New Exception("Read queue status error: " & FT_Status.ToString())
                    End If
                    Thread.Sleep(1)
                End While
            Catch ex As Exception
                FT_Close(FT_Handle)
                Throw ex
            End Try
            Return bRespArr
        End Function

        ''' <summary>
        ''' Converts the escaped bytes to a string through code page 1252 and writes it with
        ''' FT_Write_String. Unlike Send, it takes no mutex. A failed write closes the handle and
        ''' throws.
        ''' </summary>
        Friend Overrides Sub Write(ByRef objMessage As Message)
            Dim intBytesWritten As Integer
            Dim strSendMessage As String = ByteArrayToStr(objMessage.ToEscapedBytes())
            FT_Status = FT_Write_String(FT_Handle, strSendMessage, strSendMessage.Length, intBytesWritten)
            If FT_Status <> FT_OK Then
                FT_Close(FT_Handle)
                Throw New CIOChannelException("Unable to write to port.")
            End If
        End Sub

        ''' <summary>
        ''' Returns 0 when the driver closes the handle and -1 for any other status.
        ''' </summary>
        Public Overrides Function ClosePort() As Integer
            FT_Status = FT_Close(FT_Handle)
            If FT_Status <> FT_OK Then
                Return -1
            End If
            Return 0
        End Function

        ''' <summary>
        ''' Closes the handle and only logs the outcome, so a failed close raises nothing here.
        ''' </summary>
        Public Overrides Sub Dispose()
            Try
                FT_Status = FT_Close(FT_Handle)
                If FT_Status <> FT_OK Then
                    Console.WriteLine("Cannot close the device")
                Else
                    Console.WriteLine("Close was successful")
                End If
            Catch ex As Exception
                Throw ex
            End Try

        End Sub
        ''' <summary>
        ''' Maps each character to one byte through code page 1252, the reverse of ByteArrayToStr.
        ''' </summary>
        Private Shared Function StrToByteArray(ByVal str As String) As Byte()
            Dim encoding As System.Text.Encoding = System.Text.Encoding.GetEncoding(1252)
            Return encoding.GetBytes(str)
        End Function

        Private Shared Function ByteArrayToStr(ByVal bty() As Byte) As String
            Dim encoding As System.Text.Encoding = System.Text.Encoding.GetEncoding(1252)
            Return encoding.GetString(bty)
        End Function

    End Class
End Namespace
