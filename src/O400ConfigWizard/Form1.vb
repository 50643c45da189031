' Form that unpacks an .opf package into the temp folder and loads its firmware, settings,
' language and picture files into a device. Firmware goes over the FTD2XX.dll bootloader protocol
' on the bgwDownloader worker (Download, SendCodedLine, EraseFlash), with a one-byte ack per
' frame. Everything else goes through a PlusOBDCom object on a channel from GetComChannel. Replies
' arrive on the bgwMonitor worker, are wrapped in OBDPMessage and handled on the UI thread by
' HandleIncommingData, which sets the flags that DownloadBinary and DownloadButton_Click poll.
' DownloadButton_Click fixes the order: reopen the package, bootload and wait for startup, start
' the monitor, send settings, language and pictures one at a time, reboot, stop the monitor and
' delete the temp files.
Imports System.IO
Imports System.IO.Packaging
Imports System.IO.Ports

Namespace O400ConfigWizard
Public Class Form1
#Region "<Constanten>"
    ''' <summary>
    ''' Line rates for FT_SetBaudRate. Download and Read switch to FT_BAUD_115200 only for firmware
    ''' whose name ends in gateway.srec; the default rate they set, 625000, has no constant here.
    ''' </summary>
    Public Const FT_BAUD_300 As UInteger = 300
    Public Const FT_BAUD_600 As UInteger = 600
    Public Const FT_BAUD_1200 As UInteger = 1200
    Public Const FT_BAUD_2400 As UInteger = 2400
    Public Const FT_BAUD_4800 As UInteger = 4800
    Public Const FT_BAUD_9600 As UInteger = 9600
    Public Const FT_BAUD_14400 As UInteger = 14400
    Public Const FT_BAUD_19200 As UInteger = 19200
    Public Const FT_BAUD_38400 As UInteger = 38400
    Public Const FT_BAUD_57600 As UInteger = 57600
    Public Const FT_BAUD_115200 As UInteger = 115200
    Public Const FT_BAUD_230400 As UInteger = 230400
    Public Const FT_BAUD_460800 As UInteger = 460800
    Public Const FT_BAUD_921600 As UInteger = 921600
    ' ftListDevices Flags
    Public Const FT_LIST_NUMBER_ONLY As UInteger = &H80000000UI
    ''' <summary>
    ''' The UI suffix on FT_LIST_NUMBER_ONLY is required, because &amp;H80000000 without it is the
    ''' Integer -2147483648, which a UInteger constant cannot hold. &amp;H40000000 and
    ''' &amp;H20000000 fit in Integer and convert as they are.
    ''' </summary>
    Public Const FT_LIST_BY_INDEX As UInteger = &H40000000
    Public Const FT_LIST_ALL As UInteger = &H20000000
    ' ftOpenEx Flags
    Public Const FT_OPEN_BY_SERIAL_NUMBER As UInteger = 1
    ''' <summary>
    ''' Download and Read open the device by description, passing FT_OPEN_BY_DESCRIPTION together
    ''' with the ASCII bytes of the description.
    ''' </summary>
    Public Const FT_OPEN_BY_DESCRIPTION As UInteger = 2
    ' ftSetBitMode exports.h
    ' Word Lengths
    Public Const FT_BITS_8 As Byte = 8
    Public Const FT_BITS_7 As Byte = 7
    Public Const FT_BITS_6 As Byte = 6
    Public Const FT_BITS_5 As Byte = 5
    ' Stop Bits
    Public Const FT_STOP_BITS_1 As Byte = 0
    Public Const FT_STOP_BITS_1_5 As Byte = 1
    Public Const FT_STOP_BITS_2 As Byte = 2
    ' Parity
    Public Const FT_PARITY_NONE As Byte = 0
    Public Const FT_PARITY_ODD As Byte = 1
    Public Const FT_PARITY_EVEN As Byte = 2
    Public Const FT_PARITY_MARK As Byte = 3
    Public Const FT_PARITY_SPACE As Byte = 4
    ' Flow Control
    Public Const FT_FLOW_NONE As UShort = &H0
    ''' <summary>
    ''' The flow-control values sit in the high byte, so they can be combined with Or;
    ''' FT_SetFlowControl below takes them as a Char.
    ''' </summary>
    Public Const FT_FLOW_RTS_CTS As UShort = &H100
    Public Const FT_FLOW_DTR_DSR As UShort = &H200
    Public Const FT_FLOW_XON_XOFF As UShort = &H400
    ' ftPurge Mask Values
    Public Const FT_PURGE_RX As Byte = 1
    Public Const FT_PURGE_TX As Byte = 2
    ' Event Types for use with ftSetEventNotification
    Public Const FT_EVENT_RXCHAR As UInteger = 1
    Public Const FT_EVENT_MODEM_STATUS As UInteger = 2
#End Region

#Region "<Declarations>"

    ''' <summary>
    ''' Status codes returned by every FTD2XX call declared below. Members after FT_OK count up by
    ''' one, so FT_DEVICE_NOT_FOUND is 2 and FT_OTHER_ERROR is 17. Only FT_OK is treated as success,
    ''' and DownloadButton_Click compares ftStatus with it to tell a failed open from other bootload
    ''' errors.
    ''' </summary>
    Private Enum FT_STATUS As Int32
        FT_OK = 0
        FT_INVALID_HANDLE
        FT_DEVICE_NOT_FOUND
        FT_DEVICE_NOT_OPENED
        FT_IO_ERROR
        FT_INSUFFICIENT_RESOURCES
        FT_INVALID_PARAMETER
        FT_INVALID_BAUD_RATE
        FT_DEVICE_NOT_OPENED_FOR_ERASE
        FT_DEVICE_NOT_OPENED_FOR_WRITE
        FT_FAILED_TO_WRITE_DEVICE
        FT_EEPROM_READ_FAILED
        FT_EEPROM_WRITE_FAILED
        FT_EEPROM_ERASE_FAILED
        FT_EEPROM_NOT_PRESENT
        FT_EEPROM_NOT_PROGRAMMED
        FT_INVALID_ARGS
        FT_OTHER_ERROR
    End Enum

#End Region

#Region "<Dll declarations>"
#Disable Warning BC42401 ' Member verbergen door handtekening

    ''' <summary>
    ''' FTD2XX.dll entry points. Each returns an FT_STATUS and, once FT_OpenEx has run, takes the
    ''' UInt32 handle kept in ftHandle1. The two FT_ListDevices overloads differ only in whether the
    ''' first argument is a pointer or a number.
    ''' </summary>
    <System.Runtime.InteropServices.DllImportAttribute("FTD2XX.dll")> _
    Private Shared Function FT_ListDevices(ByVal pvArg1 As IntPtr, ByVal pvArg2 As IntPtr, ByVal dwFlags As UInt32) As FT_STATUS
    End Function

    <System.Runtime.InteropServices.DllImportAttribute("FTD2XX.dll")> _
    Private Shared Function FT_ListDevices(ByVal pvArg1 As UInt32, ByVal pvArg2 As IntPtr, ByVal dwFlags As UInt32) As FT_STATUS
    End Function

    <System.Runtime.InteropServices.DllImportAttribute("FTD2XX.dll")> _
    Private Shared Function FT_Open(ByVal uiPort As UInt32, ByRef ftHandle As UInt32) As FT_STATUS
    End Function

    ''' <summary>
    ''' pvArg1 holds the description or the serial number as bytes, and dwFlags says which of the
    ''' two it is; Download and Read pass the ASCII bytes of a description.
    ''' </summary>
    <System.Runtime.InteropServices.DllImportAttribute("FTD2XX.dll")> _
    Private Shared Function FT_OpenEx(ByVal pvArg1 As Byte(), ByVal dwFlags As UInt32, ByRef ftHandle As UInt32) As FT_STATUS
    End Function

    <System.Runtime.InteropServices.DllImportAttribute("FTD2XX.dll")> _
    Private Shared Function FT_Close(ByVal ftHandle As UInt32) As FT_STATUS
    End Function

    ''' <summary>
    ''' Returns once dwBytesToRead bytes have arrived or the read timeout set by FT_SetTimeouts has
    ''' passed, with lpdwBytesReturned holding the count actually read. The callers in this form
    ''' look at the buffer contents, not at that count.
    ''' </summary>
    <System.Runtime.InteropServices.DllImportAttribute("FTD2XX.dll")> _
    Private Shared Function FT_Read(ByVal ftHandle As UInt32, ByVal lpBuffer As Byte(), ByVal dwBytesToRead As UInt32, ByRef lpdwBytesReturned As UInt32) As FT_STATUS
    End Function

    <System.Runtime.InteropServices.DllImportAttribute("FTD2XX.dll")> _
    Private Shared Function FT_Write(ByVal ftHandle As UInt32, ByVal lpBuffer As Byte(), ByVal dwBytesToRead As UInt32, ByRef lpdwBytesWritten As UInt32) As FT_STATUS
    End Function

    <System.Runtime.InteropServices.DllImportAttribute("FTD2XX.dll")> _
    Private Shared Function FT_SetBaudRate(ByVal ftHandle As UInt32, ByVal dwBaudRate As UInt32) As FT_STATUS
    End Function

    <System.Runtime.InteropServices.DllImportAttribute("FTD2XX.dll")> _
    Private Shared Function FT_SetDataCharacteristics(ByVal ftHandle As UInt32, ByVal uWordLength As Byte, ByVal uStopBits As Byte, ByVal uParity As Byte) As FT_STATUS
    End Function

    <System.Runtime.InteropServices.DllImportAttribute("FTD2XX.dll")> _
    Private Shared Function FT_SetFlowControl(ByVal ftHandle As UInt32, ByVal usFlowControl As Char, ByVal uXon As Byte, ByVal uXoff As Byte) As FT_STATUS
    End Function

    <System.Runtime.InteropServices.DllImportAttribute("FTD2XX.dll")> _
    Private Shared Function FT_SetDtr(ByVal ftHandle As UInt32) As FT_STATUS
    End Function

    <System.Runtime.InteropServices.DllImportAttribute("FTD2XX.dll")> _
    Private Shared Function FT_ClrDtr(ByVal ftHandle As UInt32) As FT_STATUS
    End Function

    <System.Runtime.InteropServices.DllImportAttribute("FTD2XX.dll")> _
    Private Shared Function FT_SetRts(ByVal ftHandle As UInt32) As FT_STATUS
    End Function

    <System.Runtime.InteropServices.DllImportAttribute("FTD2XX.dll")> _
    Private Shared Function FT_ClrRts(ByVal ftHandle As UInt32) As FT_STATUS
    End Function

    <System.Runtime.InteropServices.DllImportAttribute("FTD2XX.dll")> _
    Private Shared Function FT_GetModemStatus(ByVal ftHandle As UInt32, ByRef lpdwModemStatus As UInt32) As FT_STATUS
    End Function

    <System.Runtime.InteropServices.DllImportAttribute("FTD2XX.dll")> _
    Private Shared Function FT_SetChars(ByVal ftHandle As UInt32, ByVal uEventCh As Byte, ByVal uEventChEn As Byte, ByVal uErrorCh As Byte, ByVal uErrorChEn As Byte) As FT_STATUS
    End Function

    <System.Runtime.InteropServices.DllImportAttribute("FTD2XX.dll")> _
    Private Shared Function FT_Purge(ByVal ftHandle As UInt32, ByVal dwMask As UInt32) As FT_STATUS
    End Function

    ''' <summary>
    ''' Both times are in milliseconds. Download uses 250 ms while polling for the handshake and
    ''' then raises the read timeout to 65500 ms.
    ''' </summary>
    <System.Runtime.InteropServices.DllImportAttribute("FTD2XX.dll")> _
    Private Shared Function FT_SetTimeouts(ByVal ftHandle As UInt32, ByVal dwReadTimeout As UInt32, ByVal dwWriteTimeout As UInt32) As FT_STATUS
    End Function

    <System.Runtime.InteropServices.DllImportAttribute("FTD2XX.dll")> _
    Private Shared Function FT_GetQueueStatus(ByVal ftHandle As UInt32, ByRef lpdwAmountInRxQueue As UInt32) As FT_STATUS
    End Function

    <System.Runtime.InteropServices.DllImportAttribute("FTD2XX.dll")> _
    Private Shared Function FT_SetBreakOn(ByVal ftHandle As UInt32) As FT_STATUS
    End Function

    <System.Runtime.InteropServices.DllImportAttribute("FTD2XX.dll")> _
    Private Shared Function FT_SetBreakOff(ByVal ftHandle As UInt32) As FT_STATUS
    End Function

    ''' <summary>
    ''' Fills in the byte counts queued for reading and for writing, plus the event status. The wait
    ''' loops poll the receive count until it is nonzero before they read.
    ''' </summary>
    <System.Runtime.InteropServices.DllImportAttribute("FTD2XX.dll")> _
    Private Shared Function FT_GetStatus(ByVal ftHandle As UInt32, ByRef lpdwAmountInRxQueue As UInt32, ByRef lpdwAmountInTxQueue As UInt32, ByRef lpdwEventStatus As UInt32) As FT_STATUS
    End Function

    <System.Runtime.InteropServices.DllImportAttribute("FTD2XX.dll")> _
    Private Shared Function FT_SetEventNotification(ByVal ftHandle As UInt32, ByVal dwEventMask As UInt32, ByVal pvArg As IntPtr) As FT_STATUS
    End Function

    <System.Runtime.InteropServices.DllImportAttribute("FTD2XX.dll")> _
    Private Shared Function FT_ResetDevice(ByVal ftHandle As UInt32) As FT_STATUS
    End Function

    <System.Runtime.InteropServices.DllImportAttribute("FTD2XX.dll")> _
    Private Shared Function FT_SetDivisor(ByVal ftHandle As UInt32, ByVal usDivisor As Char) As FT_STATUS
    End Function

    <System.Runtime.InteropServices.DllImportAttribute("FTD2XX.dll")> _
    Private Shared Function FT_GetLatencyTimer(ByVal ftHandle As UInt32, ByRef pucTimer As Byte) As FT_STATUS
    End Function

    <System.Runtime.InteropServices.DllImportAttribute("FTD2XX.dll")> _
    Private Shared Function FT_SetLatencyTimer(ByVal ftHandle As UInt32, ByVal ucTimer As Byte) As FT_STATUS
    End Function

    <System.Runtime.InteropServices.DllImportAttribute("FTD2XX.dll")> _
    Private Shared Function FT_GetBitMode(ByVal ftHandle As UInt32, ByRef pucMode As Byte) As FT_STATUS
    End Function

    ''' <summary>
    ''' ucMask carries the pin values for the bitbang mode given in ucEnable. Download and Read use
    ''' the CBUS bitbang mode from PlusOBDCom with three masks sent in a timed sequence.
    ''' </summary>
    <System.Runtime.InteropServices.DllImportAttribute("FTD2XX.dll")> _
    Private Shared Function FT_SetBitMode(ByVal ftHandle As UInt32, ByVal ucMask As Byte, ByVal ucEnable As Byte) As FT_STATUS
    End Function

    <System.Runtime.InteropServices.DllImportAttribute("FTD2XX.dll")> _
    Private Shared Function FT_SetUSBParameters(ByVal ftHandle As UInt32, ByVal dwInTransferSize As UInt32, ByVal dwOutTransferSize As UInt32) As FT_STATUS
    End Function

#Enable Warning BC42401 ' Member verbergen door handtekening

#End Region

    ''' <summary>
    ''' Temp-folder paths of the extracted package parts. OpenPackFile and OpenPackFileSilent set
    ''' them and DeleteTempFiles removes the files. The ending of the firmware path also selects the
    ''' bootloader description and the baud rate in Download and Read.
    ''' </summary>
    Dim strFirmware As String = String.Empty
    Dim strLanguage As String = String.Empty
    Dim strSettings As String = String.Empty
    ''' <summary>
    ''' Extracted .xpicture paths, in package part order. DownloadButton_Click dequeues and sends
    ''' them in that order, and DeleteTempFiles deletes only the files whose entries are still
    ''' queued.
    ''' </summary>
    Dim quePicture As Queue
    ''' <summary>
    ''' Lock flags that SendSettings clears and that wzpLoadFirmware_CloseFromNext combines into a
    ''' flag byte. Any flag that is set fills the text that keeps the serial and unlock page in the
    ''' wizard.
    ''' </summary>
    Private FactorySettingslocked As Boolean
    Private DistributorSettingslocked As Boolean
    Private CustomerSettingslocked As Boolean
    Private datDownloadStartTime As DateTime
    ''' <summary>
    ''' Guards the draining of IncommingMessages in bgwMonitor_ProgressChanged; it is created in the
    ''' constructor.
    ''' </summary>
    Private mIncomming As System.Threading.Mutex
    Private IncommingMessages As New Queue
    ''' <summary>
    ''' Receive count, transmit count and event status filled in by FT_GetStatus. The busy-wait
    ''' loops spin until rxq is nonzero.
    ''' </summary>
    Private rxq As UInt32
    Private txq As UInt32
    Private estat As UInt32
    ''' <summary>
    ''' Byte count written by each FT_Read and FT_Write call; every call shares it, so it holds the
    ''' count of the latest call.
    ''' </summary>
    Private BytesReceived As UInt32
    ''' <summary>
    ''' Reply buffer that Download and Read recreate at 256 bytes before talking to the device.
    ''' One-byte replies land in element 0.
    ''' </summary>
    Private RxBuffer() As Byte
    ''' <summary>
    ''' Status of the last FTD2XX call that stored its result. DownloadButton_Click reads it after a
    ''' failed bootload to tell whether the open itself failed.
    ''' </summary>
    Private ftStatus As FT_STATUS
    ''' <summary>
    ''' Device handle from FT_OpenEx. It is reset to 0 before each open and passed to every later
    ''' FT_ call until FT_Close.
    ''' </summary>
    Private ftHandle1 As UInt32
    ''' <summary>
    ''' Log record count, stored when progress report 1 is handled. Report 2 then prints records 0
    ''' through this value.
    ''' </summary>
    Private EEpromPageNr As Byte

    ''' <summary>
    ''' Holds one file split into rows for the bkgBinary worker. DownloadBinary consumes the rows
    ''' from a queue one at a time, and a copy is also kept for GetRow. The object also carries the
    ''' flash start address, the address type and whether to erase first.
    ''' </summary>
    Private Class cDownload
        Public Enum DownloadType
            Picture
            Firmware
            Language
        End Enum

        Private m_strPath As String
        Private m_Type As DownloadType
        Private m_intItems As Integer
        Private m_Data(0)() As Byte
        Private m_queData As Queue(Of Byte())
        Private m_bytAddressType As Byte
        Private m_EraseMem As Boolean
        ''' <summary>
        ''' The only constructor always replaces this initial value with StartAddress.
        ''' </summary>
        Private m_FlashAddr As Int64 = &H741000

        ''' <summary>
        ''' Items and the queue start empty. Rows are added with AddRow before the object is handed
        ''' to the worker.
        ''' </summary>
        Sub New(ByVal Path As String, ByVal Type As DownloadType, ByVal StartAddress As Int64, ByVal bytAddressType As Byte, ByVal EraseMem As Boolean)
            m_strPath = Path
            m_Type = Type
            m_FlashAddr = StartAddress
            m_bytAddressType = bytAddressType
            m_intItems = 0
            m_queData = New Queue(Of Byte())
            m_EraseMem = EraseMem
        End Sub

        ReadOnly Property Path() As String
            Get
                Path = m_strPath
            End Get
        End Property
        ReadOnly Property Type() As DownloadType
            Get
                Type = m_Type
            End Get
        End Property
        Property Address() As Int64
            Get
                Address = m_FlashAddr
            End Get
            Set(ByVal Value As Int64)
                m_FlashAddr = Value
            End Set
        End Property
        Property AddressType() As Byte
            Get
                AddressType = m_bytAddressType
            End Get
            Set(ByVal Value As Byte)
                m_bytAddressType = Value
            End Set
        End Property
        Property EraseMem() As Boolean
            Get
                EraseMem = m_EraseMem
            End Get
            Set(ByVal Value As Boolean)
                m_EraseMem = Value
            End Set
        End Property

        ''' <summary>
        ''' Enqueues the row and also stores it in m_Data at index Items. m_Data starts with one
        ''' slot, so the first row fills slot 0 in place and each later row grows the array by one
        ''' slot. Items counts the rows added and does not drop as the queue drains.
        ''' </summary>
        Sub AddRow(ByVal bytRow() As Byte)
            m_queData.Enqueue(bytRow)
            If m_intItems = 0 Then
                Array.Resize(m_Data(0), bytRow.Length)
                Array.Copy(bytRow, 0, m_Data(0), 0, bytRow.Length)
                m_intItems += 1
            Else
                Array.Resize(m_Data, m_intItems + 1)
                Array.Resize(m_Data(m_intItems), bytRow.Length + 1)
                Array.Copy(bytRow, 0, m_Data(m_intItems), 0, bytRow.Length)
                m_intItems += 1
            End If

        End Sub

        ''' <summary>
        ''' Returns the stored row, or a one-byte array holding 0 when row is at or past Items. For
        ''' example, GetRow(3) on a three-row file returns that single zero byte.
        ''' </summary>
        Function GetRow(ByVal row As Integer) As Byte()
            If (row < m_intItems) Then
                GetRow = m_Data(row)
            Else
                Dim bytNothing(0) As Byte
                GetRow = bytNothing
            End If
        End Function

        ''' <summary>
        ''' Total number of rows added. DownloadBinary passes it with every WriteFlash call.
        ''' </summary>
        ReadOnly Property Items() As Integer
            Get
                Items = m_intItems
            End Get
        End Property

        ''' <summary>
        ''' Each read of this property removes and returns the next row in the order added, so
        ''' reading it twice skips a row. Reading an empty queue throws InvalidOperationException,
        ''' which is why DownloadBinary checks QueLength first.
        ''' </summary>
        ReadOnly Property Dequeue() As Byte()
            Get
                Dequeue = m_queData.Dequeue
            End Get
        End Property

        ''' <summary>
        ''' Number of rows still queued; it falls as Dequeue is read, while Items stays fixed.
        ''' </summary>
        ReadOnly Property QueLength() As Integer
            Get
                QueLength = m_queData.Count
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Parses one received frame. Byte 0 is the destination module, byte 1 the source module, byte
    ''' 2 the total length including the four header bytes, byte 3 the command, and the payload
    ''' follows. Raw keeps the frame cut to that length.
    ''' </summary>
    Private Class OBDPMessage

        ''' <summary>
        ''' Module numbers carried in the first two frame bytes. The values &amp;HF0 to &amp;HF9 put
        ''' the digit of R0 to R9 in the low nibble.
        ''' </summary>
        Public Enum OBDPModules
            OBDp_MAIN_MODULE = 0
            OBDp_COMM_MODULE = 1
            OBDp_OBD_MODULE = 2
            OBDp_GUI_MODULE = 3
            OBDp_GP_MODULE = 4
            OBDp_TEST_MODULE = 5
            OBDp_COMM_MODULE_DEBUG = &HE0
            OBDp_COMM_MODULE_R0 = &HF0
            OBDp_COMM_MODULE_R1 = &HF1
            OBDp_COMM_MODULE_R2 = &HF2
            OBDp_COMM_MODULE_R3 = &HF3
            OBDp_COMM_MODULE_R4 = &HF4
            OBDp_COMM_MODULE_R5 = &HF5
            OBDp_COMM_MODULE_R6 = &HF6
            OBDp_COMM_MODULE_R7 = &HF7
            OBDp_COMM_MODULE_R8 = &HF8
            OBDp_COMM_MODULE_R9 = &HF9
        End Enum

        ' OBDp protocol documentation Indicator commands
        Enum OBDPCommands
            ' General commands
            OBDp_M_STATUS = 1
            ''' <summary>
            ''' Members without a value count on from the one before, so OBDp_BEEP is 2,
            ''' OBDp_GUI_PRINT_RECT is 3 and OBDp_GUI_NEW_KEY is 5. Several names share a value, so
            ''' a Select Case on Command matches a byte by its value whichever name it uses.
            ''' </summary>
            OBDp_BEEP
            ' GUI indicator commands
            OBDp_GUI_PRINT_RECT
            OBDp_GUI_PRINT_FIXED_RECT
            OBDp_GUI_NEW_KEY                                     'Supprts KEY_DOWN KEY_ENTER KEY_UP KEY_ESC
            '
            ' Keypress defines to be used with OBDp_GUI_NEW_KEY        
            '
            KEY_DOWN = 1
            ''' <summary>
            ''' The key codes are single bits (1, 2, 4, 8), so one byte can hold several keys; the
            ''' released and repeat states use bits 128 and 64.
            ''' </summary>
            KEY_ENTER = 2
            KEY_UP = 4
            KEY_ESC = 8

            ' Higher bits from keypress values is encoded in bits see below 
            '
            KEY_IS_RELEASED = 128            ' Key is released
            KEY_TIMER = 64                   ' cleared for first trigger set for repeated
            ' GUI show screen
            OBDp_GUI_SHOW_SCREEN_NR = 6                          'Switches the current screen nr visible.
            ''' <summary>
            ''' Counting resumes from the 6 set just above, giving OBDp_GUI_SET_TEXT the value 7 up
            ''' to OBDp_GUI_REDRAW_OBJECTS at 11.
            ''' </summary>
            OBDp_GUI_SET_TEXT                                    'Sets the string assiciated with a object, (Cursor is not incremented)
            OBDp_GUI_SET_FIRSTROWINDEX                           'Sets first rownr printed of a object.
            OBDp_GUI_GET_FIRSTROWINDEX                           'Returns the first rowindex printed of a object.
            OBDp_GUI_SET_NUM_OF_ROWS                             'Sets how many rows that should be printed of the object.
            OBDp_GUI_REDRAW_OBJECTS                              'Forces the marked objects on the screen to be redrawed on LCD.
            ' GP commands
            OBDp_GP_M_STATUS = 1                                 'Main status if power source is external etc.
            ''' <summary>
            ''' From 12 the GP commands count on: OBDp_GP_M_WRITE_RTC is 13, OBDp_GP_M_WRITE_FLASH
            ''' 17, OBDp_GP_M_ERASE_FLASH 21 and OBDp_GP_M_SENDJ1850 25. CheckStartup compares the
            ''' raw command byte with 12 and 13.
            ''' </summary>
            OBDp_GP_M_READ_RTC = 12
            OBDp_GP_M_WRITE_RTC
            OBDp_GP_M_READ_EEPROM
            OBDp_GP_M_WRITE_EEPROM
            OBDp_GP_M_SET_BRIGHTNESS
            OBDp_GP_M_WRITE_FLASH
            OBDp_GP_M_READ_FLASH
            OBDp_GP_M_GET_AD_RAW                                 'A/D conversion data
            OBDp_GUI_SWITCH_SCREEN
            OBDp_GP_M_ERASE_FLASH
            OBDp_GP_M_READ_FSA506
            OBDp_GP_M_WRITE_CMD_FSA506
            OBDp_GP_M_INIT_FSA506
            OBDp_GP_M_SENDJ1850
            ' GP commands continued
            ' Defines for O400 settings configuration
            OBDp_GP_M_READ_SETTINGS = 29
            ''' <summary>
            ''' Counting restarts at 29, so OBDp_GP_M_WRITE_SETTINGS is 30. The OBD commands that
            ''' follow run from 33 (OBDp_OBD_M_UPDATE_DATALIST) to 39 (OBDp_OBD_READ_DEBUG).
            ''' </summary>
            OBDp_GP_M_WRITE_SETTINGS
            OBDp_GP_PRESENT_LANG_OPT
            OBDp_GP_LANG_OPT_SET
            ' OBD commands
            OBDp_OBD_M_UPDATE_DATALIST
            OBDp_OBD_M_UPDATE_DATALIST_NOMORE
            OBDp_OBD_M_GET_MODE_PID
            OBDp_OBD_M_CONNECT
            OBDp_OBD_M_BUILD_PID_LIST
            OBDp_OBD_RESET_CONNECTION
            OBDp_OBD_READ_DEBUG
            ' Test commands
            OBDp_TEST_M_START_TEST = &H30                        ' To start a test from the test menu
            ''' <summary>
            ''' &amp;H30 is 48, so OBDp_SHOW_TEST_DETAILS is 49.
            ''' </summary>
            OBDp_SHOW_TEST_DETAILS                               ' Show test details for a recently completed test
            ' Name Commands
            OBDp_DEBUG_MESSAGE0 = &HE0
            OBDp_DEBUG_MESSAGE1 = &HE1
            OBDp_DEBUG_MESSAGE2 = &HE2
            OBDp_COMM_MODULE_RE = &HFE                           'Check for PD
            OBDp_COMM_MODULE_RF = &HFF
        End Enum

        Private m_bytSourceModule As OBDPModules
        Private m_bytDestModule As OBDPModules
        Private m_bytLength As Byte
        Private m_bytCommand As OBDPCommands
        Private m_Payload() As Byte
        Private m_RawData() As Byte

        ''' <summary>
        ''' The length byte sets both sizes. A frame whose byte 2 is 7 gives a three-byte payload
        ''' taken from bytes 4 to 6 and a seven-byte Raw. The input must hold at least that many
        ''' bytes, and the length must be at least 4; otherwise Array.Resize gets a negative size
        ''' and throws.
        ''' </summary>
        Sub New(ByVal bytInput() As Byte)
            m_bytDestModule = bytInput(0)
            m_bytSourceModule = bytInput(1)
            m_bytLength = bytInput(2)
            m_bytCommand = bytInput(3)
            Array.Resize(m_Payload, m_bytLength - 4)
            Array.Copy(bytInput, 4, m_Payload, 0, m_bytLength - 4)
            Array.Resize(m_RawData, m_bytLength)
            Array.Copy(bytInput, 0, m_RawData, 0, m_bytLength)
        End Sub

        ReadOnly Property SourceModule() As OBDPModules
            Get
                SourceModule = m_bytSourceModule
            End Get
        End Property
        ReadOnly Property DestModule() As OBDPModules
            Get
                DestModule = m_bytDestModule
            End Get
        End Property
        ReadOnly Property Length() As Byte
            Get
                Length = m_bytLength
            End Get
        End Property
        ReadOnly Property Command() As OBDPCommands
            Get
                Command = m_bytCommand
            End Get
        End Property
        ''' <summary>
        ''' Raw and Payload hand out the internal arrays, not copies.
        ''' </summary>
        ReadOnly Property Raw() As Byte()
            Get
                Raw = m_RawData
            End Get
        End Property
        ReadOnly Property Payload() As Byte()
            Get
                Payload = m_Payload
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Last write-flash reply and the flag saying it has arrived. HandleIncommingData sets both on
    ''' the UI thread, and DownloadBinary polls them from its worker.
    ''' </summary>
    Private m_OBDWriteFlash As OBDPMessage
    Private m_bolWriteFlash As Boolean
    ''' <summary>
    ''' bkgBinary_RunWorkerCompleted sets these, and SendPicture also sets m_PictureSent when the
    ''' picture file is absent. They end the waits in DownloadButton_Click.
    ''' </summary>
    Private m_LanguageSent As Boolean
    Private m_PictureSent As Boolean
    ''' <summary>
    ''' Set when an erase reply reports success. DownloadBinary clears it before asking for the
    ''' erase and then waits for it.
    ''' </summary>
    Private m_EraseFlash As Boolean
    ''' <summary>
    ''' Set when the device answers a settings write; this ends the wait that follows SendSettings.
    ''' </summary>
    Private m_bolSettingsResponse As Boolean

    ''' <summary>
    ''' Sets the fixed captions, loads any .opf package named on the command line, fills the port
    ''' list and creates the mutex for the monitor queue. A package loaded here fills
    ''' SRecordPathText, which Form1_Load uses to skip ahead one wizard page.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

        cmdBrowseForText.Text = "Browse"
        Browse.Text = "Browse"
        LogButton.Text = "Log"
        cmdSettingsBrowse.Text = "Browse"
        cmdSendSettings.Text = "Send"
        cmdSendStrings.Text = "Send"
        ifpStart.PageText = "Welcome to the configuration wizard for burning firmware, language and settings to O400 hardware."
        ifpStart.PageTitle = "Welcome!"
        ifpEnd.PageText = "This completes the configuration of the device."
        ifpEnd.PageTitle = "All finished!"
        hedBootloader.Title = "Firmware"
        hedBootloader.Description = "Flash the device"
        hedLanguage.Title = "Language"
        hedLanguage.Description = "Load language  into device."
        hedSettings.Title = "Settings"
        hedSettings.Description = "Load settings into device."
        hedSettingslocked.Title = "Serial and unlocey"
        hedSettingslocked.Description = "Some settings are locked. For serial unlockey and other information copy below text in excel sheet."
        SRecordPathText.Text = String.Empty
        quePicture = New Queue

        ' GetCommandLineArgs also returns the program path, as its first entry. Only arguments
        ' ending in .opf (case-sensitive) are opened, and each later one overwrites the firmware,
        ' language and settings paths and adds its pictures to the queue.
        For Each strArgument As String In System.Environment.GetCommandLineArgs()
            If strArgument.EndsWith(".opf") Then
                If OpenPackFile(strArgument) Then
                    SRecordPathText.Text = strArgument
                Else
                    MessageBox.Show("The package file could not be opened.", "Open package")
                End If
            End If
        Next

        ' GetPortNames lists the serial ports present when the form is built; ports added later do
        ' not appear.
        ComPortBox.Items.AddRange(SerialPort.GetPortNames())
        mIncomming = New System.Threading.Mutex
    End Sub

