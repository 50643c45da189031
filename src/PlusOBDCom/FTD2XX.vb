Option Strict On

Namespace PlusOBDCom
    ''' <summary>
    ''' The FTDI D2XX driver calls, status values and flags that the FTDI channel uses. Handles are
    ''' 32-bit, as Form1's own D2XX declarations take them.
    ''' </summary>
    Public Module FTD2XX
        ''' <summary>
        ''' This is a public module field, so every caller shares it; it holds the last D2XX result
        ''' to compare with FT_OK.
        ''' </summary>
        Public FT_Status As Integer
        ''' <summary>
        ''' Shared handle that the open call fills in and every later call takes.
        ''' </summary>
        Public FT_Handle As Integer

        Public Const FT_OK As Integer = 0
        Public Const FT_DEVICE_NOT_OPENED As Integer = 3
        ''' <summary>
        ''' These purge masks are bit flags, so 1 Or 2 = 3 purges both the receive and the transmit
        ''' buffers.
        ''' </summary>
        Public Const FT_PURGE_RX As Integer = 1
        Public Const FT_PURGE_TX As Integer = 2
        ''' <summary>
        ''' FT_SetBitMode takes these as its mode byte, and mode 0 returns the chip from bit-bang to
        ''' its normal mode.
        ''' </summary>
        Public Const FT_BITMODE_RESET As Byte = 0
        Public Const FT_BITMODE_CBUS_BITBANG As Byte = &H20

        ''' <summary>
        ''' This builds the driver's device list and returns its length, and FT_GetDeviceInfoDetail
        ''' then takes indexes 0 to that length less one.
        ''' </summary>
        Public Declare Function FT_CreateDeviceInfoList Lib "FTD2XX.dll" (ByRef lpdwNumDevs As Integer) As Integer
        ''' <summary>
        ''' The driver writes the serial number and description into the two strings, so each must
        ''' already be long enough to hold them.
        ''' </summary>
        Public Declare Function FT_GetDeviceInfoDetail Lib "FTD2XX.dll" (ByVal dwIndex As Integer, ByRef lpdwFlags As Integer, ByRef lpdwType As Integer, ByRef lpdwID As Integer, ByRef lpdwLocId As Integer, ByVal pcSerialNumber As String, ByVal pcDescription As String, ByRef ftHandle As Integer) As Integer
        ''' <summary>
        ''' FT_OpenEx with flag 1 opens the device by its serial number.
        ''' </summary>
        Public Declare Function FT_OpenBySerialNumber Lib "FTD2XX.dll" Alias "FT_OpenEx" (ByVal SerialNumber As String, ByVal dwFlags As Integer, ByRef ftHandle As Integer) As Integer
        Public Declare Function FT_ResetDevice Lib "FTD2XX.dll" (ByVal ftHandle As Integer) As Integer
        Public Declare Function FT_Purge Lib "FTD2XX.dll" (ByVal ftHandle As Integer, ByVal dwMask As Integer) As Integer
        Public Declare Function FT_SetBaudRate Lib "FTD2XX.dll" (ByVal ftHandle As Integer, ByVal dwBaudRate As Integer) As Integer
        Public Declare Function FT_SetDataCharacteristics Lib "FTD2XX.dll" (ByVal ftHandle As Integer, ByVal uWordLength As Byte, ByVal uStopBits As Byte, ByVal uParity As Byte) As Integer
        ''' <summary>
        ''' Both timeouts are in milliseconds.
        ''' </summary>
        Public Declare Function FT_SetTimeouts Lib "FTD2XX.dll" (ByVal ftHandle As Integer, ByVal dwReadTimeout As Integer, ByVal dwWriteTimeout As Integer) As Integer
        Public Declare Function FT_SetBitMode Lib "FTD2XX.dll" (ByVal ftHandle As Integer, ByVal ucMask As Byte, ByVal ucMode As Byte) As Integer
        ''' <summary>
        ''' This returns how many bytes wait in the receive queue, so a read of exactly that count
        ''' need not wait for its timeout.
        ''' </summary>
        Public Declare Function FT_GetQueueStatus Lib "FTD2XX.dll" (ByVal ftHandle As Integer, ByRef lpdwAmountInRxQueue As Integer) As Integer
        Public Declare Function FT_Close Lib "FTD2XX.dll" (ByVal ftHandle As Integer) As Integer
        ''' <summary>
        ''' The buffer goes by reference to one Byte, so the caller passes the first element of an
        ''' array and the driver reads dwBytesToWrite consecutive bytes from there.
        ''' </summary>
        Public Declare Function FT_Write_Bytes Lib "FTD2XX.dll" Alias "FT_Write" (ByVal ftHandle As Integer, ByRef lpBuffer As Byte, ByVal dwBytesToWrite As Integer, ByRef lpdwBytesWritten As Integer) As Integer
        Public Declare Function FT_Write_String Lib "FTD2XX.dll" Alias "FT_Write" (ByVal ftHandle As Integer, ByVal lpBuffer As String, ByVal dwBytesToWrite As Integer, ByRef lpdwBytesWritten As Integer) As Integer
        ''' <summary>
        ''' The caller passes the first element of an array with room for dwBytesToRead bytes, and
        ''' lpdwBytesReturned reports how many arrived.
        ''' </summary>
        Public Declare Function FT_Read_Bytes Lib "FTD2XX.dll" Alias "FT_Read" (ByVal ftHandle As Integer, ByRef lpBuffer As Byte, ByVal dwBytesToRead As Integer, ByRef lpdwBytesReturned As Integer) As Integer
    End Module
End Namespace
