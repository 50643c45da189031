' Defines the abstract base for communication channels, plus two exception types and a result
' decoder. Derived channels supply message send, monitor and write, port open, close and reboot,
' and disposal. OpenPort reports its outcome as a ChannelResult. ChannelResult splits one integer
' code into a hundreds-based channel error and a remainder error, and keeps the raw value.
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Namespace PlusOBDCom
Public MustInherit Class Channel
    Implements IDisposable
    'This class simply serves as a basis to derive other communication channels
    'from, such as serial, USB etc.

    Friend Const STX As Integer = &H2    'ASCII Start of text
    Friend Const ETX As Integer = &H3    'ASCII End of text
    Friend Const ESC As Integer = &H1B    'ASCII Escape character
    ''' <summary>
    ''' Derived channels supply this; intExpectedLength defaults to 0 when the caller passes
    ''' nothing.
    ''' </summary>
    Friend MustOverride Function Send(ByRef objMessage As Message, Optional ByVal intExpectedLength As Integer = 0) As Message
    Friend MustOverride Function Monitor() As Byte()
    Friend MustOverride Sub Write(ByRef objMessage As Message)

    ''' <summary>
    ''' The returned ChannelResult lets callers test Result and read both error parts instead of a
    ''' bare integer.
    ''' </summary>
    Public MustOverride Function OpenPort() As ChannelResult
    Public MustOverride Function ClosePort() As Integer
    Friend MustOverride Sub Reboot()
    Public MustOverride Sub Dispose() Implements System.IDisposable.Dispose


    Public Class IOTimeoutException : Inherits ApplicationException
        Public Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub
        Public Sub New(ByVal Message As String, ByVal InnerException As Exception)
            MyBase.New(Message, InnerException)
        End Sub
    End Class

    Public Class CIOChannelException : Inherits ApplicationException
        Public Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub
        Public Sub New(ByVal Message As String, ByVal InnerException As Exception)
            MyBase.New(Message, InnerException)
        End Sub
    End Class

    Public Class ChannelResult

        Enum chResults
            OK = 0
            NotOK
        End Enum
        ''' <summary>
        ''' Several names share one value: NoError, CH_FT_UNIT_FOUND, FT_OK and CH_RS232_OPEN_OK are
        ''' all 0, and RS232UnableToOpen and CH_RS232_OPEN_NOT_OK are both 10000. So comparisons by
        ''' value cannot tell them apart. Channel codes use multiples of 100, while the FT_ codes
        ''' use 1 to 18 and fit in the remainder.
        ''' </summary>
        Enum chErrors
            NoError = 0
            RS232UnableToOpen = 10000
            CH_FT_UNIT_FOUND = 0
            CH_FT_CREATE_LIST_ERROR = 100
            CH_FT_NO_RF_USB_FOUND = 200
            CH_FT_RESET_ERROR = 300
            CH_FT_PURGE_ERROR = 400
            CH_FT_BAUD_ERROR = 500
            CH_FT_DATACAR_ERROR = 600
            CH_FT_TIMEOUT_SET_ERROR = 700
            CH_FT_CLOSE_ERROR = 800
            CH_FT_OPEN_ERROR = 900
            CH_FT_UNKNOWN_ERROR = 1000

            FT_OK = 0
            FT_INVALID_HANDLE = 1
            FT_DEVICE_NOT_FOUND = 2
            FT_DEVICE_NOT_OPENED = 3
            FT_IO_ERROR = 4
            FT_INSUFFICIENT_RESOURCES = 5 'Insufficient memory
            FT_INVALID_PARAMETER = 6
            FT_INVALID_BAUD_RATE = 7
            FT_DEVICE_NOT_OPENED_FOR_ERASE = 8
            FT_DEVICE_NOT_OPENED_FOR_WRITE = 9
            FT_FAILED_TO_WRITE_DEVICE = 10
            FT_EEPROM_READ_FAILED = 11
            FT_EEPROM_WRITE_FAILED = 12
            FT_EEPROM_ERASE_FAILED = 13
            FT_EEPROM_NOT_PRESENT = 14
            FT_EEPROM_NOT_PROGRAMMED = 15
            FT_INVALID_ARGS = 16
            FT_NOT_SUPPORTED = 17
            FT_OTHER_ERROR = 18
            CH_RS232_OPEN_OK = 0
            CH_RS232_OPEN_NOT_OK = 10000
        End Enum

        Dim chResult As chResults
        Dim chError1 As chErrors
        Dim chError2 As chErrors

        Private intRawResult As Integer

        ''' <summary>
        ''' Zero maps to OK with both errors NoError; any other value maps to NotOK and is split.
        ''' For example, 905 gives ErrorValue1 900 (CH_FT_OPEN_ERROR) and ErrorValue2 5
        ''' (FT_INSUFFICIENT_RESOURCES). 10000 gives 10000 and 0.
        ''' </summary>
        Public Sub New(ByVal intResult As Integer)
            intRawResult = intResult
            If intResult = 0 Then
                chResult = Channel.ChannelResult.chResults.OK
                chError1 = Channel.ChannelResult.chErrors.NoError
                chError2 = Channel.ChannelResult.chErrors.NoError
            Else
                chResult = Channel.ChannelResult.chResults.NotOK
                ' Mod keeps the sign of intResult, so a negative code such as -905 yields -5,
                ' which is no named member.
                chError2 = intResult Mod 100
                ' Integer division truncates toward zero, so multiplying back by 100 drops the
                ' last two digits; -905 gives -900.
                chError1 = ((intResult \ 100) * 100)
            End If
        End Sub

        Public ReadOnly Property Result() As chResults
            Get
                Return chResult
            End Get
        End Property

        Public ReadOnly Property ErrorValue1() As chErrors
            Get
                Return chError1
            End Get
        End Property

        Public ReadOnly Property ErrorValue2() As chErrors
            Get
                Return chError2
            End Get
        End Property

        ''' <summary>
        ''' Returns the code exactly as passed to the constructor, before any splitting.
        ''' </summary>
        Public ReadOnly Property GetRawResult() As Integer
            Get
                Return intRawResult
            End Get
        End Property

    End Class

End Class
End Namespace