#Region "Write to Device code"

    ''' <summary>
    ''' Closes the port before setting PortName, because SerialPort throws when the name is changed
    ''' while the port is open.
    ''' </summary>
    Private Sub ComPortBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        If serialPort1.IsOpen Then
            serialPort1.Close()
        End If
        serialPort1.PortName = ComPortBox.SelectedItem.ToString

        If (serialPort1.IsOpen = False) Then
            Try
                MessageText.Clear()
            Catch
                MessageText.AppendText("Select the port to connect to device")
            End Try
        End If
    End Sub

#Region "old code"
#Disable Warning BC42105 ' Functie verlaat niet alle codepaden
    ''' <summary>
    ''' Reads two hex digits starting at byteNumber, most significant first. '0'-'9' give 0-9,
    ''' 'A'-'F' give 10-15 after a further 7 is subtracted, and 'a'-'f' also have 32 subtracted. For
    ''' "4F" the result is 4*16+15 = 79.
    ''' </summary>
    Private Function hex2dec(ByVal lineData As String, ByVal byteNumber As Integer) As Byte
        Dim dataout As Byte = 0
        Dim i As Byte = 0
        While i < 2
            Dim bytTemp As Byte = AscW(lineData(byteNumber)) - 48
            If (bytTemp > 9) Then
                bytTemp = bytTemp - 7
            End If
            If (bytTemp > 15) Then
                bytTemp = bytTemp - 32
            End If
            If ((bytTemp <= 15) AndAlso (bytTemp >= 0)) Then
                byteNumber = byteNumber + 1
                dataout = dataout * 16
                dataout = dataout + bytTemp
                i = i + 1
            Else
                Return 0
            End If
        End While
        Return dataout
    End Function

    ''' <summary>
    ''' Sends one hex-coded line. The first byte gives a count n (0 is read as 8), and n + 1 bytes
    ''' are decoded from positions 0, 2, ... 2n, so the count byte is sent too; a line starting "03"
    ''' sends 4 bytes. The write is repeated until the device answers 128, and only that reply ends
    ''' the loop.
    ''' </summary>
    Private Sub SendCodedLine(ByVal line As String)
        Dim pos As Integer
        Dim sendlen As UInteger
        Dim bolCheckSumOK As Boolean = False
        Dim bytSendData(999) As Byte
        Dim bytReturnData(0) As Byte
        Dim bytLength As Byte = 0
        bytLength = hex2dec(line, 0)
        sendlen = 0
        If bytLength = 0 Then bytLength = 8
        pos = 0
        While (pos <= (2 * bytLength))
            bytSendData(sendlen) = hex2dec(line, pos)
            sendlen = sendlen + 1
            pos = pos + 2
        End While
        While Not bolCheckSumOK
            ftStatus = FT_Write(ftHandle1, bytSendData, sendlen, BytesReceived)
            ftStatus = FT_Read(ftHandle1, bytReturnData, 1, BytesReceived)
            If bytReturnData(0) = 128 Then
                bolCheckSumOK = True
            Else
                bolCheckSumOK = False
            End If
        End While
    End Sub

    ''' <summary>
    ''' Handles an S-record line by its type character. For S2 it decodes the byte count at position
    ''' 2 and that many bytes after it, sends the count plus the data, and repeats until the reply
    ''' is 128. For S9 it sends a single 0. S0 and S1 lines send nothing.
    ''' </summary>
    Private Sub LFAE_SCI_s_line_process(ByVal line As String)
        Dim bytLength As Byte = 0
        Dim pos As Integer
        Dim sendlen As UInteger
        Dim bytSendACKData(0) As Byte
        Dim bytSendData(999) As Byte
        Dim bolCheckSumOK As Boolean = False
        Select Case line(1)
            Case Chr(49) '1 
                'Not used
            Case Chr(50) '2 
                While Not bolCheckSumOK
                    bytLength = hex2dec(line, 2)
                    bytSendACKData(0) = bytLength
                    bytSendData(0) = bytLength
                    sendlen = 1
                    pos = 4
                    While (pos < ((2 * bytLength) + 4))
                        bytSendData(sendlen) = hex2dec(line, pos)
                        sendlen = sendlen + 1
                        pos = pos + 2
                    End While
                    ftStatus = FT_Write(ftHandle1, bytSendData, sendlen, BytesReceived)
                    ftStatus = FT_Read(ftHandle1, bytSendACKData, 1, BytesReceived)
                    If bytSendACKData(0) = 128 Then
                        bolCheckSumOK = True
                    Else
                        bolCheckSumOK = False
                    End If
                End While
            Case Chr(57) '9 CC Checksum
                bytSendACKData(0) = 0
                ftStatus = FT_Write(ftHandle1, bytSendACKData, 1, BytesReceived)
            Case Chr(48) '0 
                'Not used
        End Select
    End Sub
