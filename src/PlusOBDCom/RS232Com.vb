Imports Microsoft.Win32

Namespace PlusOBDCom
Public Class RS232Com
    Inherits Channel

    ''' <summary>
    ''' Shared, so one lock covers every instance: only one Send runs at a time, even across
    ''' different ports.
    ''' </summary>
    Shared m_mut As New System.Threading.Mutex
    Private m_Rs232 As Rs232
    Private m_hshProperties As System.Collections.Hashtable
    Private m_iComTimeout As Integer = 500 ' Default timeout of 500 milliseconds

    Public Overrides Sub Dispose()
        If m_Rs232.IsOpen Then m_Rs232.Close()
        m_Rs232.Dispose()
    End Sub

    Friend Overrides Function Send(ByRef objMessage As Message, Optional ByVal intExpectedLength As Integer = 0) As Message
        Dim intOffset As Integer
        Dim intBytesRead As Integer
        Dim blnFrameDone As Boolean
        Dim bytReceived(512) As Byte
        Try
            Try
                'Get exclusive Access
                If m_mut.WaitOne(500) Then
                    If Not m_Rs232.IsOpen Then m_Rs232.Open()
                    m_Rs232.Write(objMessage.ToEscapedBytes)

                    intOffset = 0
                    blnFrameDone = False

                    ' Change timeout to read all bytes in frame
                    m_Rs232.Timeout = m_iComTimeout
                    Do
                        ' Loop byte by byte and look for start (0x02) and end 0x03.  0x03 must be the last byte read.
                        intBytesRead = m_Rs232.Read(1)
                        ' As long as bytes are still coming, keep reading em'.
                        If intBytesRead > 0 Then
                            ' This is a workaround to read one byte at a time until we hit the end byte.
                            Dim x As Integer = 0
                            While (x < intBytesRead)
                                ' And binds tighter than OrElse, so this reads as: start byte
                                ' 0x02, or end byte 0x03 only once a start byte has been seen.
                                If m_Rs232.InputStream(x) = STX OrElse m_Rs232.InputStream(x) = ETX And blnFrameDone Then
                                    Exit While
                                End If
                                x = x + 1
                                If x = intBytesRead Then
                                    x = 0
                                    Exit While
                                End If
                            End While
                            If m_Rs232.InputStream(x) = STX Then
                                ' A start byte resets the offset, so anything received before 0x02
                                ' is dropped from the frame.
                                intOffset = 0
                                ' The buffer holds 513 bytes. A longer frame throws
                                ' Channel.CIOChannelException, which the catch below passes on.
                                EnsureFrameCapacity(bytReceived, intOffset, m_Rs232.InputStream.Length)
                                Array.Copy(m_Rs232.InputStream, x, bytReceived, intOffset, (m_Rs232.InputStream.Length - x))
                                intOffset += m_Rs232.InputStream.Length
                                blnFrameDone = True
                                ' Once a start byte has arrived, the remaining bytes are read with
                                ' a 50 ms timeout. That value stays set after Send returns, so a
                                ' later SendBytearray reads with it.
                                m_Rs232.Timeout = 50
                                ' This is the end of the frame
                            ElseIf m_Rs232.InputStream(x) = ETX Then
                                EnsureFrameCapacity(bytReceived, intOffset, m_Rs232.InputStream.Length)
                                Array.Copy(m_Rs232.InputStream, 0, bytReceived, intOffset, m_Rs232.InputStream.Length)
                                If x > 0 Then
                                    intOffset += x
                                Else
                                    intOffset += m_Rs232.InputStream.Length
                                End If
                                If blnFrameDone Then
                                    'This is the end of the frame
                                    m_mut.ReleaseMutex()
                                    ' Trims the buffer to exactly the received bytes.
                                    ReDim Preserve bytReceived(intOffset - 1)
                                    Return New Message(bytReceived, True)
                                End If
                                ' Anything between 0x02 and 0x03 goes here directly.
                            Else
                                EnsureFrameCapacity(bytReceived, intOffset, m_Rs232.InputStream.Length)
                                Array.Copy(m_Rs232.InputStream, 0, bytReceived, intOffset, m_Rs232.InputStream.Length)
                                intOffset += m_Rs232.InputStream.Length
                            End If
                        End If

                    ' An end byte before any start byte does not end the frame.
                    Loop While Not blnFrameDone OrElse intOffset <= 0 OrElse bytReceived(intOffset - 1) <> ETX
                    ReDim Preserve bytReceived(intOffset - 1)
                    m_mut.ReleaseMutex() 'Finish; release exclusive access.
                End If

            Catch exIOTimeOut As Rs232.IOTimeoutException
                m_mut.ReleaseMutex()
                ' Only the message text is carried into the Channel exception types.
                Throw New Channel.IOTimeoutException(exIOTimeOut.Message)

            Catch exRS232 As Rs232.CIOChannelException
                m_mut.ReleaseMutex()
                Throw New Channel.CIOChannelException(exRS232.Message)
            Catch exChannel As Channel.CIOChannelException
                m_mut.ReleaseMutex()
                Throw
            Catch ex As Exception
                m_mut.ReleaseMutex()
                'since this class isn't set up to log errors
                'we throw the exception back to the calling method
                Throw New Exception(ex.Message)
            End Try
        Finally
        End Try
        ' Another Send held the port for the whole wait, so nothing was exchanged.
        Throw New Channel.CIOChannelException("Send message function is interlocked.")
    End Function

    Private Shared Sub EnsureFrameCapacity(ByVal bytBuffer() As Byte, ByVal intOffset As Integer, ByVal intCount As Integer)
        If intOffset < 0 OrElse intCount < 0 OrElse intOffset + intCount > bytBuffer.Length Then
            Throw New Channel.CIOChannelException("Received frame exceeds the receive buffer size.")
        End If
    End Sub

    Friend Overrides Function Monitor() As Byte()
        ' Currently this feature is not implemented
        Return Nothing
    End Function
    Friend Overrides Sub Write(ByRef objMessage As Message)
        ' This method is not used by RS232 Communication
    End Sub

    Friend Overrides Sub Reboot()
        ' This method is not used by RS232 Communication
    End Sub

    ''' <summary>
    ''' Takes no lock. An empty array skips the write and only reads.
    ''' </summary>
    Public Function SendBytearray(ByVal bytSend() As Byte, ByVal intExpectedLength As Integer) As Byte()
        Try
            Dim intByteCount As Integer
            Try
                If bytSend.Length > 0 Then m_Rs232.Write(bytSend)
                intByteCount = m_Rs232.Read(intExpectedLength)
                Return m_Rs232.InputStream
            Catch exIO As Rs232.IOTimeoutException
                Throw New Channel.IOTimeoutException(exIO.Message)
            Catch exRS232 As Rs232.CIOChannelException
                Throw New Channel.CIOChannelException(exRS232.Message)
            Catch ex As ApplicationException
                Throw
            Catch ex As Exception
                Throw
            End Try
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Returns 0 when it opened the port and 10000 when the port was already open.
    ''' </summary>
    Public Overrides Function OpenPort() As Channel.ChannelResult
        If Not m_Rs232.IsOpen Then
            m_Rs232.Open()
            Return New Channel.ChannelResult(Channel.ChannelResult.chErrors.CH_RS232_OPEN_OK)
        Else
            Return New Channel.ChannelResult(Channel.ChannelResult.chErrors.CH_RS232_OPEN_NOT_OK)
        End If
    End Function

    ''' <summary>
    ''' Returns -1 when it closed the port and 0 when the port was already closed.
    ''' </summary>
    Public Overrides Function ClosePort() As Integer
        If m_Rs232.IsOpen Then
            m_Rs232.Close()
            Return -1
        Else
            Return 0
        End If
    End Function

    Private Function SetComPort(ByRef objMessage As Message, ByVal intExpectedLength As Integer) As Boolean
        Dim objFoundPort As String
        Dim intByteCount As Integer
        Try
            Dim objQueue As Queue = GetCOMPorts()
            Do Until objQueue.Count <= 0
                objFoundPort = CStr(objQueue.Dequeue)
                ' Strips the first three characters of the port name, so "COM3" becomes 3.
                objFoundPort = objFoundPort.Remove(0, 3)
                ' The port setting keeps the last port tried, whether or not it responded.
                m_Rs232.Port = CInt(objFoundPort)
                ' Ports that are already open are skipped.
                If Not m_Rs232.IsOpen Then
                    Try
                        m_Rs232.Open()
                        m_Rs232.Write(objMessage.ToBytes)
                        intByteCount = m_Rs232.Read(intExpectedLength)
                        ' A port matches only if the reply length equals intExpectedLength. The
                        ' port is closed again either way.
                        If intByteCount = intExpectedLength Then
                            m_Rs232.Close()
                            Return True
                        End If
                    Catch exIO As Rs232.IOTimeoutException
                        'If exception is IO Timeout then skip to next port
                        'do nothing
                    Catch exRS232 As Rs232.CIOChannelException
                        'If exception skip to next port
                        'do nothing
                    Catch exTimeOut As ApplicationException
                        'If exception skip to next port
                        'do nothing
                    Catch ex As Exception
                        'If exception skip to next port
                        'do nothing
                    Finally
                        m_Rs232.Close()
                    End Try
                End If
            Loop
        Catch ex As Exception
            'Do not do anything if exception encountered
        End Try
    End Function

    ''' <summary>
    ''' Defaults to port 4, 9600 baud, 8 data bits, no parity, one stop bit and a 500 ms timeout.
    ''' </summary>
    Public Sub New()
        m_Rs232 = New Rs232()
        m_Rs232.Port = 4
        m_Rs232.BaudRate = 9600
        m_Rs232.DataBit = 8
        m_Rs232.StopBit = Rs232.DataStopBit.StopBit_1
        m_Rs232.Parity = Rs232.DataParity.Parity_None
        m_Rs232.Timeout = m_iComTimeout
    End Sub

    Public Sub New(ByVal intPort As Integer, ByVal intBaudRate As Integer)
        m_Rs232 = New Rs232()
        m_Rs232.Port = intPort
        m_Rs232.BaudRate = intBaudRate
        m_Rs232.DataBit = 8
        m_Rs232.StopBit = Rs232.DataStopBit.StopBit_1
        m_Rs232.Parity = Rs232.DataParity.Parity_None
        m_Rs232.Timeout = m_iComTimeout
    End Sub

    Public Sub New(ByVal intPort As Integer, ByVal intBaudRate As Integer, ByVal intTimeOut As Integer)
        ' Set before the port is built so that the timeout applied below uses it.
        m_iComTimeout = intTimeOut
        m_Rs232 = New Rs232()
        m_Rs232.Port = intPort
        m_Rs232.BaudRate = intBaudRate
        m_Rs232.DataBit = 8
        m_Rs232.StopBit = Rs232.DataStopBit.StopBit_1
        m_Rs232.Parity = Rs232.DataParity.Parity_None
        m_Rs232.Timeout = m_iComTimeout
    End Sub

    Private Function GetCOMPorts() As Queue
        Dim objQueue As New Queue
        Dim intIndex As Integer
        Dim objRegKey As Microsoft.Win32.RegistryKey

        objRegKey = Registry.LocalMachine
        objRegKey = objRegKey.OpenSubKey("HARDWARE\DEVICEMAP\SERIALCOMM")
        ' Value names containing "RDP" are remote-session ports and are skipped; the data of the
        ' others, the port name, is queued.
        Dim objRegList() As String = objRegKey.GetValueNames
        For intIndex = 0 To objRegList.GetUpperBound(0)
            If objRegList(intIndex).IndexOf("RDP") = -1 Then
                objQueue.Enqueue(objRegKey.GetValue(objRegList(intIndex)))
            End If
        Next
        objRegKey.Close()
        Return objQueue
    End Function

End Class
End Namespace
