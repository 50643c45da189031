Imports System.IO.Ports

''' <summary>
''' Stand-in for the RS232 serial library that RS232Com uses, written on System.IO.Ports.SerialPort.
''' Port N opens the port named COM followed by N; under Mono on Linux that name is a path, so a
''' link named COM1 to a serial device serves (Mono can't open a pty as a serial port).
''' </summary>
Public Class Rs232
    Implements IDisposable

    Public Enum DataStopBit
        StopBit_1 = StopBits.One
    End Enum

    Public Enum DataParity
        Parity_None = System.IO.Ports.Parity.None
    End Enum

    Public Class IOTimeoutException : Inherits ApplicationException
        Public Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub
    End Class

    Public Class CIOChannelException : Inherits ApplicationException
        Public Sub New(ByVal Message As String, ByVal InnerException As Exception)
            MyBase.New(Message, InnerException)
        End Sub
    End Class

    Private m_Port As SerialPort
    Private m_bytInput(-1) As Byte

    Public Property Port As Integer
    Public Property BaudRate As Integer
    Public Property DataBit As Integer
    Public Property StopBit As DataStopBit
    Public Property Parity As DataParity
    ''' <summary>
    ''' Read timeout in milliseconds.
    ''' </summary>
    Public Property Timeout As Integer

    ''' <summary>
    ''' The bytes that the last Read received.
    ''' </summary>
    Public ReadOnly Property InputStream As Byte()
        Get
            Return m_bytInput
        End Get
    End Property

    Public ReadOnly Property IsOpen As Boolean
        Get
            Return m_Port IsNot Nothing AndAlso m_Port.IsOpen
        End Get
    End Property

    Public Sub Open()
        Try
            m_Port = New SerialPort("COM" & Port, BaudRate, CType(Parity, System.IO.Ports.Parity), DataBit, CType(StopBit, StopBits))
            m_Port.Open()
        Catch ex As Exception
            Throw New CIOChannelException("Cannot open COM" & Port & ": " & ex.Message, ex)
        End Try
    End Sub

    Public Sub Close()
        If m_Port IsNot Nothing Then m_Port.Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If m_Port IsNot Nothing Then m_Port.Dispose()
        m_Port = Nothing
    End Sub

    Public Sub Write(ByVal bytData() As Byte)
        Try
            m_Port.Write(bytData, 0, bytData.Length)
        Catch ex As Exception
            Throw New CIOChannelException("Cannot write to COM" & Port & ": " & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads up to intCount bytes into InputStream and returns how many came. Throws
    ''' IOTimeoutException when none came within Timeout.
    ''' </summary>
    Public Function Read(ByVal intCount As Integer) As Integer
        Dim bytBuffer(intCount - 1) As Byte
        Dim intRead As Integer = 0
        Try
            m_Port.ReadTimeout = Timeout
            While intRead < intCount
                intRead += m_Port.Read(bytBuffer, intRead, intCount - intRead)
            End While
        Catch ex As TimeoutException
            If intRead = 0 Then Throw New IOTimeoutException("No data from COM" & Port & " within " & Timeout & " ms.")
        Catch ex As Exception
            Throw New CIOChannelException("Cannot read from COM" & Port & ": " & ex.Message, ex)
        End Try
        ReDim Preserve bytBuffer(intRead - 1)
        m_bytInput = bytBuffer
        Return intRead
    End Function
End Class