#Enable Warning BC42105 ' Functie verlaat niet alle codepaden
#End Region

    ''' <summary>
    ''' Sends a five-byte erase frame: EraseType, three address bytes, and a check byte equal to 255
    ''' minus the masked sum of the first four. For type &amp;H40 at &amp;H7FF400 the sum 64+127+244
    ''' = 435 masks to 179, so the check byte is 76. Returns True only when the reply byte is 128.
    ''' </summary>
    Private Function EraseFlashAddr(ByVal Addr As UInt32, ByVal EraseType As Byte) As Boolean
        Dim bytSendData(4) As Byte
        Dim bytReturnData(0) As Byte
        Dim i As Byte

        Dim bytchecksum As Byte = 0

        bytSendData(0) = EraseType                             'Sector

        ' Only the low 24 bits of Addr are sent, high byte first, so &H7FF400 goes out as &H7F,
        ' &HF4, &H00.
        bytSendData(1) = (Addr And &HFF0000) >> 16
        bytSendData(2) = (Addr And &HFF00) >> 8
        bytSendData(3) = (Addr And &HFF)

        For i = 0 To 3
            bytchecksum = (CInt(bytchecksum) + bytSendData(i)) And &HFF
        Next

        bytSendData(4) = 255 - bytchecksum
        ftStatus = FT_Write(ftHandle1, bytSendData, 5, BytesReceived)
        ftStatus = FT_Read(ftHandle1, bytReturnData, 1, BytesReceived)
        If bytReturnData(0) = 128 Then

            EraseFlashAddr = True
        Else
            EraseFlashAddr = False

        End If

    End Function

    ''' <summary>
    ''' Erases at addresses stepping down by 1024 from &amp;H7FF400 to &amp;H7E0000 inclusive, which
    ''' is 126 calls, and then the three addresses below with type &amp;H41. It stops at the first
    ''' call not answered with 128. The final call with address and type 0 goes out without a check
    ''' on its reply, and the function then returns True.
    ''' </summary>
    Private Function EraseFlash() As Boolean
        Dim Addr As UInt32 = &H7FF400

        While Addr >= &H7E0000

            If Not EraseFlashAddr(Addr, &H40) Then
                Return False
            End If

            ' Addr is unsigned, but after the last pass it stops at &H7DFC00, far above zero, so
            ' the subtraction cannot wrap.
            Addr -= 1024
        End While
        If Not EraseFlashAddr(&H780000, &H41) Then                  'Erase top of flash segment
            Return False
        End If
        If Not EraseFlashAddr(&H7A0000, &H41) Then                  'Erase mid of flash segment
            Return False
        End If
        If Not EraseFlashAddr(&H7C0000, &H41) Then                  'Erase bottom of flash segment
            Return False
        End If
        EraseFlashAddr(&H0, &H0)
        Return True
    End Function

    ''' <summary>
    ''' Reads the log that the bootloader sends after the handshake. When the first byte n is not
    ''' 255, (n + 1) ten-byte records follow: n = 3 reads 40 bytes, and n = 254 reads 2550 bytes
    ''' into the 3000-byte buffer. Report 1 carries n and is sent before report 2, so the UI handler
    ''' knows how many records to print. A trailing byte is then read and dropped.
    ''' </summary>
    Private Function GetLog() As Boolean
        ' This local hides the field of the same name. The field is filled only when report 1
        ' reaches the UI handler.
        Dim EEpromPageNr As Byte

        Dim NewRxBuffer(2999) As Byte
        Dim bytReturnData(0) As Byte

        ' RxBuffer must already exist here; Download and Read create it before calling.
        ftStatus = FT_Read(ftHandle1, RxBuffer, 1, BytesReceived)

        If (RxBuffer(0) <> 255) Then

            rxq = 0
            txq = 0
            estat = 0
            EEpromPageNr = RxBuffer(0)

            bgwDownloader.ReportProgress(1, EEpromPageNr) 'Number of pages with log

            ' Busy-waits with no time limit until at least one byte is queued, so the read below
            ' starts only after data has begun to arrive.
            Do
                ftStatus = FT_GetStatus(ftHandle1, rxq, txq, estat)
                Console.WriteLine(rxq.ToString)
            Loop While (rxq = 0)

            ftStatus = FT_Read(ftHandle1, NewRxBuffer, (EEpromPageNr + 1) * 10, BytesReceived)

            bgwDownloader.ReportProgress(2, NewRxBuffer)

            Do
                ftStatus = FT_GetStatus(ftHandle1, rxq, txq, estat)
                Console.WriteLine(rxq.ToString)
            Loop While (rxq = 0)

            ftStatus = FT_Read(ftHandle1, bytReturnData, 1, BytesReceived)

        End If

        GetLog = True

    End Function

    ''' <summary>
    ''' Sends the PC clock as an eight-byte frame: &amp;H44, the last two digits of the year, month,
    ''' day, hour, minute and two zero bytes. Seconds are not sent, and no reply is read.
    ''' </summary>
    Private Function SendTimeDate() As Boolean
        Dim bytSendData(7) As Byte

        bytSendData(0) = &H44
        bytSendData(1) = (Date.Now.Year Mod 100)
        bytSendData(2) = Date.Now.Month
        bytSendData(3) = Date.Now.Day
        bytSendData(4) = Date.Now.Hour
        bytSendData(5) = Date.Now.Minute
        bytSendData(6) = 0
        bytSendData(7) = 0

        ftStatus = FT_Write(ftHandle1, bytSendData, 8, BytesReceived)

        SendTimeDate = True

    End Function

    ''' <summary>
    ''' Firmware job of bgwDownloader. Opens the bootloader by description, steps the CBUS pins,
    ''' sets 8N1 and the baud rate, then handshakes: it sends 'I' until the device answers 'A',
    ''' replies 'S' and lengthens the read timeout. After GetLog and SendTimeDate it expects 'E',
    ''' erases, then expects 'R' and streams each firmware line through SendCodedLine, ending with a
    ''' 0 byte. Errors are reported as progress 3.
    ''' </summary>
    Private Sub Download()
        Dim bytSendACKData(0) As Byte
        Dim strSendLine As String

        RxBuffer = New Byte(255) {}
        ftStatus = FT_STATUS.FT_OTHER_ERROR
        ftHandle1 = 0

        Dim encoding As New System.Text.ASCIIEncoding()
        Dim bytDescription() As Byte = encoding.GetBytes("ftbootloader")
        ' The description depends on the firmware file name; only a name ending in srecord.srec
        ' opens "gatewaybootloader".
        If strFirmware.EndsWith("srecord.srec") Then
            bytDescription = encoding.GetBytes("gatewaybootloader")
        End If

        ftStatus = FT_OpenEx(bytDescription, FT_OPEN_BY_DESCRIPTION, ftHandle1)
        If ftStatus <> FT_STATUS.FT_OK Then '	ftStatus contains FT_STATUS value		
            ' Set here on the worker thread; DownloadButton_Click reads it together with ftStatus.
            bolBootloadError = True
        Else
            ' Set baudmode for bootloader
            FT_SetBitMode(ftHandle1, &HCC, PlusOBDCom.FT_BITMODE_CBUS_BITBANG)
            ' The sleeps hold each CBUS pin state for a set time before the next mask: &HCC for 25
            ' ms, &HC8 for 150 ms, and &HC0 then stays.
            System.Threading.Thread.Sleep(25)
            FT_SetBitMode(ftHandle1, &HC8, PlusOBDCom.FT_BITMODE_CBUS_BITBANG)
            System.Threading.Thread.Sleep(150)
            FT_SetBitMode(ftHandle1, &HC0, PlusOBDCom.FT_BITMODE_CBUS_BITBANG)
            FT_SetDataCharacteristics(ftHandle1, FT_BITS_8, FT_STOP_BITS_1, FT_PARITY_NONE)
            ' 625000 is set first; a firmware name ending in gateway.srec then replaces it with
            ' 115200.
            FT_SetBaudRate(ftHandle1, 625000)
            If (strFirmware.EndsWith("gateway.srec") = True) Then
                FT_SetBaudRate(ftHandle1, Form1.FT_BAUD_115200)
            End If

            Dim srRead As New System.IO.StreamReader(strFirmware)

            Try

                ' Each unanswered read returns after 250 ms, and the loop then sends 'I' again.
                FT_SetTimeouts(ftHandle1, 250, 250)
                While (True)

                    bytSendACKData(0) = Asc("I")
                    ftStatus = FT_Write(ftHandle1, bytSendACKData, 1, BytesReceived)
                    Try
                        ftStatus = FT_Read(ftHandle1, RxBuffer, 1, BytesReceived)
                        If RxBuffer(0) = Asc("A") Then
                            System.Threading.Thread.Sleep(50)
                            bytSendACKData(0) = Asc("S")
                            ftStatus = FT_Write(ftHandle1, bytSendACKData, 1, BytesReceived)
                            ' After the handshake, later one-byte reads wait up to 65500 ms
                            ' instead of 250. These include every ack in SendCodedLine and
                            ' EraseFlashAddr.
                            FT_SetTimeouts(ftHandle1, 65500, 250)
                            Exit While
                        End If
                    Catch ex As TimeoutException
                    End Try
                End While

                GetLog()
                SendTimeDate()

                Do
                    ftStatus = FT_GetStatus(ftHandle1, rxq, txq, estat)
                    Console.WriteLine(rxq.ToString)
                Loop While (rxq = 0)
                ftStatus = FT_Read(ftHandle1, RxBuffer, 1, BytesReceived)

                ' 'E' leads to the flash erase. Any other byte is reported as already bootloaded,
                ' and the download ends.
                If (RxBuffer(0) = Asc("E")) Then
                    If EraseFlash() = False Then
                        bgwDownloader.ReportProgress(3, "Erasing of FLASH failed")
                        FT_Close(ftHandle1)
                        Exit Sub
                    End If
                Else
                    bgwDownloader.ReportProgress(3, "Device already bootloaded")
                    FT_Close(ftHandle1)
                    Exit Sub
                End If

                Do
                    ftStatus = FT_GetStatus(ftHandle1, rxq, txq, estat)
                    Console.WriteLine(rxq.ToString)
                Loop While (rxq = 0)
                ftStatus = FT_Read(ftHandle1, RxBuffer, 1, BytesReceived)

                ' 'R' starts the line stream. Each line sent is reported as progress 0, which is
                ' one step of the bar sized in Bootload.
                If (RxBuffer(0) = Asc("R")) Then
                    strSendLine = srRead.ReadLine()
                    Do While (Not (strSendLine Is Nothing))
                        SendCodedLine(strSendLine)
                        bgwDownloader.ReportProgress(0, "")
                        strSendLine = srRead.ReadLine()
                    Loop
                    bytSendACKData(0) = 0 'End of Download
                    ftStatus = FT_Write(ftHandle1, bytSendACKData, 1, BytesReceived)
                Else
                    bgwDownloader.ReportProgress(3, "Too many entries in FLASH")
                End If
            Catch ex As Exception
                bgwDownloader.ReportProgress(3, ex.Message)
            Finally
                ' Dispose closes the firmware file whether the streaming finished or threw.
                If srRead IsNot Nothing Then
                    DirectCast(srRead, IDisposable).Dispose()
                End If
            End Try
            FT_Close(ftHandle1)
        End If
    End Sub

    ''' <summary>
    ''' Log job of bgwDownloader. It uses the same open, pin sequence, line settings and 'I'/'A'/'S'
    ''' handshake as Download, then runs only GetLog and sends a closing 0 byte; nothing is erased
    ''' or written. A failed open just returns.
    ''' </summary>
    Private Sub Read()
        Dim bytSendACKData(0) As Byte
        RxBuffer = New Byte(255) {}
        ftStatus = FT_STATUS.FT_OTHER_ERROR
        ftHandle1 = 0

        Dim encoding As New System.Text.ASCIIEncoding()
        Dim bytDescription() As Byte = encoding.GetBytes("ftbootloader")
        If strFirmware.EndsWith("srecord.srec") Then
            bytDescription = encoding.GetBytes("gatewaybootloader")
        End If

        ftStatus = FT_OpenEx(bytDescription, FT_OPEN_BY_DESCRIPTION, ftHandle1)
        If ftStatus <> FT_STATUS.FT_OK Then '	ftStatus contains FT_STATUS value		
            Exit Sub
        End If

        ' Set baudmode for bootloader
        FT_SetBitMode(ftHandle1, &HCC, PlusOBDCom.FT_BITMODE_CBUS_BITBANG)
        System.Threading.Thread.Sleep(25)
        FT_SetBitMode(ftHandle1, &HC8, PlusOBDCom.FT_BITMODE_CBUS_BITBANG)
        System.Threading.Thread.Sleep(150)
        FT_SetBitMode(ftHandle1, &HC0, PlusOBDCom.FT_BITMODE_CBUS_BITBANG)
        FT_SetDataCharacteristics(ftHandle1, FT_BITS_8, FT_STOP_BITS_1, FT_PARITY_NONE)
        FT_SetBaudRate(ftHandle1, 625000)
        If (strFirmware.EndsWith("gateway.srec") = True) Then
            FT_SetBaudRate(ftHandle1, Form1.FT_BAUD_115200)
        End If

        FT_SetTimeouts(ftHandle1, 250, 250)
        While (True)

            bytSendACKData(0) = Asc("I")
            ftStatus = FT_Write(ftHandle1, bytSendACKData, 1, BytesReceived)

            FT_SetTimeouts(ftHandle1, 250, 250)
            Try
                ftStatus = FT_Read(ftHandle1, RxBuffer, 1, BytesReceived)
                If RxBuffer(0) = Asc("A") Then
                    System.Threading.Thread.Sleep(50)
                    bytSendACKData(0) = Asc("S")
                    ftStatus = FT_Write(ftHandle1, bytSendACKData, 1, BytesReceived)
                    FT_SetTimeouts(ftHandle1, 65500, 250)
                    Exit While
                End If
            Catch ex As TimeoutException
            End Try
        End While
        GetLog()
        bytSendACKData(0) = 0 'End of Download
        ftStatus = FT_Write(ftHandle1, bytSendACKData, 1, BytesReceived)
        FT_Close(ftHandle1)

    End Sub

    ''' <summary>
    ''' Extracts every part into the temp folder except .rels parts and names containing
    ''' "thumbnail", with slashes removed from the part name. Each part is recorded by extension:
    ''' .srec as firmware, .settings, .xlanguage, and .xpicture queued. When several parts share an
    ''' extension the last one wins, except pictures, which all queue. On an error after opening it
    ''' logs the message, closes the package and returns False.
    ''' </summary>
    Private Function OpenPackFile(ByVal filename As String) As Boolean
        Dim src As Package
        Dim part As PackagePart
        Dim stream As Stream
        Dim data() As Byte
        Dim target As String = String.Empty
        Dim strFilename As String = String.Empty

        ' OpenOrCreate with ReadWrite creates an empty package when the path does not exist and
        ' needs write access to the file. An exception thrown by this call is not caught inside
        ' this function.
        src = Package.Open(filename, FileMode.OpenOrCreate, FileAccess.ReadWrite)

        Try
            target = System.IO.Path.GetTempPath()

            For Each part In src.GetParts()
                ' OriginalString starts with "/", so Substring(1) drops it; a part "/fw.srec"
                ' becomes "fw.srec".
                Dim strExtract As String = part.Uri.OriginalString.Substring(1)
                If ((System.IO.Path.GetExtension(strExtract) <> ".rels") AndAlso (strExtract.IndexOf("thumbnail") <= -1)) Then
                    stream = part.GetStream()
                    ReDim data((CInt(stream.Length)) - 1)
                    stream.Read(data, 0, data.Length)

                    strExtract = strExtract.Replace("/", "")
                    ' GetExtractPath throws when the name would land outside the temp folder, and
                    ' the Catch below turns that into a False result.
                    strFilename = GetExtractPath(target, strExtract)
                    IO.File.WriteAllBytes(strFilename, data)

                    If (System.IO.Path.GetExtension(strExtract) = ".srec") Then
                        MessageText.AppendText(vbCrLf & "Found Firmware banana file")
                        strFirmware = strFilename
                    ElseIf (System.IO.Path.GetExtension(strExtract) = ".settings") Then
                        MessageText.AppendText(vbCrLf & "Found Settings file")
                        strSettings = strFilename
                    ElseIf (System.IO.Path.GetExtension(strExtract) = ".xlanguage") Then
                        MessageText.AppendText(vbCrLf & "Found x-Language file")
                        strLanguage = strFilename
                    ElseIf (System.IO.Path.GetExtension(strExtract) = ".xpicture") Then
                        MessageText.AppendText(vbCrLf & "Found leading x-Picture file")
                        quePicture.Enqueue(strFilename)
                    End If
                End If
            Next
            src.Close()
            OpenPackFile = True
        Catch ex As Exception
            MessageText.AppendText("Exception: " & ex.Message)
            MessageText.AppendText(vbCrLf & "Cannot open the file -File is corrupt or not covering requirements")
            GoTo OpenExitSub
        End Try
        ' Exit Function skips the failure label on success; only the Catch jumps to it.
        Exit Function

OpenExitSub:
        src.Close()
        OpenPackFile = False
    End Function


    ''' <summary>
    ''' Joins the part name to the target folder and resolves the full path. The base gets a
    ''' trailing separator first, so a sibling folder such as Temp2 does not pass a prefix check
    ''' against Temp. A name like "..\x.srec" resolves outside the folder and throws IOException.
    ''' The comparison ignores case.
    ''' </summary>
    Private Shared Function GetExtractPath(ByVal target As String, ByVal strExtract As String) As String
        Dim strBase As String = System.IO.Path.GetFullPath(target)
        If Not strBase.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then
            strBase &= System.IO.Path.DirectorySeparatorChar
        End If
        Dim strFull As String = System.IO.Path.GetFullPath(target + strExtract)
        If Not strFull.StartsWith(strBase, StringComparison.OrdinalIgnoreCase) Then
            Throw New IOException("Package part name points outside the extraction folder.")
        End If
        Return strFull
    End Function

    ''' <summary>
    ''' Does the same extraction as OpenPackFile but without its progress messages;
    ''' DownloadButton_Click uses it to rewrite the temp files before sending. It clears the picture
    ''' queue first so pictures are not queued twice, and it keeps the slashes in part names.
    ''' </summary>
    Private Function OpenPackFileSilent(ByVal filename As String) As Boolean
        Dim src As Package
        Dim part As PackagePart
        Dim stream As Stream
        Dim data() As Byte
        Dim target As String = String.Empty
        Dim strFilename As String = String.Empty

        quePicture.Clear()
        src = Package.Open(filename, FileMode.OpenOrCreate, FileAccess.ReadWrite)

        Try
            target = System.IO.Path.GetTempPath()

            For Each part In src.GetParts()
                Dim strExtract As String = part.Uri.OriginalString.Substring(1)
                If ((System.IO.Path.GetExtension(strExtract) <> ".rels") AndAlso (strExtract.IndexOf("thumbnail") <= -1)) Then
                    stream = part.GetStream()
                    ReDim data((CInt(stream.Length)) - 1)
                    stream.Read(data, 0, data.Length)
                    strFilename = GetExtractPath(target, strExtract)
                    IO.File.WriteAllBytes(strFilename, data)

                    If (System.IO.Path.GetExtension(strExtract) = ".srec") Then
                        strFirmware = strFilename
                    ElseIf (System.IO.Path.GetExtension(strExtract) = ".settings") Then
                        strSettings = strFilename
                    ElseIf (System.IO.Path.GetExtension(strExtract) = ".xlanguage") Then
                        strLanguage = strFilename
                    ElseIf (System.IO.Path.GetExtension(strExtract) = ".xpicture") Then
                        quePicture.Enqueue(strFilename)
                    End If

                End If
            Next
            src.Close()
            OpenPackFileSilent = True
        Catch ex As Exception
            MessageText.AppendText("Exception: " & ex.Message)
            MessageText.AppendText(vbCrLf & "Cannot open the file -File is corrupt or not covering requirements")
            GoTo OpenExitSub
        End Try
        Exit Function

OpenExitSub:
        src.Close()
        OpenPackFileSilent = False
    End Function

    ''' <summary>
    ''' Clears the three paths before opening, so a package lacking one kind of file leaves that
    ''' path empty. The picture queue is not cleared here; OpenPackFileSilent clears it at download
    ''' time.
    ''' </summary>
    Private Sub Browse_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Browse.Click
        ' Show the standard browse box to select a file for download
        strFirmware = String.Empty
        strLanguage = String.Empty
        strSettings = String.Empty
        openSRecordDialog.Filter = "Pack files|*.opf|All files|*.*"
        openSRecordDialog.FilterIndex = 0
        openSRecordDialog.RestoreDirectory = True

        If openSRecordDialog.ShowDialog = Windows.Forms.DialogResult.OK Then
            If OpenPackFile(openSRecordDialog.FileName) Then
                ' Selected file is written into the path textbox
                SRecordPathText.Text = openSRecordDialog.FileName
                'Enable the Download button
                DownloadButton.Enabled = True
                ' Give the Download Button the focus, for immediate download
                DownloadButton.Focus()
                MessageText.AppendText(vbCrLf & "Press Download to send the files to the device!")
                MessageText.AppendText(vbCrLf)

                ' Dirty bug fix to rtb always set the caret to start of the visible area instead of selection start
                MessageText.ScrollToCaret()
            Else
                ' The selected file is not a valid pack file
                MessageBox.Show("No file selected.", "Select package")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sizes the progress bar to the firmware line count plus 2, then starts bgwDownloader job 1
    ''' and returns at once; CheckStartup waits for the job. A 500-line firmware sets Maximum to
    ''' 502, and GetLog's report 1 adds the log count later. An empty file still counts 1, because
    ''' the loop body runs before EndOfStream is checked.
    ''' </summary>
    Private Sub Bootload()
        Dim strLine As String

        ' First go through the file to see how many lines should be processed. This 
        ' will be used to initialize progress bar.
        Dim sr As New System.IO.StreamReader(strFirmware)
        Dim nooflines As Integer = 0
        Do
            nooflines = nooflines + 1
            strLine = sr.ReadLine()
        Loop While (Not sr.EndOfStream)

        ' Initializing progress bar
        progressBar1.Value = 0
        progressBar1.Minimum = 0
        progressBar1.Maximum = nooflines + 2
        progressBar1.Style = ProgressBarStyle.Continuous
        progressBar1.Step = 1

        sr.Close()

        If bgwDownloader.IsBusy Then
            MessageText.AppendText(vbCrLf & "Still sending previous data to device. Please wait.")
        Else
            datDownloadStartTime = Date.Now
            MessageText.AppendText(vbCrLf & "Starting to download file at " & datDownloadStartTime.ToString)
            bgwDownloader.RunWorkerAsync(1)
        End If

    End Sub

    ''' <summary>
    ''' Under m_mut (100 ms wait) disposes any channel and builds a new one with a new PlusOBDCom on
    ''' it. It returns without changes when the mutex is busy.
    ''' </summary>
    Private Sub GetNewComChannelold()
        If (m_mut.WaitOne(100) = False) Then
            Exit Sub
        End If

        If Not m_objChannel Is Nothing Then
            m_objChannel.Dispose()
        End If

        m_objChannel = Nothing
        If m_objChannel Is Nothing Then
            m_objChannel = GetComChannel()
        End If

        m_objComObdp = New PlusOBDCom.PlusOBDCom(m_objChannel)
        m_mut.ReleaseMutex()

    End Sub

    ''' <summary>
    ''' With no channel, it builds one, plus its PlusOBDCom if missing, under m_mut with a 500 ms
    ''' wait, then pauses 300 ms before releasing. With a channel, it waits 100 ms for m_mut,
    ''' disposes the channel and builds a fresh channel and PlusOBDCom. If the mutex is not gained
    ''' in time, nothing changes.
    ''' </summary>
    Public Sub GetNewComChannel()
        If (m_objChannel Is Nothing) Then

            If (m_mut.WaitOne(500) = False) Then
                Exit Sub
            End If
            If (m_objChannel Is Nothing) Then
                m_objChannel = GetComChannel()
            End If
            If (m_objComObdp Is Nothing) Then
                m_objComObdp = New PlusOBDCom.PlusOBDCom(m_objChannel)
            End If
            System.Threading.Thread.Sleep(300)
            m_mut.ReleaseMutex()

        Else
            If Not m_objChannel Is Nothing Then
                If (m_mut.WaitOne(100) = False) Then
                    Exit Sub
                End If
                m_objChannel.Dispose()
                m_objChannel = Nothing
                If m_objChannel Is Nothing Then
                    m_objChannel = GetComChannel()
                End If
                m_objComObdp = New PlusOBDCom.PlusOBDCom(m_objChannel)
                m_mut.ReleaseMutex()
            End If
        End If
    End Sub

    ''' <summary>
    ''' First waits, pumping UI messages, until bgwDownloader marks job 1 done or 12,000,000 passes
    ''' of a 1 ms sleep have gone by. It notes a timeout once, the first time the bar is full. It
    ''' then keeps renewing the channel, setting the device time and reading monitor frames until a
    ''' reply with command byte 12 arrives; it does not return before that.
    ''' </summary>
    Private Sub CheckStartup()
        Dim bolCheckStartup As Boolean = False
        Dim boltimeout As Boolean = False
        Dim messages(99) As Byte
        Dim StartTime As Long = 0

        While ((Not (bolDownloadComplete)) AndAlso (Not (StartTime >= 12000000)))
            StartTime = StartTime + 1
            System.Threading.Thread.Sleep(1)
            ' DoEvents lets bgwDownloader's progress and completion handlers run on this thread;
            ' without it, bolDownloadComplete would not be set while this loop runs.
            Application.DoEvents()
            If progressBar1.Value = progressBar1.Maximum AndAlso Not boltimeout Then
                MessageText.AppendText(vbCrLf & "Downloading of firmware timed out")
                boltimeout = True
            End If
        End While

        Console.WriteLine(bolDownloadComplete.ToString)
        Console.WriteLine(StartTime.ToString)
        Do
            Try

                GetNewComChannel()
                m_objComObdp.SetTime()
                messages = m_objComObdp.Monitor()
                ' messages(3) is the frame's command byte. The value 13 with a zero first payload
                ' byte is reported as an empty database.
                If messages(3) = 13 AndAlso messages(4) = 0 Then
                    MessageText.AppendText(vbCrLf & "Database is empty")
                End If
                m_objComObdp.ReadTime()
                ' Up to three frames are read while looking for the time reply. Setting index to
                ' 100 ends the For, because Next raises it to 101, past 2.
                For index As Integer = 0 To 2
                    Dim dtmNow As DateTime
                    messages = m_objComObdp.Monitor
                    If messages(3) = 12 Then
                        ' The payload starts at byte 4: years after 2000, month, then day at byte
                        ' 7 with byte 6 skipped, then hour, minute and second. HandleIncommingData
                        ' reads READ_RTC replies with the same layout.
                        dtmNow = New Date(messages(4) + 2000, messages(5), messages(7), messages(8), messages(9), messages(10))
                        MessageText.AppendText(vbCrLf & "Connected with O400cfg Date: " & dtmNow.ToString)
                        bolCheckStartup = True
                        index = 100
                    End If
                Next
            Catch ex As Exception
                Console.WriteLine("Exception timset connection: " & ex.Message)
            End Try
            Console.WriteLine("Set the time: try to connect")
        Loop Until bolCheckStartup
    End Sub

    ''' <summary>
    ''' Removes each extracted file in its own Try, so one locked file does not stop the rest.
    ''' Pictures already sent were dequeued and are not deleted here.
    ''' </summary>
    Private Sub DeleteTempFiles()
        Dim strPicture As String

        Try
            If IO.File.Exists(strFirmware) Then
                IO.File.Delete(strFirmware)
            End If
        Catch
        End Try

        Try
            If IO.File.Exists(strLanguage) Then
                IO.File.Delete(strLanguage)
            End If
        Catch
        End Try

        Try
            If IO.File.Exists(strSettings) Then
                IO.File.Delete(strSettings)
            End If
        Catch
        End Try

        Try
            While (quePicture.Count > 0)
                strPicture = quePicture.Dequeue
                If IO.File.Exists(strPicture) Then
                    IO.File.Delete(strPicture)
                End If
            End While
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Asks the device, through PlusOBDCom, to erase flash for AddressType, and clears m_EraseFlash
    ''' so DownloadBinary can wait for the reply. It does nothing unless the monitor worker runs,
    ''' because only the monitor delivers the erase reply that sets the flag again.
    ''' </summary>
    Private Sub EraseFlash(ByVal AddressType As Byte)
        Try
            If bgwMonitor.IsBusy = False Then
                Exit Sub
            End If

            m_EraseFlash = False

            m_objComObdp.EraseFlash(AddressType)
        Catch ex As Exception
            MessageText.AppendText("Exception: " & ex.Message)
        Finally
        End Try

    End Sub

    ''' <summary>
    ''' Splits the language file into 64-byte rows for address &amp;H780000, address type 1, with
    ''' erase first, sizes the bar to the row count and starts bkgBinary. Reading stops after the
    ''' first short read: a 150-byte file gives rows of 64, 64 and 22, and a 128-byte file gives 64,
    ''' 64 and an empty row. m_LanguageSent is cleared just before the start, so the caller's wait
    ''' ends only when the worker completes.
    ''' </summary>
    Private Sub SendLanguage(ByVal strLang As String)
        Dim binReader As System.IO.BinaryReader = Nothing

        Try

            Dim downloadFile As New cDownload(strLang, cDownload.DownloadType.Language, &H780000, 1, True)

            Dim nooflines As Integer = 0

            ' Closing binReader also closes this stream.
            Dim datastream As IO.FileStream = New IO.FileStream(strLang, IO.FileMode.Open)
            binReader = New System.IO.BinaryReader(datastream)
            nooflines = 0
            Dim bytTemp() As Byte = Nothing
            Do
                nooflines = nooflines + 1
                bytTemp = binReader.ReadBytes(64)
                downloadFile.AddRow(bytTemp)
            Loop While (bytTemp.Length >= 64)

            'Define the progress bar fields
            progressBar1.Value = 0
            progressBar1.Minimum = 0
            progressBar1.Maximum = nooflines
            progressBar1.Style = ProgressBarStyle.Continuous
            progressBar1.Step = 1

            binReader.Close()

            datDownloadStartTime = Date.Now
            MessageText.AppendText(vbCrLf & "Starting to send language string to device at " & datDownloadStartTime.ToString)
            m_LanguageSent = False
            bkgBinary.RunWorkerAsync(downloadFile)

        Catch ex As Exception
            If binReader IsNot Nothing Then
                binReader.Close()
            End If

            MessageText.AppendText(ex.Message & vbCrLf)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Reads the .xpicture XML (a FileName root with File and StartAddress children), finds the
    ''' image next to it and splits it into 64-byte rows the same way as SendLanguage. It then
    ''' starts bkgBinary with address type 0 and the given erase flag. StartAddress is parsed as
    ''' decimal text.
    ''' </summary>
    Private Sub SendPicture(ByVal strPic As String, ByVal EraseMem As Boolean)
        Dim binReader As System.IO.BinaryReader = Nothing

        Try
            Dim docXML As System.Xml.Linq.XDocument = System.Xml.Linq.XDocument.Load(strPic)

            Dim xelmFilename As XElement = docXML.Element(XName.Get("FileName"))
            Dim strFilename As String = xelmFilename.Element(XName.Get("File")).Value
            Dim intStartAddress As Integer = System.Convert.ToInt32(xelmFilename.Element(XName.Get("StartAddress")).Value)

            ' Puts the image name in place of the XML file's name within its path, so
            ' "C:\T\a.xpicture" with File "a.bin" becomes "C:\T\a.bin".
            strFilename = strPic.Replace(System.IO.Path.GetFileName(strPic), "") & strFilename

            Dim downloadFile As New cDownload(strFilename, cDownload.DownloadType.Picture, intStartAddress, 0, EraseMem)
            Dim nooflines As Integer = 0

            If ((System.IO.File.Exists(strFilename) = False)) Then
                ' No worker starts, so the picture counts as sent for the caller's wait.
                m_PictureSent = True
                GoTo SendPictureExit
            End If
            Dim datastream As IO.FileStream = New System.IO.FileStream(strFilename, IO.FileMode.Open)
            binReader = New System.IO.BinaryReader(datastream)
            nooflines = 0
            Dim bytTemp() As Byte = Nothing
            Do
                nooflines = nooflines + 1
                bytTemp = binReader.ReadBytes(64)
                downloadFile.AddRow(bytTemp)
            Loop While (bytTemp.Length >= 64)

            'Define the progress bar fields
            progressBar1.Value = 0
            progressBar1.Minimum = 0
            progressBar1.Maximum = nooflines
            progressBar1.Style = ProgressBarStyle.Continuous
            progressBar1.Step = 1

            binReader.Close()

            datDownloadStartTime = Date.Now
            MessageText.AppendText(vbCrLf & "Starting to send picture to device at " & datDownloadStartTime.ToString)
            m_PictureSent = False
            bkgBinary.RunWorkerAsync(downloadFile)

SendPictureExit:
        Catch ex As Exception
            If binReader IsNot Nothing Then
                binReader.Close()
            End If

            MessageText.AppendText(ex.Message & vbCrLf)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Gets or renews the channel, then starts bgwMonitor. A call while the monitor is already
    ''' running only logs a note.
    ''' </summary>
    Private Sub StartMonitor()
        If bgwMonitor.IsBusy = True Then
            MessageText.AppendText(vbCrLf & "EventLogger is already enabled ")
        Else
            GetNewComChannel()
            bgwMonitor.RunWorkerAsync()
            MessageText.AppendText(vbCrLf & "EventLogger enabled ")
        End If
    End Sub

    ''' <summary>
    ''' Renews the channel through GetNewComChannel, asks bgwMonitor to stop and closes the channel
    ''' port. The worker checks CancellationPending only between Monitor calls, so it ends once the
    ''' current call returns.
    ''' </summary>
    Private Sub StopMonitor()
        If bgwMonitor.IsBusy = True Then
            GetNewComChannel()
            bgwMonitor.CancelAsync()
            m_objChannel.ClosePort()
            MessageText.AppendText(vbCrLf & "EventLogger disabled ")
        Else
            MessageText.AppendText(vbCrLf & "EventLogger is already disabled ")
        End If
    End Sub

    Private bolDownloadComplete As Boolean
    Private bolBootloadError As Boolean

    ''' <summary>
    ''' Runs the whole download on the UI thread with the wizard disabled. It reopens the package,
    ''' bootloads when the firmware name ends in srecord.srec, starts the monitor, sends settings,
    ''' language and each picture in turn, reboots, stops the monitor and deletes the temp files.
    ''' Each wait pumps DoEvents so that monitor replies, handled on this thread, can set the flag
    ''' being waited on; every wait also ends if the form is disposed.
    ''' </summary>
    Private Sub DownloadButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles DownloadButton.Click

        bolDownloadComplete = False
        bolBootloadError = False
        wizard1.Enabled = False
        Try
            ' A failed reopen is only logged. The paths from the previous open may still be set,
            ' and the steps below go on.
            If (OpenPackFileSilent(SRecordPathText.Text) = False) Then
                MessageText.AppendText(vbCrLf & "File is corrupt cannot open banana file")
            End If

            Cursor = Cursors.WaitCursor

            If strFirmware.EndsWith("srecord.srec") = True Then
                Bootload()
                ' When the error comes from a failed open, ftStatus is not FT_OK. In that case the
                ' temp files are removed and the form is restored before returning.
                If (bolBootloadError = True) Then
                    If (ftStatus <> FT_STATUS.FT_OK) Then
                        MessageText.AppendText(vbCrLf & "Could not set the device in startup mode")
                        DeleteTempFiles()
                        wizard1.Enabled = True
                        Cursor = Cursors.Default
                        Exit Sub
                    End If
                    Exit Sub
                End If

                ' CheckStartup pumps messages until the firmware job completes, so any progress 3
                ' reports have set bolBootloadError by the time it is checked below.
                CheckStartup()
                If (bolBootloadError = False) Then
                    MessageText.AppendText(vbCrLf & "Starting EventLogger")
                Else
                    MessageText.AppendText(vbCrLf & "Could not set the device in startup mode")
                    DeleteTempFiles()
                    wizard1.Enabled = True
                    Cursor = Cursors.Default
                    Exit Sub
                End If
            End If

            ' The monitor must run before settings, language and pictures are sent. Their
            ' completion flags are set from replies it delivers, and EraseFlash(Byte) does nothing
            ' without it.
            StartMonitor()

            ' ReadSettingsXml loads the settings into dgvSettings before SendSettings, which sends
            ' the grid's DataSource.
            If strSettings.EndsWith(".settings") AndAlso Not Me.IsDisposed Then
                'Open File
                If (ReadSettingsXml(strSettings)) Then
                    'Send to device
                    MessageText.AppendText(vbCrLf & "Starting to send language string to device at " & datDownloadStartTime.ToString)
                    ' Cleared before sending, so only a reply to this write ends the wait below.
                    m_bolSettingsResponse = False
                    SendSettings()
                    While ((Not (m_bolSettingsResponse)) AndAlso (Not (Me.IsDisposed)))
                        Application.DoEvents()
                        System.Threading.Thread.Sleep(1)
                    End While
                Else
                    MessageText.AppendText(vbCrLf & "Error in settings file")
                End If
            End If

            ' Only a language part whose name ends in lngFile.xlanguage is sent.
            If strLanguage.EndsWith("lngFile.xlanguage") AndAlso Not Me.IsDisposed Then
                SendLanguage(strLanguage)
                While ((Not (m_LanguageSent)) AndAlso (Not (Me.IsDisposed)))
                    Application.DoEvents()
                    System.Threading.Thread.Sleep(1)
                End While
            End If

            ' Only the first picture has flash erased before it is written; later ones are written
            ' without an erase.
            Dim bolEraseMem As Boolean = True
            Dim strPicture As String
            While ((quePicture.Count > 0) AndAlso (Not (Me.IsDisposed)))
                strPicture = quePicture.Dequeue
                If strPicture.EndsWith(".xpicture") Then
                    SendPicture(strPicture, bolEraseMem)
                    bolEraseMem = False
                    While ((Not (m_PictureSent)) AndAlso (Not (Me.IsDisposed)))
                        Application.DoEvents()
                        System.Threading.Thread.Sleep(1)
                    End While
                End If
            End While

            If (Not (Me.IsDisposed)) Then
                MessageText.AppendText(vbCrLf & "Rebooting device")
                m_objComObdp.Reboot()
            End If

            StopMonitor()
            DeleteTempFiles()

            If (Not (Me.IsDisposed)) Then
                MessageText.AppendText(vbCrLf & "Download to device completed")
            End If

        Catch ex As Exception
            If (Not (Me.IsDisposed)) Then
                MessageText.AppendText(vbCrLf & "Cannot complete the download " & vbCrLf & ex.Message & vbCrLf)
            End If

        End Try
        wizard1.Enabled = True
        Cursor = Cursors.Default

    End Sub

    ''' <summary>
    ''' Starts bgwDownloader job 2 (Read) to fetch the bootloader log. The bar starts with a maximum
    ''' of 1, and GetLog's report 1 adds the record count.
    ''' </summary>
    Private Sub LogButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LogButton.Click
        If bgwDownloader.IsBusy Then
            MessageText.AppendText(vbCrLf & "Still sending previous data to device. Please wait.")
            Exit Sub
        End If
        MessageText.Clear()
        ' Initializing progress bar

        progressBar1.Value = 0
        progressBar1.Minimum = 0
        progressBar1.Maximum = 1
        progressBar1.Style = ProgressBarStyle.Continuous
        progressBar1.Step = 1
        bgwDownloader.RunWorkerAsync(2)

    End Sub

    ''' <summary>
    ''' Runs on the worker thread. e.Result carries the job number back, so RunWorkerCompleted knows
    ''' which job ended.
    ''' </summary>
    Private Sub bgwDownloader_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bgwDownloader.DoWork
        Select Case CInt(e.Argument)
            Case 1
                Download()
            Case 2
                Read()
        End Select

        e.Result = e.Argument

    End Sub

    ''' <summary>
    ''' Only job 1 prints the timing and sets bolDownloadComplete, which releases CheckStartup's
    ''' first wait. The flag is set whether or not Download reported an error.
    ''' </summary>
    Private Sub bgwDownloader_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bgwDownloader.RunWorkerCompleted
        Select Case CType(e.Result, Integer)
            Case 1
                MessageText.AppendText(vbCrLf & "Download of and starting the firmware on device is done at " & Date.Now.ToString)
                Dim timDownloadTime As TimeSpan
                timDownloadTime = Date.Now.Subtract(datDownloadStartTime)
                MessageText.AppendText(vbCrLf & "Time used for download and starting the device  = " & timDownloadTime.ToString)
                bolDownloadComplete = True
            Case 2
        End Select
    End Sub

    ''' <summary>
    ''' Runs on the UI thread for each report. Code 0 steps the bar once per firmware line, 1 stores
    ''' the log count and widens the bar, 2 prints the log records, 3 prints an error and sets
    ''' bolBootloadError, and any other code steps the bar. Any exception, such as a Value past
    ''' Maximum, is ignored.
    ''' </summary>
    Private Sub bgwDownloader_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles bgwDownloader.ProgressChanged
        Dim i As Integer

        ' A buffer of its own: the worker reads its replies into the RxBuffer field meanwhile.
        Dim RxBuffer() As Byte = New Byte(2999) {}

        Try
            Select Case (e.ProgressPercentage)
                Case 0
                    progressBar1.Value = progressBar1.Value + 1
                Case 1
                    progressBar1.Value = progressBar1.Value + 1
                    EEpromPageNr = e.UserState
                    MessageText.AppendText(EEpromPageNr.ToString)
                    MessageText.AppendText(vbCrLf & "Logging following entries of EEprom")
                    progressBar1.Maximum = progressBar1.Maximum + EEpromPageNr

                Case 2
                    RxBuffer = e.UserState

                    ' Records are ten bytes each, with record i starting at i*10. Byte 0 is the
                    ' kind, then CC address, failed address, failed byte, retries and status, then
                    ' two big-endian A/D values in bytes 6-7 and 8-9. For bytes 6 and 7 of &H04
                    ' and &HD2, A/D0 shows 1234/100 = 12.34.
                    For i = 0 To EEpromPageNr
                        progressBar1.Value = progressBar1.Value + 1
                        MessageText.AppendText(vbCrLf & "Entry nr " & i.ToString & vbCrLf)
                        ' X6 pads a single byte to six hex digits, so 171 shows as 0000AB.
                        MessageText.AppendText(vbCrLf & "CC Address = " & RxBuffer(i * 10 + 1).ToString("X6"))
                        MessageText.AppendText(vbCrLf & "Failed Address = " & RxBuffer(i * 10 + 2).ToString("X6"))
                        MessageText.AppendText(vbCrLf & "Failed Byte = " & RxBuffer(i * 10 + 3).ToString("X2"))
                        MessageText.AppendText(vbCrLf & "Retries = " & RxBuffer(i * 10 + 4).ToString("X2"))
                        MessageText.AppendText(vbCrLf & "Status byte = " & RxBuffer(i * 10 + 5).ToString("X2"))
                        MessageText.AppendText(vbCrLf & "Converted A/D0 = " & ((RxBuffer(i * 10 + 6) * 256 + RxBuffer(i * 10 + 7)) / 100).ToString("G"))
                        MessageText.AppendText(vbCrLf & "R A/D1 = " & (RxBuffer(i * 10 + 8) * 256 + RxBuffer(i * 10 + 9)).ToString("D"))
                        Select Case RxBuffer(i * 10)
                            Case &HAA

                                MessageText.AppendText(vbCrLf & "Erase on startup")
                            Case &H55

                                MessageText.AppendText(vbCrLf & "Erase after startup")
                            Case 1

                                MessageText.AppendText(vbCrLf & "Set EF2 during startup")
                            Case 2

                                MessageText.AppendText(vbCrLf & "Reset connection to device")
                        End Select
                        MessageText.AppendText(vbCrLf & "______________________________")
                    Next
                Case 3
                    progressBar1.Value = progressBar1.Value + 1
                    progressBar1.Maximum = progressBar1.Maximum + 1
                    MessageText.AppendText(CStr(e.UserState))
                    MessageText.AppendText(vbCrLf)
                    bolBootloadError = True
                Case Else
                    progressBar1.PerformStep()
            End Select
        Catch

        End Try

    End Sub

    ''' <summary>
    ''' Tries PlusOBDCom.FTDI first; if its OpenPort result is not OK, it falls back to RS232Com on
    ''' port 1 at 115200. If anything throws, the fallback uses the current strComPort. That is
    ''' still "COM3", which parses to 3, unless the throw came after the switch to "COM1".
    ''' </summary>
    Private Function GetComChannel() As PlusOBDCom.Channel
        Dim strComPort As String = "COM3"
        Dim objReturn As PlusOBDCom.Channel
        Try
            objReturn = New PlusOBDCom.FTDI
            Dim objResult As PlusOBDCom.Channel.ChannelResult
            objResult = objReturn.OpenPort
            If objResult.Result <> PlusOBDCom.Channel.ChannelResult.chResults.OK Then
                strComPort = "COM1"
                objReturn = New PlusOBDCom.RS232Com(Int32.Parse(strComPort.Replace("COM", "")), 115200)
            End If
            Return objReturn
        Catch
            objReturn = New PlusOBDCom.RS232Com(Int32.Parse(strComPort.Replace("COM", "")), 115200)
            Return objReturn
        End Try
    End Function

    Private m_objComObdp As PlusOBDCom.PlusOBDCom
    Private m_objChannel As PlusOBDCom.Channel

    ''' <summary>
    ''' Creates the channel and PlusOBDCom only when no channel exists, checking again after taking
    ''' m_mut so two callers cannot both build one. If m_mut stays busy for 500 ms, it returns and
    ''' leaves the fields as they were.
    ''' </summary>
    Private Sub InitiateCommunication()
        If Not m_objChannel Is Nothing Then
            Exit Sub
        End If
        If (m_mut.WaitOne(500) = False) Then
            Exit Sub
        End If
        If (m_objChannel Is Nothing) Then
            m_objChannel = GetComChannel()
        End If
        If (m_objComObdp Is Nothing) Then
            m_objComObdp = New PlusOBDCom.PlusOBDCom(m_objChannel)
        End If
        m_mut.ReleaseMutex()
    End Sub

    ''' <summary>
    ''' Decrypts the text file with CryptoXML.XMLEncryptor and binds its first table to dgvTexts; a
    ''' Nothing result returns False. cmdSendStrings_Click reads the language, button id and string
    ''' columns of that table.
    ''' </summary>
    Private Function ReadTextsXml(ByVal strPath As String) As Boolean

        Dim dsDataIn As New DataSet
        Dim clsDecrypt As CryptoXML.XMLEncryptor = New CryptoXML.XMLEncryptor("<TEXT_KEY_NAME>", "<TEXT_PASSWORD>")
        dsDataIn = clsDecrypt.ReadEncryptedXML(strPath)
        If (dsDataIn Is Nothing) Then
            Return False
        End If

        Me.dgvTexts.DataSource = dsDataIn.Tables(0)
        Return True
    End Function

    ''' <summary>
    ''' Serializes building and replacing m_objChannel and m_objComObdp across InitiateCommunication
    ''' and both GetNewComChannel versions.
    ''' </summary>
    Private m_mut As New System.Threading.Mutex

    ''' <summary>
    ''' Decrypts the settings file recorded in strSettings and binds its first table to dgvSettings.
    ''' The grid is unbound first, so a failed read leaves it empty.
    ''' </summary>
    Private Function ReadSettingsXml(ByVal file As String) As Boolean
        Dim clsDecrypt As CryptoXML.XMLEncryptor = New CryptoXML.XMLEncryptor("<SETTINGS_KEY_NAME>", "<SETTINGS_PASSWORD>")
        Dim dsDataIn As New DataSet

        dgvSettings.DataSource = Nothing
        dsDataIn = clsDecrypt.ReadEncryptedXML(strSettings)
        If (dsDataIn Is Nothing) Then
            ReadSettingsXml = False
            Exit Function
        End If

        dgvSettings.DataSource = dsDataIn.Tables(0)
        Return True


    End Function
    ''' <summary>
    ''' Shows the chosen .newtext file in both text boxes and loads its strings into dgvTexts; any
    ''' error is swallowed.
    ''' </summary>
    Private Sub cmdBrowseForText_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdBrowseForText.Click
        Dim opfFile As OpenFileDialog = New OpenFileDialog

        Try
            opfFile.Filter = "Text files|*.newtext"
            opfFile.FilterIndex = 0
            opfFile.RestoreDirectory = False
            If opfFile.ShowDialog <> Windows.Forms.DialogResult.OK Then
                ' no File specified -return
                Return
            End If
            txtFileName.Text = opfFile.FileName
            txtCustLanguage.Text = txtFileName.Text
            ReadTextsXml(txtFileName.Text)

        Catch
        Finally

        End Try

    End Sub

    ''' <summary>
    ''' Sends one language string through SetLanguageString and steps the bar when a result comes
    ''' back. A Nothing result or an exception ends the call for this row only.
    ''' </summary>
    Private Sub Send(ByVal hshData As Hashtable)

        Try
            InitiateCommunication()
            Dim bytRes As Byte()

            bytRes = m_objComObdp.SetLanguageString(hshData)
            progressBar1.Step = 1
            If (bytRes Is Nothing = False) Then
                'Send OK
                progressBar1.PerformStep()
                Application.DoEvents()
            Else
                Exit Sub
            End If

        Catch

        End Try

    End Sub

    ''' <summary>
    ''' Sends each row of the loaded language-strings table: its language, button id and text.
    ''' </summary>
    Private Sub cmdSendStrings_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdSendStrings.Click
        ' Each row becomes a Hashtable keyed by PlusOBDCom's names. The length sent is the byte
        ' count after code page 1252 encoding, which is one byte per character for characters in
        ' that page.
        For Each rowText As DataRow In CType(dgvTexts.DataSource, DataTable).Rows
            Dim bytText() As Byte = StrToByteArray(CStr(rowText(PlusOBDCom.STR_BUTTON_STRING)))
            Dim hshData As New Hashtable
            hshData(PlusOBDCom.STR_LANGUAGE) = CInt(rowText(PlusOBDCom.STR_LANGUAGE))
            hshData(PlusOBDCom.STR_BUTTON_ID) = CInt(rowText(PlusOBDCom.STR_BUTTON_ID))
            hshData(PlusOBDCom.STR_BUTTON_STRING) = bytText
            hshData(PlusOBDCom.STR_BUTTON_STRING_LENGTH) = bytText.Length
            Send(hshData)
        Next
    End Sub

    ''' <summary>
    ''' Code page 1252 is a single-byte encoding, which keeps the byte count equal to the character
    ''' count for text within that page.
    ''' </summary>
    Private Shared Function StrToByteArray(ByVal str As String) As Byte()
        Dim encoding As System.Text.Encoding
        encoding = System.Text.Encoding.GetEncoding(1252)  'Windows Western
        Return encoding.GetBytes(str)
    End Function
    Private Shared Function ByteArrayToStr(ByVal bty As Byte()) As String
        Dim encoding As System.Text.Encoding
        encoding = System.Text.Encoding.GetEncoding(1252)
        Return encoding.GetString(bty)
    End Function

    ''' <summary>
    ''' Shows the chosen file in both boxes and decrypts it into dgvSettings, where
    ''' cmdSendSettings_Click can send it. An unreadable file leaves the grid unbound and shows a
    ''' message.
    ''' </summary>
    Private Sub cmdSettingsBrowse_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdSettingsBrowse.Click
        Dim fileToOpen As OpenFileDialog = New OpenFileDialog

        fileToOpen.Filter = "Text files|*.settings"
        fileToOpen.FilterIndex = 0

        If fileToOpen.ShowDialog <> Windows.Forms.DialogResult.OK Then
            ' no File specified -return
            Return
        End If

        txtSettingsFilename.Text = fileToOpen.FileName
        txtCustSettings.Text = txtSettingsFilename.Text


        Dim clsDecrypt As CryptoXML.XMLEncryptor = New CryptoXML.XMLEncryptor("<SETTINGS_KEY_NAME>", "<SETTINGS_PASSWORD>")

        Dim dsDataIn As New DataSet

        dgvSettings.DataSource = Nothing
        dsDataIn = clsDecrypt.ReadEncryptedXML(fileToOpen.FileName)
        If (dsDataIn Is Nothing) Then
            System.Windows.Forms.MessageBox.Show("The selected file does not contain valid settings or the file is corrupt", "File error")
            Return
        End If

        dgvSettings.DataSource = dsDataIn.Tables(0)

    End Sub
    ''' <summary>
    ''' Clears the three lock flags, then sends the table bound to dgvSettings through
    ''' SetPreProcessedSettings. The answer, when it comes, is handled by HandleIncommingData under
    ''' OBDp_GP_M_WRITE_SETTINGS.
    ''' </summary>
    Private Sub SendSettings()
        FactorySettingslocked = False
        DistributorSettingslocked = False
        CustomerSettingslocked = False
        m_objComObdp.SetPreProcessedSettings(CType(dgvSettings.DataSource, DataTable))
    End Sub
    Private Sub cmdSendSettings_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdSendSettings.Click
        InitiateCommunication()
        SendSettings()
    End Sub
    ''' <summary>
    ''' Returns the chosen path, or an empty string on cancel or error; cmdMakeCustomerFile_Click
    ''' treats empty strings as not chosen.
    ''' </summary>
    Private Function GetFilename(ByVal Filter As String) As String
        Dim opfFile As OpenFileDialog = New OpenFileDialog

        Try
            opfFile.Filter = Filter
            opfFile.FilterIndex = 0
            opfFile.RestoreDirectory = False
            If opfFile.ShowDialog <> Windows.Forms.DialogResult.OK Then
                ' no File specified -return
                Return ""
            End If
            Return opfFile.FileName

        Catch
            Return ""
        End Try
    End Function

    Private Sub cmdGetFirmwarename_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdGetFirmwarename.Click
        txtCustFirmware.Text = GetFilename("Firmware files|*.srec;*.srecord")
    End Sub

    Private Sub cmdGetLanguageName_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdGetLanguageName.Click
        txtCustLanguage.Text = GetFilename("Language files|*.newtext")
    End Sub

    Private Sub cmdGetSettingsName_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdGetSettingsName.Click
        txtCustSettings.Text = GetFilename("settings files|*.settings")
    End Sub

    ''' <summary>
    ''' Packs the chosen firmware, language and settings files into one package, a part per file
    ''' named after it, as OpenPackFile reads it. The package is written beside the first chosen
    ''' file, named after it with the extension .opf.
    ''' </summary>
    Private Sub cmdMakeCustomerFile_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdMakeCustomerFile.Click
        ' Empty boxes are dropped, so the first filled box among firmware, language and settings
        ' names the output: "C:\x\fw.srec" gives "C:\x\fw.opf".
        Dim strFiles() As String = (New String() {txtCustFirmware.Text, txtCustLanguage.Text, txtCustSettings.Text}).Where(Function(strFile) strFile <> String.Empty).ToArray()
        If strFiles.Length = 0 Then
            MessageBox.Show("Choose a firmware, language or settings file first.", "Make customer file")
            Return
        End If

        Dim strOutput As String = System.IO.Path.ChangeExtension(strFiles(0), ".opf")
        ' FileMode.Create replaces any existing package of that name. Two chosen files with the
        ' same file name would give the same part URI, and CreatePart throws.
        Using pkgCustomer As Package = Package.Open(strOutput, FileMode.Create)
            For Each strFile As String In strFiles
                Dim part As PackagePart = pkgCustomer.CreatePart(PackUriHelper.CreatePartUri(New Uri(System.IO.Path.GetFileName(strFile), UriKind.Relative)), "application/octet-stream")
                Dim data() As Byte = IO.File.ReadAllBytes(strFile)
                Using stream As Stream = part.GetStream()
                    stream.Write(data, 0, data.Length)
                End Using
            Next
        End Using
        txtCustOutput.Text = strOutput
    End Sub

    ''' <summary>
    ''' While bgwDownloader runs, asks before closing. No keeps the form open; Yes requests
    ''' cancellation and deletes the temp files.
    ''' </summary>
    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If bgwDownloader.IsBusy Then
            If System.Windows.Forms.MessageBox.Show("Do you want to abort download of firmware.", "Program busy", System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Error) = DialogResult.No Then
                e.Cancel = True
            Else
                bgwDownloader.CancelAsync()
                DeleteTempFiles()
            End If
        Else
            DeleteTempFiles()
        End If

    End Sub

    ''' <summary>
    ''' Shows the assembly version in the title. When the constructor has loaded a package from the
    ''' command line, it moves the wizard one page on and readies the Download button.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Dim assem As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        Dim assemName As System.Reflection.AssemblyName = assem.GetName()
        Dim strVersion As String = assemName.Version.ToString
        Me.Text = "OBDp configurator " & strVersion


        If SRecordPathText.Text <> String.Empty Then
            wizard1.PageIndex = wizard1.PageIndex + 1
            DownloadButton.Enabled = True
            MessageText.AppendText(vbCrLf & "Press Download to send the files to the device!")
            MessageText.AppendText(vbCrLf)
            DownloadButton.Focus()
        End If

    End Sub


    ''' <summary>
    ''' Return Nothing in an Int64 function yields 0, so a failed read shows 0 as the unlock key.
    ''' </summary>
    Private Function GetKey() As Int64
        Try
            InitiateCommunication()
            GetKey = m_objComObdp.GetUnlockCode()
        Catch
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Builds the serial from reply bytes 18 to 21, high byte first, so 00 01 E2 40 gives 123456.
    ''' Any exception, such as a reply that is too short, yields 0.
    ''' </summary>
    Private Function GetSerial() As Int64
        Dim bytRes As Byte()
        Dim lngSerial As Int64 = 0

        Try
            InitiateCommunication()
            bytRes = m_objComObdp.GetSerial
            lngSerial = bytRes(18) * 16777216L
            lngSerial += bytRes(19) * 65536L
            lngSerial += bytRes(20) * 256L
            lngSerial += bytRes(21)
            GetSerial = lngSerial
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs when leaving the firmware page. It clears the unlock fields and builds a flag byte from
    ''' the lock flags: Factory or Customer set &amp;H80, Distributor sets &amp;H10. If any is set,
    ''' it reads the key and serial and writes the info text; Factory plus Distributor gives
    ''' &amp;H90, shown as "90". A non-empty info text is what keeps the next page from being
    ''' skipped.
    ''' </summary>
    Private Sub wzpLoadFirmware_CloseFromNext(ByVal sender As Object, ByVal e As Gui.Wizard.PageEventArgs) Handles wzpLoadFirmware.CloseFromNext
        Try
            txtUnlockey.Text = String.Empty
            txtSerialnumber.Text = String.Empty
            txtSettings.Text = String.Empty
            txtsettingslockedinfo.Text = String.Empty

            Dim byteTemp As Byte
            byteTemp = 0

            If (FactorySettingslocked = True) Then
                byteTemp = byteTemp Or &H80
            End If

            If (DistributorSettingslocked = True) Then
                byteTemp = byteTemp Or &H10
            End If

            If (CustomerSettingslocked = True) Then
                byteTemp = byteTemp Or &H80
            End If

            If byteTemp <> 0 Then
                txtUnlockey.Text = GetKey.ToString
                txtSerialnumber.Text = GetSerial.ToString
                txtSettings.Text = byteTemp.ToString("X2")
                txtsettingslockedinfo.AppendText("Serial key for settings : " & System.IO.Path.GetFileName(SRecordPathText.Text) & vbCrLf)
                txtsettingslockedinfo.AppendText(vbCrLf & "Unlock key :" & txtUnlockey.Text & vbCrLf)
                txtsettingslockedinfo.AppendText(vbCrLf & "Serial number : " & txtSerialnumber.Text & vbCrLf)
                txtsettingslockedinfo.AppendText(vbCrLf & "Settings flags : " & txtSettings.Text & vbCrLf)
            End If

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Moving forward, the page is skipped unless the info text was filled. ShowFromBack steps back
    ''' instead, so the page is passed over in either direction.
    ''' </summary>
    Private Sub wzpSerialandunlockkey_ShowFromNext(ByVal sender As Object, ByVal e As System.EventArgs) Handles wzpSerialandunlockkey.ShowFromNext
        'serial and unlockey should only be shown if needed
        If (txtsettingslockedinfo.Text <> String.Empty) Then
            'Stay on this page
        Else
            'Skip this page
            wizard1.Next()
        End If
    End Sub

    Private Sub wzpSerialandunlockkey_ShowFromBack(ByVal sender As Object, ByVal e As System.EventArgs) Handles wzpSerialandunlockkey.ShowFromBack
        'serial and unlockey should only be shown if needed
        If (txtsettingslockedinfo.Text <> String.Empty) Then
            'Stay on this page
        Else
            'Skip this page
            wizard1.PageIndex -= 1
        End If
    End Sub

    ''' <summary>
    ''' Copy acts on the selection, so SelectAll has to come first.
    ''' </summary>
    Private Sub cmdCopyToClipboard_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdCopyToClipboard.Click
        txtsettingslockedinfo.SelectAll()
        txtsettingslockedinfo.Copy()

    End Sub

    ''' <summary>
    ''' Starts Updater.exe from the program folder with the argument CheckForUpdates and does not
    ''' wait for it; failures go only to the console. It is called when the start page loads.
    ''' </summary>
    Private Sub CheckForUpdates()
        Try
            Dim strCmd As String = Application.StartupPath + "\Updater.exe"
            Diagnostics.Process.Start(strCmd, "CheckForUpdates")
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try
    End Sub

    Private Sub ifpStart_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ifpStart.Load
        CheckForUpdates()
    End Sub
#End Region

#Region "Monitor code"
    ''' <summary>
    ''' Acts on one reply, on the UI thread, by its command value. It prints the RTC time, the
    ''' write-RTC result and the erase and settings results, and it records write-flash replies and
    ''' the erase and settings flags that DownloadBinary and DownloadButton_Click wait on. Debug
    ''' messages and the other commands print nothing.
    ''' </summary>
    Private Sub HandleIncommingData(ByVal InMessage As OBDPMessage)
        Dim dtmTime As Date
        Dim strTemp As String
        Dim strDtc As String

        Select Case InMessage.Command
            Case OBDPMessage.OBDPCommands.OBDp_GP_M_READ_RTC
                ' Payload byte 0 holds years after 2000 and the day is byte 3; byte 2 is skipped.
                dtmTime = New Date(InMessage.Payload(0) + 2000, InMessage.Payload(1), InMessage.Payload(3), InMessage.Payload(4), InMessage.Payload(5), InMessage.Payload(6))
                MessageText.AppendText(vbCrLf & "Time response back : " & dtmTime.ToString & vbCrLf)
            Case OBDPMessage.OBDPCommands.OBDp_GP_M_WRITE_RTC
                If (InMessage.Payload(0) = 0) Then
                    MessageText.AppendText("Settings changed" & vbCrLf)
                Else
                    MessageText.AppendText("Settings change failed" & vbCrLf)
                End If
            Case OBDPMessage.OBDPCommands.OBDp_DEBUG_MESSAGE0, OBDPMessage.OBDPCommands.OBDp_DEBUG_MESSAGE1, OBDPMessage.OBDPCommands.OBDp_DEBUG_MESSAGE2
                If (InMessage.Payload(0) = 5) Then
                    Select Case (InMessage.Payload(1) And &HF)
                        Case 1
                            strDtc = " nohit FSA-506"
                        Case 2
                            strDtc = " Key press FSA-506"
                        Case 4
                            strDtc = " ABS warning"
                        Case 8
                            strDtc = " Realtime clock"
                        Case 3
                            strDtc = " nohit FSA-506 & key press FSA-506"
                    End Select

                    Select Case (InMessage.Payload(1) And &HF0)
                        Case &H80
                            strTemp = " Pressed"
                        Case &H40
                            strTemp = " Timer"
                    End Select
                ElseIf ((InMessage.Payload(0) = 0)) Then

                ElseIf ((InMessage.Payload(0) = &H41) And (InMessage.Payload(1) = &H42)) Then

                End If


            Case OBDPMessage.OBDPCommands.OBDp_OBD_M_GET_MODE_PID

            Case OBDPMessage.OBDPCommands.OBDp_GP_M_WRITE_FLASH
                m_OBDWriteFlash = InMessage
                m_bolWriteFlash = True

            Case OBDPMessage.OBDPCommands.OBDp_GP_M_ERASE_FLASH

                ' Payload byte 0 is the erase number and byte 1 the result, where 0 means success.
                ' Only success sets m_EraseFlash.
                If (InMessage.Payload(1) = 0) Then
                    MessageText.AppendText("Erase number " & InMessage.Payload(0).ToString & " OK" & vbCrLf)
                    m_EraseFlash = True
                Else
                    MessageText.AppendText("Erase number " & InMessage.Payload(0).ToString & " FAIL" & vbCrLf)
                End If

            Case OBDPMessage.OBDPCommands.OBDp_GP_M_WRITE_SETTINGS
                If (InMessage.Payload(0) = 0) Then
                    MessageText.AppendText("Settings is changed" & vbCrLf)
                Else
                    ' Bits 1 and 2 of the result, worth 2 and 4, select the messages, so a result
                    ' of 6 prints both.
                    If (is_bit_set(InMessage.Payload(0), 1) = True) Then
                        MessageText.AppendText("*** Settings access denied : non valid unlock string written to FACTORY block *** " & vbCrLf)
                    End If
                    If (is_bit_set(InMessage.Payload(0), 2) = True) Then
                        MessageText.AppendText("*** Settings access denied : serial number not correct *** " & vbCrLf)
                    End If
                End If
                ' Set for any settings reply, success or not, so the wait in DownloadButton_Click
                ' is released either way.
                m_bolSettingsResponse = True
        End Select
    End Sub

    ''' <summary>
    ''' The bit index counts from 0, so bit 2 tests the value 4.
    ''' </summary>
    Private Function is_bit_set(ByVal value As Byte, ByVal bitindex As Byte) As Boolean
        is_bit_set = ((value And (1 << bitindex)) <> 0)
    End Function

    ''' <summary>
    ''' Calls Monitor in a loop on the worker thread and reports each frame of at least four bytes
    ''' as an OBDPMessage with code 1. An exception is reported as a string with code 2 and ends the
    ''' worker.
    ''' </summary>
    Private Sub bgwMonitor_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bgwMonitor.DoWork
        Dim bytMonitorData() As Byte = Nothing
        Dim objOBDPMessage As OBDPMessage = Nothing

        Try
            While (Not bgwMonitor.CancellationPending)
                bytMonitorData = m_objComObdp.Monitor()
                ' A frame whose CRC failed has no payload, and a payload shorter than the four
                ' header bytes holds no message; both are passed over.
                If (bytMonitorData IsNot Nothing AndAlso bytMonitorData.Length >= 4) Then
                    objOBDPMessage = New OBDPMessage(bytMonitorData)
                    bgwMonitor.ReportProgress(1, objOBDPMessage)
                End If
            End While
        Catch ex As Exception
            bgwMonitor.ReportProgress(2, "Monitor Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the UI thread. Each message is queued before the mutex is tried, so one that cannot
    ''' be handled within 3 ms stays queued and is handled with the next report. Strings from the
    ''' worker are shown with a *** prefix.
    ''' </summary>
    Private Sub bgwMonitor_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles bgwMonitor.ProgressChanged
        Dim objOBDPMessage As OBDPMessage

        Try
            If GetType(OBDPMessage) Is e.UserState.GetType Then
                IncommingMessages.Enqueue(CType(e.UserState, OBDPMessage))
                If (mIncomming.WaitOne(3) = False) Then
                    Exit Sub
                End If
                Select Case (e.ProgressPercentage)
                    Case 1
                        While (IncommingMessages.Count > 0)
                            objOBDPMessage = CType(IncommingMessages.Dequeue, OBDPMessage)
                            HandleIncommingData(objOBDPMessage)
                        End While
                    Case 2

                End Select
                mIncomming.ReleaseMutex()
            Else
                If GetType(String) Is e.UserState.GetType Then
                    MessageText.AppendText("***" & e.UserState)
                End If
            End If


        Catch ex As Exception
            MessageText.AppendText(vbCrLf & "Command received, but fault in protocol: " & ex.Message)
        End Try

    End Sub

    Private Sub bgwMonitor_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bgwMonitor.RunWorkerCompleted
        MessageText.AppendText(vbCrLf & "EventLogging stopped")
    End Sub

#End Region

#Region "Binary download"

    ''' <summary>
    ''' State machine run by the bkgBinary worker. State 0 asks for an erase and moves to &amp;H4D,
    ''' which waits for m_EraseFlash. State 1 sends the next row with its sequence number and moves
    ''' to 2, which waits for m_bolWriteFlash and checks the reply; without an erase, it starts at
    ''' state 1. The waits spin without sleeping and end only on the flag or on cancellation.
    ''' </summary>
    Private Function DownloadBinary(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) As Boolean
        Dim intState As Integer = 0
        Dim dwlRow As cDownload = CType(e.Argument, Form1.cDownload)
        Dim bytValue() As Byte = Nothing
        Dim lngFlashAddr As Int64 = dwlRow.Address
        Dim intNxtAddress As Integer = 0

        If dwlRow.EraseMem = True Then
            intState = 0
        Else
            intState = 1
        End If
        intNxtAddress = 0

        Dim worker As System.ComponentModel.BackgroundWorker

        worker = sender

        Try
            While (Not worker.CancellationPending)
                Select Case intState
                    Case 0
                        m_EraseFlash = False
                        EraseFlash(dwlRow.AddressType)  'Set device in a state to write data to flash

                        intState = &H4D 'M
                    Case &H4D
                        If Not m_EraseFlash = True Then
                            Exit Select
                        End If
                        intState = 1
                    Case 1
                        If (dwlRow.QueLength > 0) Then
                            ' Cleared before the write, so only the reply to this row moves state
                            ' 2 on.
                            m_bolWriteFlash = False
                            bytValue = dwlRow.Dequeue
                            m_objComObdp.WriteFlash(bytValue, bytValue.Length, lngFlashAddr, intNxtAddress, dwlRow.Items)
                            worker.ReportProgress(1, bytValue.Length.ToString & " Bytes send to address " & lngFlashAddr.ToString("D") & " Sequence nr " & intNxtAddress.ToString & " , remaining rows = " & dwlRow.Items)
                            intState = 2
                            ' After each row the address grows by the row length and the sequence
                            ' number by one, so after a 64-byte row at &H780000 the next row goes
                            ' to &H780040.
                            lngFlashAddr += bytValue.Length
                            intNxtAddress += 1
                        Else
                            'Download is ready
                            e.Result = 1 'sucess
                            Return True
                        End If
                    Case 2
                        If Not m_bolWriteFlash Then
                            Exit Select
                        End If
                        ' The reply must report 0 and echo the sequence number just sent, high
                        ' byte first. For row 300 (&H12C), payload bytes 1 and 2 must be &H01 and
                        ' &H2C. Any mismatch ends the download with result 0.
                        If m_OBDWriteFlash.Payload(0) = 0 AndAlso m_OBDWriteFlash.Payload(1) = (((intNxtAddress - 1) >> 8) And &HFF) AndAlso (m_OBDWriteFlash.Payload(2) = ((intNxtAddress - 1) And &HFF)) Then
                            intState = 1
                        Else
                            m_bolWriteFlash = True
                            e.Result = 0
                            Return False
                        End If
                End Select
            End While


            ' Cancellation marks the worker result as cancelled. Swallowed exceptions also end
            ' with result 0.
            If (worker.CancellationPending) Then
                e.Cancel = True
            End If
        Catch
        End Try
        e.Result = 0 'Nothing to do the cancled is cathed further down the line 
        Return False
    End Function

    Private Sub bkgBinary_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bkgBinary.DoWork
        DownloadBinary(sender, e)
    End Sub

    ''' <summary>
    ''' Steps the bar once for each row reported.
    ''' </summary>
    Private Sub bkgBinary_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles bkgBinary.ProgressChanged
        progressBar1.PerformStep()
    End Sub


    ''' <summary>
    ''' Sets both sent flags whatever the outcome, so the waiting loop in DownloadButton_Click moves
    ''' on after a failure as well.
    ''' </summary>
    Private Sub bkgBinary_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bkgBinary.RunWorkerCompleted
        If (e.Cancelled = True) Then
            MessageText.AppendText(vbCrLf & "Operation completed, but not complete")
        End If
        If (CType(e.Result, Integer) = 1) Then
            MessageText.AppendText(vbCrLf & "Download completed download finished at " & Date.Now.ToString)
        Else
            MessageText.AppendText(vbCrLf & "Download failed and is stopped at " & Date.Now.ToString)
        End If
        m_LanguageSent = True
        m_PictureSent = True
    End Sub
#End Region

End Class
End Namespace
