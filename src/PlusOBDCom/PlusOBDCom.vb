' Builds command frames for a board, sends them through a Channel and turns some replies into
' response objects. Every frame starts with a ten-byte header: the destination type byte, four
' destination address bytes, the source type byte and four source address bytes, all taken from
' the fields below. Two body layouts follow. In one, a single command byte sits at index 10,
' followed by its parameters. In the other, a module number sits at index 10, 255 at index 11, a
' length byte at index 12 and a command at index 13. Each public method fills a buffer with
' AddByte, trims it with ReDim Preserve to the last written index, wraps it in a Message and calls
' Send, which hands it to the channel and returns the reply; the settings writers split long lists
' over several frames and merge the reply flags.
Namespace PlusOBDCom
Public Class PlusOBDCom

    Public Event NewChar(ByVal c As Char)

#Region " DATA TYPES "

    ''' <summary>
    ''' Module numbers go at index 10 of module frames.
    ''' </summary>
    Friend Enum MODULE_TYPES As Integer
        OBDp_MAIN_MODULE = 0    'THE BOARD MUST BE CONSIDERED AS A MODULE TO SEND COMMANDS TO IT
        OBDp_COMM_MODULE = 1
        OBDp_OBD_MODULE = 2
        OBDp_GUI_MODULE = 3
        OBDp_GP_MODULE = 4
        OBDp_TEST_MODULE = 5
        OBDp_NULL_MODULE = 16
        OBDp_EXTERNAL_MODULE = 255
    End Enum

    ''' <summary>
    ''' Two of these values reappear as header type bytes: &amp;H30 in m_bytDestinationType is 48,
    ''' the OBDPLUS value, and &amp;H7 in m_bytSourceType is 7, the PC value.
    ''' </summary>
    Friend Enum PRODUCT_TYPES As Integer
        PRODUCT_TYPE_OPUS400 = 41
        PRODUCT_TYPE_PC = 7
        PRODUCT_TYPE_OBDPLUS = 48
    End Enum

#Region " COMMUNICATION VARIABLES "

    Private m_blnTimeout As Boolean = False
    Private WithEvents prtCom As IO.Ports.SerialPort
    Private WithEvents tmrCom As New System.Timers.Timer

    ''' <summary>
    ''' Copied into indexes 1 to 4 of every frame by AddDestinationAddress, which reads exactly four
    ''' elements, so the array must keep at least four.
    ''' </summary>
    Private m_bytDestinationAddress() As Byte = {&H11, &H22, &H33, &H44}
    ''' <summary>
    ''' Copied into indexes 6 to 9 of every frame by AddSourceAddress, which also reads exactly four
    ''' elements.
    ''' </summary>
    Private m_bytSourceAddress() As Byte = {&H98, &H87, &H76, &H65}
    ''' <summary>
    ''' Written at index 0 of every frame through GetDestinationType.
    ''' </summary>
    Private m_bytDestinationType As Byte = &H30

    ''' <summary>
    ''' Written at index 5 of every frame through GetSourceType, between the two four-byte
    ''' addresses.
    ''' </summary>
    Private m_bytSourceType As Byte = &H7
#End Region

#End Region

    ''' <summary>
    ''' Set only by the constructor. Send, Reboot and Monitor all call members on it, so every
    ''' command method here fails with a NullReferenceException if it is Nothing.
    ''' </summary>
    Protected m_Channel As Channel

#Region " COMMUNICATION METHODS "

    ''' <summary>
    ''' Each builder calls this first, so the byte it returns always lands at index 0.
    ''' </summary>
    Private Function GetDestinationType() As Byte
        Return m_bytDestinationType
    End Function

    ''' <summary>
    ''' Writes the four destination address bytes from Position onward and returns the loop counter.
    ''' The For loop leaves that counter at 4, so callers add 4 and land on index 5 for the source
    ''' type. InArray must have room up to Position + 3.
    ''' </summary>
    Private Function AddDestinationAddress(ByRef InArray() As Byte, ByVal Position As Integer) As Integer
        Dim i As Integer
        For i = 0 To 4 - 1
            InArray(Position + i) = m_bytDestinationAddress(i)
        Next
        Return i
    End Function

    ''' <summary>
    ''' Each builder writes the byte returned here at index 5, between the destination and source
    ''' addresses.
    ''' </summary>
    Private Function GetSourceType() As Byte
        Return m_bytSourceType
    End Function
    ''' <summary>
    ''' Same pattern as AddDestinationAddress for the source address: called with Position 6, it
    ''' fills indexes 6 to 9 and returns 4, leaving the caller at index 10 where every body begins.
    ''' </summary>
    Private Function AddSourceAddress(ByRef InArray() As Byte, ByVal Position As Integer) As Integer
        Dim i As Integer
        For i = 0 To 4 - 1
            InArray(Position + i) = m_bytSourceAddress(i)
        Next
        Return i
    End Function

    ''' <summary>
    ''' Returns its argument unchanged. Callers assign the result straight into a Byte element, and
    ''' that narrowing only succeeds for command values from 0 to 255.
    ''' </summary>
    Private Function GetCommand(ByVal command As Message.OPUS_COMMANDS) As Message.OPUS_COMMANDS
        Return command
    End Function

    ''' <summary>
    ''' Stores one byte and returns the next free index. Position and inByte are both Byte
    ''' parameters, and callers pass Integers that are narrowed on the way in. An index above 255 or
    ''' a value outside 0 to 255 raises an OverflowException before anything is stored, which is why
    ''' every multi-byte value below is masked with And 255. For the last byte, callers drop the
    ''' return value so that Position stays on that byte and ReDim Preserve (0 To Position) keeps
    ''' it.
    ''' </summary>
    Private Function AddByte(ByRef InArray() As Byte, ByVal position As Byte, ByVal inByte As Byte) As Integer
        InArray(position) = inByte
        Return position + 1
    End Function

    ''' <summary>
    ''' Sends a fixed five-byte body to the OBD module: module 2 at index 10, 255 at 11, length 5 at
    ''' 12, then 5 and 129 at 13 and 14. The length byte is written directly rather than patched,
    ''' and 5 matches indexes 10 through 14. ExeDownButton sends the same two command bytes to the
    ''' GUI module.
    ''' </summary>
    Public Function GetStatus() As BooleanResponse
        Dim bytMessage(200) As Byte
        Dim Reply As BooleanResponse
        Dim Position As Integer = 0
        Dim objSent As Message
        Dim objReceived As Message

        Try
            bytMessage(Position) = GetDestinationType() : Position += 1
            Position += AddDestinationAddress(bytMessage, Position)
            bytMessage(Position) = GetSourceType() : Position += 1
            Position += AddSourceAddress(bytMessage, Position)
            Position = AddByte(bytMessage, Position, MODULE_TYPES.OBDp_OBD_MODULE)
            Position = AddByte(bytMessage, Position, 255)
            Position = AddByte(bytMessage, Position, 5)
            Position = AddByte(bytMessage, Position, 5)
            ' The result is not kept, so Position stays at 14. The ReDim then cuts the 201-element
            ' buffer to 15 bytes ending on the 129.
            AddByte(bytMessage, Position, 129)

            ReDim Preserve bytMessage(0 To Position)
            objSent = New Message(bytMessage, False)
            objReceived = Me.Send(objSent)
        Catch ex As Exception
            Throw ex
        End Try
        Return Reply
    End Function

    Private Function getnow() As Date
        Return Now()
    End Function

#Region " OBDp Commands "

    ''' <summary>
    ''' Sends the local clock to the general-purpose module as command 13, with seven one-byte
    ''' fields at indexes 14 to 20: year offset, month, day of week, day of month, hour, minute and
    ''' second. The fixed length 11 covers indexes 10 through 20. Each field reads Now again rather
    ''' than using one captured value.
    ''' </summary>
    Public Sub SetTime()
        Dim bytMessage(200) As Byte
        Dim Position As Integer = 0
        Dim objResponse As Message
        Dim objSent As Message

        Try
            bytMessage(Position) = GetDestinationType() : Position += 1
            Position += AddDestinationAddress(bytMessage, Position)
            bytMessage(Position) = GetSourceType() : Position += 1
            Position += AddSourceAddress(bytMessage, Position)
            Position = AddByte(bytMessage, Position, MODULE_TYPES.OBDp_GP_MODULE)
            Position = AddByte(bytMessage, Position, 255)
            Position = AddByte(bytMessage, Position, 11)
            Position = AddByte(bytMessage, Position, 13)
            ' AddByte narrows this to a Byte, so it only works for years from 2000 to 2255;
            ' outside that range it throws an OverflowException.
            Position = AddByte(bytMessage, Position, Now.Year - 2000)
            Position = AddByte(bytMessage, Position, Now.Month)
            ' DayOfWeek is the .NET enumeration, so Sunday goes out as 0 and Saturday as 6.
            Position = AddByte(bytMessage, Position, Now.DayOfWeek)
            Position = AddByte(bytMessage, Position, Now.Day)
            Position = AddByte(bytMessage, Position, Now.Hour)
            Position = AddByte(bytMessage, Position, Now.Minute)
            AddByte(bytMessage, Position, Now.Second)
            ReDim Preserve bytMessage(0 To Position)
            ' The two console lines bracket Send with millisecond timestamps, so the output shows
            ' how long the board took to answer.
            Console.WriteLine("Sending SetTime Request " + Now.ToString + " Mil = " + CStr(Now.Millisecond))
            objSent = New Message(bytMessage, False)
            objResponse = Me.Send(objSent)
            Console.WriteLine("Set Time response received " + Now.ToString + " Mil = " + CStr(Now.Millisecond))
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Request-only frame: command 12 to the general-purpose module, with a fixed length 4 that
    ''' covers indexes 10 through 13. The reply returned by Send is kept in a local and is not
    ''' decoded by this method.
    ''' </summary>
    Public Sub ReadTime()
        Dim bytMessage(200) As Byte
        Dim Position As Integer = 0
        Dim objSent As Message
        Dim objResponse As Message

        Try
            bytMessage(Position) = GetDestinationType() : Position += 1
            Position += AddDestinationAddress(bytMessage, Position)
            bytMessage(Position) = GetSourceType() : Position += 1
            Position += AddSourceAddress(bytMessage, Position)
            Position = AddByte(bytMessage, Position, MODULE_TYPES.OBDp_GP_MODULE)
            Position = AddByte(bytMessage, Position, 255)
            Position = AddByte(bytMessage, Position, 4)
            AddByte(bytMessage, Position, 12)
            ReDim Preserve bytMessage(0 To Position)

            objSent = New Message(bytMessage, False)
            objResponse = Me.Send(objSent)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Sends command 6 with one ScreenState byte to the GUI module. LengthPos records index 12 so
    ''' the length can be patched once the body is complete; the 5 written there first is only a
    ''' placeholder.
    ''' </summary>
    Public Sub ShowScreen(ByVal ScreenState As Byte)
        Dim bytMessage(200) As Byte
        Dim Position As Integer = 0
        Dim objSent As Message
        Dim objResponse As Message
        Dim LengthPos As Integer

        Try
            bytMessage(Position) = GetDestinationType() : Position += 1
            Position += AddDestinationAddress(bytMessage, Position)
            bytMessage(Position) = GetSourceType() : Position += 1
            Position += AddSourceAddress(bytMessage, Position)
            Position = AddByte(bytMessage, Position, MODULE_TYPES.OBDp_GUI_MODULE)
            Position = AddByte(bytMessage, Position, 255)
            LengthPos = Position
            Position = AddByte(bytMessage, Position, 5)
            Position = AddByte(bytMessage, Position, 6)
            AddByte(bytMessage, Position, ScreenState)
            ' Position holds the index of the last written byte, so Position − 9 counts the bytes
            ' from index 10 through it. Here that is 14 − 9 = 5. The same formula patches the
            ' length in every method that keeps a LengthPos or LenP.
            bytMessage(LengthPos) = Position - 9
            ReDim Preserve bytMessage(0 To Position)

            objSent = New Message(bytMessage, False)
            objResponse = Me.Send(objSent)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Sends command 7 to the GUI module with the update byte at index 14, the text id at 15, the
    ''' text from 16 and a zero terminator after it. The length byte is patched at the end.
    ''' </summary>
    Public Sub SetText(ByVal bTextUpdate As Byte, ByVal bTextId As Byte, ByVal sText As String)
        Dim bytMessage(200) As Byte
        Dim Position As Integer = 0
        Dim objSent As Message
        Dim objResponse As Message
        Dim LengthPos As Integer
        Dim BytText() As Byte
        Dim Character As Byte

        Try
            bytMessage(Position) = GetDestinationType() : Position += 1
            Position += AddDestinationAddress(bytMessage, Position)
            bytMessage(Position) = GetSourceType() : Position += 1
            Position += AddSourceAddress(bytMessage, Position)
            Position = AddByte(bytMessage, Position, MODULE_TYPES.OBDp_GUI_MODULE)
            Position = AddByte(bytMessage, Position, 255)
            LengthPos = Position
            Position = AddByte(bytMessage, Position, 5)
            Position = AddByte(bytMessage, Position, 7)
            Position = AddByte(bytMessage, Position, bTextUpdate)
            Position = AddByte(bytMessage, Position, bTextId)
            ' Code page 1252 gives one byte per character. Text starts at 16 and the buffer ends
            ' at index 200, so at most 184 characters fit together with the terminator.
            BytText = StrToByteArray(sText)
            For Each Character In BytText
                Position = AddByte(bytMessage, Position, Character)
            Next
            ' The terminator goes at the first free index and Position is left on it. For example,
            ' "AB" puts 'A' at 16, 'B' at 17 and 0 at 18; Position is 18 and the length becomes 9.
            AddByte(bytMessage, Position, 0)
            bytMessage(LengthPos) = Position - 9
            ReDim Preserve bytMessage(0 To Position)

            objSent = New Message(bytMessage, False)
            objResponse = Me.Send(objSent)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Reads from device memory with command 14: chip at 14, a 16-bit address big-endian at 15 and
    ''' 16, and a byte count at 17. The patched length is 17 − 9 = 8.
    ''' </summary>
    Public Sub ReadMem(ByVal bMemChip As Byte, ByVal iMemAddress As Integer, ByVal bMemLength As Byte)
        Dim bytMessage(200) As Byte
        Dim Position As Integer = 0
        Dim objSent As Message
        Dim objResponse As Message
        Dim LengthPos As Integer

        Try
            bytMessage(Position) = GetDestinationType() : Position += 1
            Position += AddDestinationAddress(bytMessage, Position)
            bytMessage(Position) = GetSourceType() : Position += 1
            Position += AddSourceAddress(bytMessage, Position)
            Position = AddByte(bytMessage, Position, MODULE_TYPES.OBDp_GP_MODULE)
            Position = AddByte(bytMessage, Position, 255)
            LengthPos = Position
            Position = AddByte(bytMessage, Position, 5)
            Position = AddByte(bytMessage, Position, 14)
            Position = AddByte(bytMessage, Position, bMemChip)
            ' Only the low 16 bits of iMemAddress are sent. For example, &H1234 goes out as &H12
            ' then &H34, and bits above 16 are dropped by the shift and mask.
            Position = AddByte(bytMessage, Position, (iMemAddress >> 8) And 255)
            Position = AddByte(bytMessage, Position, iMemAddress And 255)
            AddByte(bytMessage, Position, bMemLength)
            bytMessage(LengthPos) = Position - 9
            ReDim Preserve bytMessage(0 To Position)

            objSent = New Message(bytMessage, False)
            objResponse = Me.Send(objSent)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Writes to device memory with command 15. The chip and 16-bit address use the same positions
    ''' as in ReadMem, a data byte count sits at 17, and the data follows from index 18.
    ''' </summary>
    Public Sub WriteMem(ByVal bMemChip As Byte, ByVal iMemAddress As Integer, ByVal sData As String)
        Dim bytMessage(200) As Byte
        Dim Position As Integer = 0
        Dim objSent As Message
        Dim objResponse As Message
        Dim LengthPos As Integer
        Dim BytText() As Byte
        Dim Character As Byte

        Try
            bytMessage(Position) = GetDestinationType() : Position += 1
            Position += AddDestinationAddress(bytMessage, Position)
            bytMessage(Position) = GetSourceType() : Position += 1
            Position += AddSourceAddress(bytMessage, Position)
            Position = AddByte(bytMessage, Position, MODULE_TYPES.OBDp_GP_MODULE)
            Position = AddByte(bytMessage, Position, 255)
            LengthPos = Position
            Position = AddByte(bytMessage, Position, 5)
            Position = AddByte(bytMessage, Position, 15)
            Position = AddByte(bytMessage, Position, bMemChip)
            Position = AddByte(bytMessage, Position, (iMemAddress >> 8) And 255)
            Position = AddByte(bytMessage, Position, iMemAddress And 255)
            BytText = StrToByteArray(sData)
            ' The count is narrowed to a Byte, so sData longer than 255 characters throws here.
            ' The buffer itself limits data to 183 bytes, covering indexes 18 to 200.
            Position = AddByte(bytMessage, Position, BytText.Length)
            For Each Character In BytText
                Position = AddByte(bytMessage, Position, Character)
            Next
            ' Unlike the other builders, this loop keeps every AddByte result, so it ends one past
            ' the last data byte; stepping back puts Position on that byte. Three data bytes at 18
            ' to 20 leave Position at 21, which becomes 20, and the length becomes 11. With empty
            ' data, Position ends on the count byte at 17 and the length is 8.
            Position -= 1
            bytMessage(LengthPos) = Position - 9
            ReDim Preserve bytMessage(0 To Position)

            objSent = New Message(bytMessage, False)
            objResponse = Me.Send(objSent)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Command 16 to the general-purpose module with one brightness byte at index 14, so the
    ''' patched length is 5.
    ''' </summary>
    Public Sub SetBrightness(ByVal bBrightness As Byte)
        Dim bytMessage(200) As Byte
        Dim Position As Integer = 0
        Dim objSent As Message
        Dim objResponse As Message
        Dim LengthPos As Integer

        Try
            bytMessage(Position) = GetDestinationType() : Position += 1
            Position += AddDestinationAddress(bytMessage, Position)
            bytMessage(Position) = GetSourceType() : Position += 1
            Position += AddSourceAddress(bytMessage, Position)
            Position = AddByte(bytMessage, Position, MODULE_TYPES.OBDp_GP_MODULE)
            Position = AddByte(bytMessage, Position, 255)
            LengthPos = Position
            Position = AddByte(bytMessage, Position, 5)
            Position = AddByte(bytMessage, Position, 16)
            AddByte(bytMessage, Position, bBrightness)
            bytMessage(LengthPos) = Position - 9
            ReDim Preserve bytMessage(0 To Position)

            objSent = New Message(bytMessage, False)
            objResponse = Me.Send(objSent)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ' *********CAUTION****************
    ' PERFORM THE LOGIN PROCEDURE TO SET THIS PARAMETERS
    ' ********************************
    Public Function SetSettings(ByVal queSettings As Queue) As SetSettingsResponse

        ' Empties the queue of O400Setting objects into SET_SETTINGS_COMMAND frames. The command
        ' byte sits at index 10, followed by records that each hold a setting id and its value.
        ' The caller's queue is consumed. Setting types that match no case add nothing and are
        ' lost from the queue.
        Dim bytMessage(200) As Byte
        Dim Position As Integer = 0
        Dim objSent As Message
        Dim objReceived As Message
        Dim objSettingsResponse As SetSettingsResponse
        Dim FactoryResult As Boolean
        Dim DistributorResult As Boolean
        Dim CustomerResult As Boolean
        ' Set to 11, just after the command byte. Each later frame restarts here and reuses header
        ' bytes 0 to 10 already in the buffer.
        Dim MsgStartPos As Integer = 0

        Try

            bytMessage(Position) = GetDestinationType() : Position += 1
            Position += AddDestinationAddress(bytMessage, Position)
            bytMessage(Position) = GetSourceType() : Position += 1
            Position += AddSourceAddress(bytMessage, Position)
            bytMessage(Position) = GetCommand(Message.OPUS_COMMANDS.SET_SETTINGS_COMMAND) : Position += 1

            FactoryResult = False
            DistributorResult = False
            CustomerResult = False

            Dim LatestSettingsPos As Integer
            MsgStartPos = Position
            ' The loop ends only when the queue is empty. A record that overflowed is put back at
            ' the tail, so it is sent after the records queued behind it.
            Do While queSettings.Count > 0

                    Dim objSetting As O400Setting

                    objSetting = CType(queSettings.Dequeue, O400Setting)

                    'Salvo la posizione attuale.. perchè potrei scartare la spostazione
                    LatestSettingsPos = Position

                    Select Case objSetting.GetSettingsType
                        Case O400SettingType.S_AUTO_PAUSE_TIMER
                        ' The value arrives in minutes and goes out as 16-bit seconds, big-endian.
                        ' For example, 5 becomes 300, sent as &H01 then &H2C. Above 1092 minutes
                        ' the seconds exceed 65535 and the top bits are lost.
                        Dim Secs As Integer = CInt(objSetting.GetSettingsValue)
                        'Convert it to seconds
                        Secs = Secs * 60
                        'Aggiungo il tipo
                        Position = AddByte(bytMessage, Position, O400SettingType.S_AUTO_PAUSE_TIMER)
                        'Aggiungo il contenuto
                        Position = AddByte(bytMessage, Position, (Secs >> 8) And 255)
                        Position = AddByte(bytMessage, Position, Secs And 255)

                        Case O400SettingType.S_DAILY_CHECK_ON
                            Position = AddByte(bytMessage, Position, O400SettingType.S_DAILY_CHECK_ON)
                            Position = AddByte(bytMessage, Position, CByte(objSetting.GetSettingsValue))

                        Case O400SettingType.S_NOX_OPTION
                            Position = AddByte(bytMessage, Position, O400SettingType.S_NOX_OPTION)
                            Position = AddByte(bytMessage, Position, CByte(objSetting.GetSettingsValue))
                        Case O400SettingType.S_P5_PUMP_OFF
                            Position = AddByte(bytMessage, Position, O400SettingType.S_P5_PUMP_OFF)
                            Position = AddByte(bytMessage, Position, CByte(objSetting.GetSettingsValue))

                        Case O400SettingType.S_SHOW_PEF_IN_P5
                            Position = AddByte(bytMessage, Position, O400SettingType.S_SHOW_PEF_IN_P5)
                            Position = AddByte(bytMessage, Position, CByte(objSetting.GetSettingsValue))

                        Case O400SettingType.S_VEHICLE_DATA_ON_PRINTOUT
                            Position = AddByte(bytMessage, Position, O400SettingType.S_VEHICLE_DATA_ON_PRINTOUT)
                            Position = AddByte(bytMessage, Position, CByte(objSetting.GetSettingsValue))
                        Case O400SettingType.S_LAMBDA
                            'Lambda Warning Level
                            Position = AddByte(bytMessage, Position, O400SettingType.S_LAMBDA)
                            ' This record carries five one-byte values taken from indexes 0 to 4
                            ' of the setting value, so it is six bytes including its id.
                            Position = AddByte(bytMessage, Position, CByte(objSetting.GetSettingsValue(0)))
                            'Lambda Error Level
                            Position = AddByte(bytMessage, Position, CByte(objSetting.GetSettingsValue(1)))
                            'Lambda Warning Gas
                            Position = AddByte(bytMessage, Position, CByte(objSetting.GetSettingsValue(2)))
                            'Lambda Error Gas
                            Position = AddByte(bytMessage, Position, CByte(objSetting.GetSettingsValue(3)))
                            Position = AddByte(bytMessage, Position, CByte(objSetting.GetSettingsValue(4)))

                        Case O400SettingType.S_O2_WARNING_LEVEL
                            Position = AddByte(bytMessage, Position, O400SettingType.S_O2_WARNING_LEVEL)
                            Position = AddByte(bytMessage, Position, CByte(objSetting.GetSettingsValue))
                        Case O400SettingType.S_O2_ERROR_LEVEL
                            Position = AddByte(bytMessage, Position, O400SettingType.S_O2_ERROR_LEVEL)
                            Position = AddByte(bytMessage, Position, CByte(objSetting.GetSettingsValue))
                        Case O400SettingType.S_LAMBDA_AS_AFR
                            Position = AddByte(bytMessage, Position, O400SettingType.S_LAMBDA_AS_AFR)
                            Position = AddByte(bytMessage, Position, CByte(objSetting.GetSettingsValue))
                        Case O400SettingType.S_ACTIVE_GASES
                            Position = AddByte(bytMessage, Position, O400SettingType.S_ACTIVE_GASES)
                            Position = AddByte(bytMessage, Position, CByte(objSetting.GetSettingsValue))
                        Case O400SettingType.S_STD_GAS
                            Position = AddByte(bytMessage, Position, O400SettingType.S_STD_GAS)
                            ' The value is copied whole with Array.Copy, so it must already be an
                            ' array of bytes in the record's wire form, and its length alone sets
                            ' the record size. STD, LPG, CNG and the leak check all use this path.
                            Array.Copy(objSetting.GetSettingsValue, 0, bytMessage, Position, objSetting.GetSettingsValue.Length)
                            Position += objSetting.GetSettingsValue.Length
                        Case O400SettingType.S_LPG_GAS
                            Position = AddByte(bytMessage, Position, O400SettingType.S_LPG_GAS)
                            Array.Copy(objSetting.GetSettingsValue, 0, bytMessage, Position, objSetting.GetSettingsValue.Length)
                            Position += objSetting.GetSettingsValue.Length
                        Case O400SettingType.S_CNG_GAS
                            Position = AddByte(bytMessage, Position, O400SettingType.S_CNG_GAS)
                            Array.Copy(objSetting.GetSettingsValue, 0, bytMessage, Position, objSetting.GetSettingsValue.Length)
                            Position += objSetting.GetSettingsValue.Length
                        Case O400SettingType.S_LEAK_HC_CHECK_BEHAVIOUR
                            Position = AddByte(bytMessage, Position, O400SettingType.S_LEAK_HC_CHECK_BEHAVIOUR)
                            Array.Copy(objSetting.GetSettingsValue, 0, bytMessage, Position, objSetting.GetSettingsValue.Length)
                            Position += objSetting.GetSettingsValue.Length
                        Case O400SettingType.S_CALIB_LOCK
                            Position = AddByte(bytMessage, Position, O400SettingType.S_CALIB_LOCK)
                            Position = AddByte(bytMessage, Position, CByte(objSetting.GetSettingsValue))
                    Case O400SettingType.S_CALIB_LOCK_CODE
                        ' Sent as 16 bits big-endian after the id; higher bits are dropped.
                        Dim Code As Integer = CInt(objSetting.GetSettingsValue)
                        'Aggiungo il tipo
                        Position = AddByte(bytMessage, Position, O400SettingType.S_CALIB_LOCK_CODE)
                        'Aggiungo il contenuto
                        Position = AddByte(bytMessage, Position, (Code >> 8) And 255)
                        Position = AddByte(bytMessage, Position, Code And 255)
                    Case O400SettingType.S_APPROVAL_SETTINGS
                        Position = AddByte(bytMessage, Position, O400SettingType.S_APPROVAL_SETTINGS)
                        Position = AddByte(bytMessage, Position, CByte(objSetting.GetSettingsValue))

                    Case O400SettingType.S_SETTINGS_FILE
                        Position = AddByte(bytMessage, Position, O400SettingType.S_SETTINGS_FILE)
                        ' The file name always fills 24 bytes. At most 22 characters are copied
                        ' and the rest is zero padding, so at least two zeros always follow. A
                        ' five-character name gives 5 bytes and 19 zeros; a 30-character name is
                        ' cut to 22 bytes plus 2 zeros.
                        Dim FileName() As Byte = StrToByteArray(CStr(objSetting.GetSettingsValue))
                        Dim FileNameLen As Integer = 0
                        For Each AA In FileName
                            Position = AddByte(bytMessage, Position, AA)
                            FileNameLen += 1
                            If FileNameLen = 22 Then Exit For
                        Next
                        While FileNameLen < 24
                            Position = AddByte(bytMessage, Position, 0)
                            FileNameLen += 1
                        End While

                    Case O400SettingType.S_PRINTOUTS
                        Position = AddByte(bytMessage, Position, O400SettingType.S_PRINTOUTS)
                        Position = AddByte(bytMessage, Position, CByte(objSetting.GetSettingsValue))

                    Case O400SettingType.S_ACC_TEST
                        Position = AddByte(bytMessage, Position, O400SettingType.S_ACC_TEST)
                        Position = AddByte(bytMessage, Position, CByte(objSetting.GetSettingsValue))

                    Case O400SettingType.S_ACC_TEST_SEQUENCE
                        Position = AddByte(bytMessage, Position, O400SettingType.S_ACC_TEST_SEQUENCE)
                        ' The value must be a Byte array. Its bytes are appended as they are, with
                        ' no count written before them.
                        Dim bytSub() As Byte = CType(objSetting.GetSettingsValue, Byte())
                        For Each A As Byte In bytSub
                            Position = AddByte(bytMessage, Position, A)
                        Next

                    Case O400SettingType.S_VACUUM_LEVEL
                        Position = AddByte(bytMessage, Position, O400SettingType.S_VACUUM_LEVEL)
                        Position = AddByte(bytMessage, Position, CByte(objSetting.GetSettingsValue))

                    Case O400SettingType.S_INDIA
                        Position = AddByte(bytMessage, Position, O400SettingType.S_INDIA)
                        Position = AddByte(bytMessage, Position, CByte(objSetting.GetSettingsValue))

                    Case O400SettingType.S_KOREA
                        Position = AddByte(bytMessage, Position, O400SettingType.S_KOREA)
                        Position = AddByte(bytMessage, Position, CByte(objSetting.GetSettingsValue))

                    Case O400SettingType.S_CALIBRATION_DAYS
                            Dim CalibDays As Integer = CInt(objSetting.GetSettingsValue)
                            'Aggiungo il tipo
                            Position = AddByte(bytMessage, Position, O400SettingType.S_CALIBRATION_DAYS)
                            'Aggiungo il contenuto
                            Position = AddByte(bytMessage, Position, (CalibDays >> 8) And 255)
                            Position = AddByte(bytMessage, Position, CalibDays And 255)

                        Case O400SettingType.S_PRINT_COCORR

                            Position = AddByte(bytMessage, Position, O400SettingType.S_PRINT_COCORR)
                            Position = AddByte(bytMessage, Position, CByte(objSetting.GetSettingsValue))

                        ' Types not listed here write nothing, so they are skipped without an
                        ' error.
                        Case Else

                    End Select

                ' A record that pushed Position beyond 190 is undone by moving Position back to
                ' where the record began. Its stray bytes stay in the buffer until they are
                ' overwritten or trimmed off. The setting is requeued so that it can open the next
                ' frame.
                Dim bolRewound As Boolean = Position > 190
                If bolRewound Then
                    Position = LatestSettingsPos
                    queSettings.Enqueue(objSetting)
                End If

                ' Once past 120 bytes, or when a record did not fit, the frame is closed with
                ' &HEF, sent, and a new one is started. The margin below 190 leaves room for the
                ' next record. Factory, distributor and customer results are ORed across all
                ' frames sent.
                If Position > 120 OrElse bolRewound Then

                    ' Position is the first free index here, so the terminator becomes the frame's
                    ' last byte once the ReDim trims the buffer.
                    AddByte(bytMessage, Position, O400SettingType.S_NO_MORE_SETTINGS)
                    ReDim Preserve bytMessage(0 To Position)

                    objSent = New Message(bytMessage, False)
                    objReceived = Me.Send(objSent)
                    ' The reply is parsed once per frame, and its three flags are ORed into the
                    ' running totals. A flag set by any frame therefore stays set.
                    objSettingsResponse = New SetSettingsResponse(objReceived.ToBytes)
                    FactoryResult = FactoryResult Or objSettingsResponse.FactoryResult
                    DistributorResult = DistributorResult Or objSettingsResponse.DistributorResult
                    CustomerResult = CustomerResult Or objSettingsResponse.CustomerResult
                    ' The trim just above dropped everything after the terminator. The second
                    ' ReDim restores 201 elements, zero-filling the tail while keeping the header
                    ' and command byte at 0 to 10.
                    Position = MsgStartPos
                    ReDim Preserve bytMessage(200)

                End If
            Loop


            ' Closes the last frame with whatever records remain. If the queue was empty to begin
            ' with, or the last batch was just sent, this frame carries only the command byte and
            ' the terminator.
            AddByte(bytMessage, Position, O400SettingType.S_NO_MORE_SETTINGS)
            ReDim Preserve bytMessage(0 To Position)

            objSent = New Message(bytMessage, False)
            objReceived = Me.Send(objSent)

            objSettingsResponse = New SetSettingsResponse(objReceived.ToBytes)
        Catch ex As Exception
            Throw ex
        End Try
        'Marco tutto ciò che è False (non risponde)
        objSettingsResponse.FactoryResult = objSettingsResponse.FactoryResult Or FactoryResult
        objSettingsResponse.DistributorResult = objSettingsResponse.DistributorResult Or DistributorResult
        objSettingsResponse.CustomerResult = objSettingsResponse.CustomerResult Or CustomerResult

        Return objSettingsResponse
    End Function

    ''' <summary>
    ''' Builds a single SET_SETTINGS_COMMAND frame from DataTable rows. Each row gives a setting id
    ''' in column STR_SETTINGS and a value in STR_VALUE, and multi-part values are separated by '|'.
    ''' Unlike the queue overload, it never splits the frame. S_UNLOCK and S_LOCK rows send their
    ''' own separate frames instead of adding records. A row whose id matches no case adds nothing.
    ''' </summary>
    Public Function SetSettings(ByVal datSettings As DataTable) As SetSettingsResponse

        ' 401 elements are allocated, but AddByte takes a Byte position, so no record can be
        ' written past index 255.
        Dim bytMessage(400) As Byte
        Dim Position As Integer = 0
        ' SequenceOffset and ColumnCounter carry state from one S_ACC_TEST_SEQUENCE row to the
        ' next. Each such row is numbered and placed after the text of the rows before it.
        Dim SequenceOffset As Integer = 0
        Dim ColumnCounter As Byte = 0
        Dim objSent As Message
        Dim objReceived As Message
        Dim ValueRow As Object
        Dim objSettingsResponse As SetSettingsResponse

        ' Locking is deferred until the settings frame has been sent. The last S_LOCK row decides
        ' which settings are locked.
        Dim LockSettingsAfterSet As Boolean = False
        Dim SettingsToLock As Byte = 0

        Try
            'Load Setting Variable
            'Aggiungo l'inizio del messaggio
            bytMessage(Position) = GetDestinationType() : Position += 1
            Position += AddDestinationAddress(bytMessage, Position)
            bytMessage(Position) = GetSourceType() : Position += 1
            Position += AddSourceAddress(bytMessage, Position)
            bytMessage(Position) = GetCommand(Message.OPUS_COMMANDS.SET_SETTINGS_COMMAND) : Position += 1



            'aggiungo i comandi
            For Each ROW As Object In datSettings.Rows
                ' ROW is typed as Object, so Item is resolved late at run time. The value is then
                ' compared against each setting id in the Select.
                ValueRow = ROW.Item(STR_SETTINGS)
                Select Case ValueRow
                    Case O400SettingType.S_AUTO_PAUSE_TIMER
                        Dim Secs As Integer = CInt(ROW.Item(STR_VALUE))
                        'Convert it to seconds
                        Secs = Secs * 60
                        'Aggiungo il tipo
                        Position = AddByte(bytMessage, Position, O400SettingType.S_AUTO_PAUSE_TIMER)
                        'Aggiungo il contenuto
                        Position = AddByte(bytMessage, Position, (Secs >> 8) And 255)
                        Position = AddByte(bytMessage, Position, Secs And 255)

                    Case O400SettingType.S_DAILY_CHECK_ON
                        Position = AddByte(bytMessage, Position, O400SettingType.S_DAILY_CHECK_ON)
                        Position = AddByte(bytMessage, Position, CByte(ROW.Item(STR_VALUE)))

                    Case O400SettingType.S_NOX_OPTION
                        Position = AddByte(bytMessage, Position, O400SettingType.S_NOX_OPTION)
                        Position = AddByte(bytMessage, Position, CByte(ROW.Item(STR_VALUE)))

                    Case O400SettingType.S_P5_PUMP_OFF
                        Position = AddByte(bytMessage, Position, O400SettingType.S_P5_PUMP_OFF)
                        Position = AddByte(bytMessage, Position, CByte(ROW.Item(STR_VALUE)))
                    Case O400SettingType.S_SHOW_PEF_IN_P5
                        Position = AddByte(bytMessage, Position, O400SettingType.S_SHOW_PEF_IN_P5)
                        Position = AddByte(bytMessage, Position, CByte(ROW.Item(STR_VALUE)))

                    Case O400SettingType.S_VEHICLE_DATA_ON_PRINTOUT
                        Position = AddByte(bytMessage, Position, O400SettingType.S_VEHICLE_DATA_ON_PRINTOUT)
                        Position = AddByte(bytMessage, Position, CByte(ROW.Item(STR_VALUE)))


                    Case O400SettingType.S_LAMBDA
                        ' The value is expected as at least three fields: a one-byte warning
                        ' level, then two decimal values.
                        Dim AllValues() As String = CStr((ROW.Item(STR_VALUE))).Split(CChar("|"))
                        'Lambda Warning Level
                        Position = AddByte(bytMessage, Position, O400SettingType.S_LAMBDA)
                        Position = AddByte(bytMessage, Position, CByte(AllValues(0)))


                        'converto x xome byo mi aspetto
                        If System.Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator = "." Then
                            AllValues(1) = AllValues(1).Replace(",", ".")
                            AllValues(2) = AllValues(2).Replace(",", ".")

                        ElseIf System.Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator = "," Then
                            AllValues(1) = AllValues(1).Replace(".", ",")
                            AllValues(2) = AllValues(2).Replace(".", ",")
                        End If

                        Dim OneDec As Decimal = CDec(AllValues(1))
                        ' Scaled by 100 and sent as 16 bits big-endian, so 1.05 becomes 105, sent
                        ' as &H00 then &H69. Convert.ToInt32 rounds halves to even, so 1.005
                        ' becomes 100 and not 101. The record totals six bytes, the same size as
                        ' the queue overload's lambda record.
                        Dim OneInt As Integer = Convert.ToInt32(OneDec * 100)
                        Position = AddByte(bytMessage, Position, (OneInt >> 8) And 255)
                        Position = AddByte(bytMessage, Position, OneInt And 255)

                        OneDec = CDec(AllValues(2))
                        OneInt = Convert.ToInt32(OneDec * 100)
                        Position = AddByte(bytMessage, Position, (OneInt >> 8) And 255)
                        Position = AddByte(bytMessage, Position, OneInt And 255)

                    Case O400SettingType.S_UNLOCK
                        Dim AllValues() As String = CStr((ROW.Item(STR_VALUE))).Split(CChar("|"))
                        ' Sends an UnLockSettings frame at once, while this frame is still being
                        ' built. The unlock therefore reaches the board before these settings,
                        ' wherever the row sits. The value is "level|code".
                        UnLockSettings(CByte(AllValues(0)), AllValues(1))

                    Case O400SettingType.S_LOCK
                        LockSettingsAfterSet = True
                        SettingsToLock = CByte(ROW.Item(STR_VALUE))


                    Case O400SettingType.S_O2_WARNING_LEVEL
                        Position = AddByte(bytMessage, Position, O400SettingType.S_O2_WARNING_LEVEL)
                        Position = AddByte(bytMessage, Position, CByte(ROW.Item(STR_VALUE)))
                    Case O400SettingType.S_O2_ERROR_LEVEL
                        Position = AddByte(bytMessage, Position, O400SettingType.S_O2_ERROR_LEVEL)
                        Position = AddByte(bytMessage, Position, CByte(ROW.Item(STR_VALUE)))
                    Case O400SettingType.S_LAMBDA_AS_AFR
                        Position = AddByte(bytMessage, Position, O400SettingType.S_LAMBDA_AS_AFR)
                        Position = AddByte(bytMessage, Position, CByte(ROW.Item(STR_VALUE)))
                    Case O400SettingType.S_ACTIVE_GASES
                        Dim AllValues() As String = CStr((ROW.Item(STR_VALUE))).Split(CChar("|"))
                        Position = AddByte(bytMessage, Position, O400SettingType.S_ACTIVE_GASES)
                        ' Sets one bit per '|' field, starting at bit 0, for each nonzero field.
                        ' For example, "1|0|1" gives 1 + 4 = 5. Only eight fields fit, because a
                        ' nonzero ninth field would overflow the Byte.
                        Dim GasBit As Integer = 1
                        Dim ActiveGases As Byte = 0
                        For Each G As String In AllValues
                            If CInt(G) <> 0 Then
                                ActiveGases += GasBit
                            End If
                            GasBit = GasBit * 2
                        Next
                        Position = AddByte(bytMessage, Position, ActiveGases)

                    Case O400SettingType.S_STD_GAS, O400SettingType.S_LPG_GAS, O400SettingType.S_CNG_GAS
                        Dim AllValues() As String = CStr((ROW.Item(STR_VALUE))).Split(CChar("|"))
                        ' The setting's own enum value is written as the record id, as in the
                        ' queue overload. A zero byte follows the id.
                        Position = AddByte(bytMessage, Position, CByte(ROW.Item(STR_SETTINGS)))

                        Position = AddByte(bytMessage, Position, 0)

                        ' Walks up to six fields into a 13-byte record: the id, a zero, four
                        ' 16-bit values, one single byte and one more 16-bit value.
                        Dim CounterOfGas As Integer = 0

                        For Each Field As String In AllValues

                            Select Case CounterOfGas
                                Case 0
                                    ' CDec uses the current culture here, and these fields do not
                                    ' get the separator swap applied to the lambda values.
                                    Dim FieldValue As Decimal = CDec(Field)
                                    ' Fields 0 and 1 are scaled by 10000 and sent big-endian. For
                                    ' example, 0.5 becomes 5000, sent as &H13 then &H88. From
                                    ' 6.5536 upward the top bits are lost.
                                    Dim ScaledValue As Integer = Convert.ToInt32(FieldValue * 10000)
                                    Position = AddByte(bytMessage, Position, (ScaledValue >> 8) And 255)
                                    Position = AddByte(bytMessage, Position, ScaledValue And 255)

                                Case 1 'eo_p
                                    Dim FieldValue As Decimal = CDec(Field)
                                    Dim ScaledValue As Integer = Convert.ToInt32(FieldValue * 10000)
                                    Position = AddByte(bytMessage, Position, (ScaledValue >> 8) And 255)
                                    Position = AddByte(bytMessage, Position, ScaledValue And 255)

                                Case 2 'lambda_as_afr
                                    Dim FieldValue As Decimal = CDec(Field)
                                    ' Fields 2, 3 and 5 are scaled by 100 instead, so 14.7 becomes
                                    ' 1470, sent as &H05 then &HBE.
                                    Dim ScaledValue As Integer = Convert.ToInt32(FieldValue * 100)
                                    Position = AddByte(bytMessage, Position, (ScaledValue >> 8) And 255)
                                    Position = AddByte(bytMessage, Position, ScaledValue And 255)

                                Case 3
                                    Dim FieldValue As Decimal = CDec(Field)
                                    Dim ScaledValue As Integer = Convert.ToInt32(FieldValue * 100)
                                    Position = AddByte(bytMessage, Position, (ScaledValue >> 8) And 255)
                                    Position = AddByte(bytMessage, Position, ScaledValue And 255)
                                Case 4 'HX_conc_per_cent
                                    ' Field 4 is sent as a single unscaled byte, so it must be a
                                    ' whole number from 0 to 255.
                                    Position = AddByte(bytMessage, Position, CByte(Field))
                                Case 5 'lambda_per_cent
                                    Dim FieldValue As Decimal = CDec(Field)
                                    Dim ScaledValue As Integer = Convert.ToInt32(FieldValue * 100)
                                    Position = AddByte(bytMessage, Position, (ScaledValue >> 8) And 255)
                                    Position = AddByte(bytMessage, Position, ScaledValue And 255)
                            End Select

                            ' The counter advances for every field, so fields after the sixth
                            ' match no case and are ignored.
                            CounterOfGas += 1
                        Next

                    Case O400SettingType.S_LEAK_HC_CHECK_BEHAVIOUR
                        ' Expects two '|' fields, each sent as one byte after the id.
                        Dim AllValues() As String = CStr((ROW.Item(STR_VALUE))).Split(CChar("|"))
                        'blocco_prova_perdite_co2
                        Position = AddByte(bytMessage, Position, O400SettingType.S_LEAK_HC_CHECK_BEHAVIOUR)
                        'pref_choice
                        Position = AddByte(bytMessage, Position, CByte(AllValues(0)))
                        Position = AddByte(bytMessage, Position, CByte(AllValues(1)))


                    Case O400SettingType.S_CALIB_LOCK
                        Position = AddByte(bytMessage, Position, O400SettingType.S_CALIB_LOCK)
                        Position = AddByte(bytMessage, Position, CByte(ROW.Item(STR_VALUE)))

                    Case O400SettingType.S_CALIB_LOCK_CODE
                        ' Sent as 16 bits big-endian after the id, the same way as in the queue
                        ' overload.
                        Dim Code As Integer = CInt(ROW.Item(STR_VALUE))
                        Position = AddByte(bytMessage, Position, O400SettingType.S_CALIB_LOCK_CODE)
                        Position = AddByte(bytMessage, Position, (Code >> 8) And 255)
                        Position = AddByte(bytMessage, Position, Code And 255)

                    Case O400SettingType.S_APPROVAL_SETTINGS
                        Position = AddByte(bytMessage, Position, O400SettingType.S_APPROVAL_SETTINGS)
                        Position = AddByte(bytMessage, Position, CByte(ROW.Item(STR_VALUE)))

                    Case O400SettingType.S_SETTINGS_FILE
                        Position = AddByte(bytMessage, Position, O400SettingType.S_SETTINGS_FILE)
                        ' The file name is laid out exactly as in the queue overload: up to 22
                        ' name bytes, zero-padded to 24.
                        Dim FileName() As Byte = StrToByteArray(CStr(ROW.Item(STR_VALUE)))
                        Dim FileNameLen As Integer = 0
                        For Each AA In FileName
                            Position = AddByte(bytMessage, Position, AA)
                            FileNameLen += 1
                            If FileNameLen = 22 Then Exit For
                        Next
                        While FileNameLen < 24
                            Position = AddByte(bytMessage, Position, 0)
                            FileNameLen += 1
                        End While

                    Case O400SettingType.S_PRINTOUTS
                        Position = AddByte(bytMessage, Position, O400SettingType.S_PRINTOUTS)
                        Position = AddByte(bytMessage, Position, CByte(ROW.Item(STR_VALUE)))

                    Case O400SettingType.S_ACC_TEST
                        Position = AddByte(bytMessage, Position, O400SettingType.S_ACC_TEST)
                        Position = AddByte(bytMessage, Position, CByte(ROW.Item(STR_VALUE)))

                    Case O400SettingType.S_ACC_TEST_SEQUENCE
                        Position = AddByte(bytMessage, Position, O400SettingType.S_ACC_TEST_SEQUENCE)

                        ' Each sequence row is numbered from 0 in row order, and this counter is a
                        ' Byte, so a 256th sequence row would overflow it.
                        Position = AddByte(bytMessage, Position, ColumnCounter)

                        ' And binds more loosely than >>, so this is (SequenceOffset >> 8) And
                        ' 255. The offset goes out big-endian.
                        Position = AddByte(bytMessage, Position, SequenceOffset >> 8 And 255)
                        Position = AddByte(bytMessage, Position, SequenceOffset And 255)

                        Dim CopiedBytes As Integer = 0
                        Dim bytTextBuffer As Byte() = StrToByteArray(CStr(ROW.Item(STR_VALUE)))
                        ' Text is cut to 150 bytes. The length byte counts the text plus its zero
                        ' terminator. For example, a first row "ABC" gives column 0, offset 0 sent
                        ' as &H00 &H00, length 4, then 'A' 'B' 'C' and 0.
                        If bytTextBuffer.Length > 150 Then ReDim Preserve bytTextBuffer(149)
                        Position = AddByte(bytMessage, Position, bytTextBuffer.Length + 1)
                        For Each A As Byte In bytTextBuffer
                            Position = AddByte(bytMessage, Position, A)
                            CopiedBytes += 1
                            If CopiedBytes >= 150 Then
                                Exit For
                            End If
                        Next

                        Position = AddByte(bytMessage, Position, &H0)
                        ' The offset advances by the sent text length plus the terminator.
                        SequenceOffset += bytTextBuffer.Length + 1
                        ColumnCounter += 1

                    Case O400SettingType.S_VACUUM_LEVEL
                        Position = AddByte(bytMessage, Position, O400SettingType.S_VACUUM_LEVEL)
                        Position = AddByte(bytMessage, Position, CByte(ROW.Item(STR_VALUE)))

                    Case O400SettingType.S_INDIA

                        Position = AddByte(bytMessage, Position, O400SettingType.S_INDIA)
                        Position = AddByte(bytMessage, Position, CByte(ROW.Item(STR_VALUE)))

                    Case O400SettingType.S_KOREA

                        Position = AddByte(bytMessage, Position, O400SettingType.S_KOREA)
                        Position = AddByte(bytMessage, Position, CByte(ROW.Item(STR_VALUE)))

                    Case O400SettingType.S_CALIBRATION_DAYS

                        Dim CalibDays As Integer = CInt(ROW.Item(STR_VALUE))
                        'Aggiungo il tipo
                        Position = AddByte(bytMessage, Position, O400SettingType.S_CALIBRATION_DAYS)
                        'Aggiungo il contenuto
                        Position = AddByte(bytMessage, Position, (CalibDays >> 8) And 255)
                        Position = AddByte(bytMessage, Position, CalibDays And 255)


                End Select

            Next

            ' Written at the first free index, so after the trim it is the last byte of the frame.
            AddByte(bytMessage, Position, O400SettingType.S_NO_MORE_SETTINGS)
            ReDim Preserve bytMessage(0 To Position)

            objSent = New Message(bytMessage, False)
            objReceived = Me.Send(objSent)

            objSettingsResponse = New SetSettingsResponse(objReceived.ToBytes)

            'Lock Setting if requested
            If LockSettingsAfterSet Then
                ' Runs only once the settings frame has been answered, so the settings are written
                ' before they are locked.
                LockSettings(SettingsToLock)
            End If

        Catch ex As Exception

            Throw ex

        End Try

        Return objSettingsResponse

    End Function

    ''' <summary>
    ''' Sends rows whose STR_VALUE strings already hold encoded setting records. Each string is
    ''' turned byte for byte into code page 1252 and carried in module frames to the general-purpose
    ''' module with command 30 at index 13. A record is never split: a row that would reach index
    ''' 190 closes the current frame and opens the next one. S_UNLOCK and S_LOCK rows are handled as
    ''' in the DataTable overload of SetSettings.
    ''' </summary>
    Public Sub SetPreProcessedSettings(ByVal datSettings As DataTable)
        Dim bytMessage(400) As Byte
        Dim Position As Integer = 0
        Dim objSent As Message
        Dim objReceived As Message
        Dim objSettingsResponse As SetSettingsResponse
        Dim ValueRow As Object
        Dim MyLenPosition As Integer

        Dim LockSettingsAfterSet As Boolean = False
        Dim SettingsToLock As Byte = 0

        Try
            'Load Setting Variable
            'Aggiungo l'inizio del messaggio

            bytMessage(Position) = GetDestinationType() : Position += 1
            Position += AddDestinationAddress(bytMessage, Position)
            bytMessage(Position) = GetSourceType() : Position += 1
            Position += AddSourceAddress(bytMessage, Position)
            Position = AddByte(bytMessage, Position, MODULE_TYPES.OBDp_GP_MODULE)
            Position = AddByte(bytMessage, Position, 255)
            ' Index 12 holds the length byte, and the 5 written next is only a placeholder. It is
            ' patched before each frame is sent.
            MyLenPosition = Position
            Position = AddByte(bytMessage, Position, 5)
            Position = AddByte(bytMessage, Position, 30)
            ' Records start at 14. Each new frame restarts there and reuses bytes 0 to 13.
            Dim LatestSettingsPos As Integer = Position

            'aggiungo i comandi
            Dim HasFactoryPar As Boolean = False
            Dim HasDistributorPar As Boolean = False
            Dim HasCustomerPar As Boolean = False
            For Each ROW As Object In datSettings.Rows
                ValueRow = ROW.Item(STR_SETTINGS)
                Select Case ValueRow

                    Case O400SettingType.S_UNLOCK
                        Dim AllValues() As String = CStr((ROW.Item(STR_VALUE))).Split(CChar("|"))
                        UnLockSettings(CByte(AllValues(0)), AllValues(1))

                    Case O400SettingType.S_LOCK
                        LockSettingsAfterSet = True
                        SettingsToLock = CByte(ROW.Item(STR_VALUE))

                    Case Else
                        Dim bytSub() As Byte
                        bytSub = StrToByteArray(CStr(ROW.Item(STR_VALUE)))

                        ' Checked before any byte is written, so a row never straddles two frames.
                        If bytSub.Length + Position < 190 Then
                            For Each A As Byte In bytSub
                                Position = AddByte(bytMessage, Position, A)
                            Next
                        Else
                            ' The terminator goes at the first free index. For example, with one
                            ' three-byte record at 14 to 16, it lands at 17 and the length becomes
                            ' 17 − 9 = 8.
                            AddByte(bytMessage, Position, O400SettingType.S_NO_MORE_SETTINGS)
                            bytMessage(MyLenPosition) = Position - 9
                            ReDim Preserve bytMessage(0 To Position)

                            objSent = New Message(bytMessage, False)
                            objReceived = Me.Send(objSent)
                            objSettingsResponse = New SetSettingsResponse(objReceived.ToBytes)
                            ' The per-frame reply flags are ORed together across every
                            ' intermediate frame.
                            HasFactoryPar = HasFactoryPar Or objSettingsResponse.FactoryResult
                            HasDistributorPar = HasDistributorPar Or objSettingsResponse.DistributorResult
                            HasCustomerPar = HasCustomerPar Or objSettingsResponse.CustomerResult
                            Position = LatestSettingsPos
                            ' Brings the buffer back to 401 elements after the trim. Bytes 0 to 13
                            ' are unchanged, so only the records need rewriting.
                            ReDim Preserve bytMessage(400)

                            ' The row that did not fit opens the new frame.
                            For Each B As Byte In bytSub
                                Position = AddByte(bytMessage, Position, B)
                            Next
                        End If

                End Select


            Next

            AddByte(bytMessage, Position, O400SettingType.S_NO_MORE_SETTINGS)
            ' Patches the length of the last frame, which holds every record added since the last
            ' split.
            bytMessage(MyLenPosition) = Position - 9

            ReDim Preserve bytMessage(0 To Position)

            objSent = New Message(bytMessage, False)
            objReceived = Me.Send(objSent)

            'Lock Setting if requested
            If LockSettingsAfterSet Then
                LockSettings(SettingsToLock)
            End If

        Catch ex As Exception

            Throw ex

        End Try
    End Sub

    ''' <summary>
    ''' Requests the board's settings with a fixed list of setting ids placed after
    ''' READ_SETTINGS_COMMAND, in the order shown, and passes the whole reply to AllSettings for
    ''' decoding. Adding or reordering ids changes what the board is asked for.
    ''' </summary>
    Public Function ReadSettings() As AllSettings
        Dim bytMessage(500) As Byte
        Dim Position As Integer = 0
        Dim objSent As Message
        Dim objReceived As Message
        Dim objSettings As AllSettings

        Try
            bytMessage(Position) = GetDestinationType() : Position += 1
            Position += AddDestinationAddress(bytMessage, Position)
            bytMessage(Position) = GetSourceType() : Position += 1
            Position += AddSourceAddress(bytMessage, Position)
            bytMessage(Position) = GetCommand(Message.OPUS_COMMANDS.READ_SETTINGS_COMMAND) : Position += 1
            Position = AddByte(bytMessage, Position, 5)
            Position = AddByte(bytMessage, Position, 1)
            Position = AddByte(bytMessage, Position, 0)
            Position = AddByte(bytMessage, Position, 4)
            Position = AddByte(bytMessage, Position, 2)
            Position = AddByte(bytMessage, Position, 3)
            Position = AddByte(bytMessage, Position, 6)
            Position = AddByte(bytMessage, Position, 7)
            Position = AddByte(bytMessage, Position, 8)
            Position = AddByte(bytMessage, Position, 9)
            Position = AddByte(bytMessage, Position, 10)
            Position = AddByte(bytMessage, Position, 15)
            Position = AddByte(bytMessage, Position, 14)
            Position = AddByte(bytMessage, Position, 11)
            Position = AddByte(bytMessage, Position, 13)
            Position = AddByte(bytMessage, Position, 12)
            Position = AddByte(bytMessage, Position, 16)
            Position = AddByte(bytMessage, Position, 17)
            Position = AddByte(bytMessage, Position, 18)
            Position = AddByte(bytMessage, Position, 19)
            Position = AddByte(bytMessage, Position, 238)
            Position = AddByte(bytMessage, Position, 20)
            Position = AddByte(bytMessage, Position, 21)
            Position = AddByte(bytMessage, Position, 22)
            Position = AddByte(bytMessage, Position, 0)
            Position = AddByte(bytMessage, Position, 23)
            Position = AddByte(bytMessage, Position, 24)
            Position = AddByte(bytMessage, Position, 25)
            Position = AddByte(bytMessage, Position, 26)
            Position = AddByte(bytMessage, Position, 27)
            ' The list is closed with &HEF, the same closing byte the setting writers use.
            ' Position stays on it, so the trim keeps it.
            AddByte(bytMessage, Position, &HEF)
            ReDim Preserve bytMessage(0 To Position)
            objSent = New Message(bytMessage, False)
            objReceived = Me.Send(objSent)
            objSettings = New AllSettings(objReceived.ToBytes)
        Catch ex As Exception
            Throw ex
        End Try
        Return objSettings
    End Function


    ''' <summary>
    ''' An 11-byte request: the header plus GET_MEASURING_CONFIG at index 10. Position is not
    ''' advanced past the command, so the trim keeps indexes 0 to 10. MeasuringConfig decodes the
    ''' reply.
    ''' </summary>
    Public Function ReadMeasuringConfig() As MeasuringConfig
        Dim bytMessage(500) As Byte
        Dim Position As Integer = 0
        Dim objSent As Message
        Dim objReceived As Message
        Dim objConfig As MeasuringConfig

        Try
            bytMessage(Position) = GetDestinationType() : Position += 1
            Position += AddDestinationAddress(bytMessage, Position)
            bytMessage(Position) = GetSourceType() : Position += 1
            Position += AddSourceAddress(bytMessage, Position)

            bytMessage(Position) = GetCommand(Message.OPUS_COMMANDS.GET_MEASURING_CONFIG)

            ReDim Preserve bytMessage(0 To Position)

            objSent = New Message(bytMessage, False)
            objReceived = Me.Send(objSent)
            objConfig = New MeasuringConfig(objReceived.ToBytes)


        Catch ex As Exception
            Throw ex
        End Try
        Return objConfig
    End Function

    ''' <summary>
    ''' Asks for the position of the latest stored test and reads a 16-bit value from the reply.
    ''' ReadTest calls it when its LatestTest flag is set.
    ''' </summary>
    Private Function GetPositionOfLatestTest() As Integer
        Dim bytMessage(500) As Byte
        Dim Position As Integer = 0
        Dim objSent As Message
        Dim objReceived As Message
        Dim bytResponse() As Byte
        Dim PositionToReturn As Integer

        Try
            bytMessage(Position) = GetDestinationType() : Position += 1
            Position += AddDestinationAddress(bytMessage, Position)
            bytMessage(Position) = GetSourceType() : Position += 1
            Position += AddSourceAddress(bytMessage, Position)

            bytMessage(Position) = GetCommand(Message.OPUS_COMMANDS.GET_LATEST_TEST_POSITION_COMMAND)

            ReDim Preserve bytMessage(0 To Position)

            objSent = New Message(bytMessage, False)
            objReceived = Me.Send(objSent)
            bytResponse = objReceived.ToBytes
            Dim PosLenDATA As Integer = 11
            ' Index 11 of the reply holds the size of a variable field that follows it, so the
            ' value starts at 11 + that size + 1. For example, a 2 at index 11 points to index 14,
            ' and bytes &H01 and &H2C at 14 and 15 give 300.
            PosLenDATA += bytResponse(PosLenDATA) + 1
            PositionToReturn = (CInt(bytResponse(PosLenDATA)) * 256) + CInt(bytResponse(PosLenDATA + 1))


        Catch ex As Exception
            Throw ex
        End Try
        Return PositionToReturn
    End Function

    ''' <summary>
    ''' Fetches one stored test by number. The reply is first parsed as TempTestData, to check
    ''' validity and read the test type, then parsed again as the matching test class.
    ''' </summary>
    Public Function ReadTest(ByVal Test As Integer, Optional ByVal LatestTest As Boolean = False) As TestData
        Dim bytMessage(500) As Byte
        Dim Position As Integer = 0
        Dim objSent As Message
        Dim objReceived As Message
        Dim bytPayload() As Byte


        Dim objTest As TestData

        Try
            bytMessage(Position) = GetDestinationType() : Position += 1
            Position += AddDestinationAddress(bytMessage, Position)
            bytMessage(Position) = GetSourceType() : Position += 1
            Position += AddSourceAddress(bytMessage, Position)
            bytMessage(Position) = GetCommand(Message.OPUS_COMMANDS.GET_TEST_COMMAND) : Position += 1

            If LatestTest = True Then
                ' Costs an extra round trip to the board before the test request is sent. It uses
                ' its own buffer, so the header bytes already written here are unaffected.
                Test = GetPositionOfLatestTest()
            End If

            ' The test number goes out as 16 bits big-endian at indexes 11 and 12, and higher bits
            ' are dropped.
            Position = AddByte(bytMessage, Position, (Test >> 8) And 255)
            AddByte(bytMessage, Position, Test And 255)
            ReDim Preserve bytMessage(0 To Position)


            objSent = New Message(bytMessage, False)
            objReceived = Me.Send(objSent)
            bytPayload = objReceived.ToBytes
            objTest = New TempTestData(bytPayload)

            ' If validity is not DS_V_OK, or the type matches no case, the TempTestData object is
            ' returned as it is.
            If objTest.CheckValidity = O400TestDataValidity.DS_V_OK Then
                Select Case objTest.GetTestType
                    Case O400TestDataTypes.DS_HI_LO
                        objTest = New HiLoTestData(bytPayload)
                    Case O400TestDataTypes.DS_STANDARD_GAS
                        objTest = New GasTestData(bytPayload)
                    Case O400TestDataTypes.DS_STANDARD_SMOKE
                        objTest = New SmokeTestData(bytPayload)
                    Case O400TestDataTypes.DS_ACCELERATION
                        objTest = New AccelerationTestData(bytPayload)
                End Select
            End If

        Catch ex As Exception
            Throw ex
        End Try
        Return objTest
    End Function

    ''' <summary>
    ''' Sends ERASE_TEST_COMMAND with a 16-bit test number and returns the reply as a
    ''' BooleanResponse.
    ''' </summary>
    Public Function EraseTests(ByVal Test As Integer, Optional ByVal EraseAll As Boolean = False) As BooleanResponse
        Dim bytMessage(500) As Byte
        Dim Position As Integer = 0
        Dim objSent As Message
        Dim objReceived As Message
        Dim response As BooleanResponse

        Try
            bytMessage(Position) = GetDestinationType() : Position += 1
            Position += AddDestinationAddress(bytMessage, Position)
            bytMessage(Position) = GetSourceType() : Position += 1
            Position += AddSourceAddress(bytMessage, Position)
            bytMessage(Position) = GetCommand(Message.OPUS_COMMANDS.ERASE_TEST_COMMAND) : Position += 1

            If EraseAll = True Then
                ' &HFFFF goes out as &HFF &HFF, so passing 65535 as Test without the flag sends
                ' the same frame.
                Test = &HFFFF
            End If

            Position = AddByte(bytMessage, Position, (Test >> 8) And 255)
            AddByte(bytMessage, Position, Test And 255)
            ReDim Preserve bytMessage(0 To Position)
            objSent = New Message(bytMessage, False)
            objReceived = Me.Send(objSent)
            response = New BooleanResponse(objReceived.ToBytes)
        Catch ex As Exception
            Throw ex
        End Try

        Return response

    End Function

    ''' <summary>
    ''' An 11-byte request with GET_VEHICLE_DATA_DEFINES_COMMAND at index 10. Position stays on it
    ''' so the trim keeps it, and VehicleDataDefines decodes the reply.
    ''' </summary>
    Public Function ReadVehicleDataDefines() As VehicleDataDefines
        Dim bytMessage(500) As Byte
        Dim Position As Integer = 0
        Dim objSent As Message
        Dim objReceived As Message

        Dim bytPayload() As Byte
        Dim objDefines As VehicleDataDefines

        Try
            bytMessage(Position) = GetDestinationType() : Position += 1
            Position += AddDestinationAddress(bytMessage, Position)
            bytMessage(Position) = GetSourceType() : Position += 1
            Position += AddSourceAddress(bytMessage, Position)
            bytMessage(Position) = GetCommand(Message.OPUS_COMMANDS.GET_VEHICLE_DATA_DEFINES_COMMAND)
            ReDim Preserve bytMessage(0 To Position)
            objSent = New Message(bytMessage, False)
            objReceived = Me.Send(objSent)
            bytPayload = objReceived.ToBytes

            objDefines = New VehicleDataDefines(bytPayload)

        Catch ex As Exception
            Throw ex
        End Try

        Return objDefines
    End Function

    ''' <summary>
    ''' A 13-byte frame: SET_SETUP_PARAM_COMMAND at 10, the lock sub-command at 11 and the settings
    ''' byte at 12. Both DataTable-based setting writers call this after their frames when a row
    ''' asked for a lock.
    ''' </summary>
    Public Function LockSettings(ByVal bytSettings As Byte) As BooleanResponse
        Dim bytMessage(500) As Byte
        Dim Position As Integer = 0
        Dim objSent As Message
        Dim objReceived As Message
        Dim objResult As BooleanResponse

        Try
            bytMessage(Position) = GetDestinationType() : Position += 1
            Position += AddDestinationAddress(bytMessage, Position)
            bytMessage(Position) = GetSourceType() : Position += 1
            Position += AddSourceAddress(bytMessage, Position)
            bytMessage(Position) = GetCommand(Message.OPUS_COMMANDS.SET_SETUP_PARAM_COMMAND) : Position += 1
            bytMessage(Position) = GetCommand(Message.OPUS_COMMANDS._SP_LOCK_SETTING) : Position += 1
            AddByte(bytMessage, Position, bytSettings)
            ReDim Preserve bytMessage(0 To Position)
            objSent = New Message(bytMessage, False)
            objReceived = Me.Send(objSent)
            objResult = New BooleanResponse(objReceived.ToBytes)
        Catch ex As Exception
            Throw ex
        End Try
        Return objResult
    End Function

    ''' <summary>
    ''' Sends SET_SETUP_PARAM_COMMAND, the locking-code sub-command, the settings byte and a 32-bit
    ''' code, 17 bytes in all. The setting writers call it immediately for S_UNLOCK rows.
    ''' </summary>
    Public Function UnLockSettings(ByVal bytSettings As Byte, ByVal strUnlockCode As String) As BooleanResponse

        Dim bytMessage(500) As Byte
        Dim Position As Integer = 0
        Dim objSent As Message
        Dim objReceived As Message
        Dim objResult As BooleanResponse
        Dim Code As Long

        Try

            bytMessage(Position) = GetDestinationType() : Position += 1
            Position += AddDestinationAddress(bytMessage, Position)
            bytMessage(Position) = GetSourceType() : Position += 1
            Position += AddSourceAddress(bytMessage, Position)
            bytMessage(Position) = GetCommand(Message.OPUS_COMMANDS.SET_SETUP_PARAM_COMMAND) : Position += 1
            bytMessage(Position) = GetCommand(Message.OPUS_COMMANDS._SP_LOCKING_CODE) : Position += 1
            Position = AddByte(bytMessage, Position, bytSettings)
            ' CLng throws for text that is not numeric. Only the low 32 bits are sent, big-endian,
            ' so "305419896" goes out as &H12 &H34 &H56 &H78.
            Code = CLng(strUnlockCode)
            Position = AddByte(bytMessage, Position, (Code >> 24) And 255)
            Position = AddByte(bytMessage, Position, (Code >> 16) And 255)
            Position = AddByte(bytMessage, Position, (Code >> 8) And 255)
            AddByte(bytMessage, Position, Code And 255)
            ReDim Preserve bytMessage(0 To Position)
            objSent = New Message(bytMessage, False)
            objReceived = Me.Send(objSent)
            objResult = New BooleanResponse(objReceived.ToBytes)

        Catch ex As Exception
            Throw ex
        End Try

        Return objResult

    End Function

    ''' <summary>
    ''' Sends SET_SETUP_PARAM_COMMAND with STATUS_COMMAND as its sub-code at index 11, followed by
    ''' the board serial number taken from the hashtable.
    ''' </summary>
    Public Function SetSerial(ByVal hshSerial As Hashtable) As BooleanResponse
        Dim bytMessage(200) As Byte
        Dim Position As Integer = 0
        Dim objSent As Message
        Dim objReceived As Message
        Dim objResult As BooleanResponse

        Try
            bytMessage(Position) = GetDestinationType() : Position += 1
            Position += AddDestinationAddress(bytMessage, Position)
            bytMessage(Position) = GetSourceType() : Position += 1
            Position += AddSourceAddress(bytMessage, Position)
            bytMessage(Position) = GetCommand(Message.OPUS_COMMANDS.SET_SETUP_PARAM_COMMAND) : Position += 1
            bytMessage(Position) = GetCommand(Message.OPUS_COMMANDS.STATUS_COMMAND) : Position += 1
            ' The hashtable value is an Object, so these shifts are resolved late at run time. The
            ' value must be numeric, and it is sent as 32 bits big-endian at indexes 12 to 15.
            Position = AddByte(bytMessage, Position, (hshSerial(STR_BOARD_SERIAL_NUM) >> 24) And 255)
            Position = AddByte(bytMessage, Position, (hshSerial(STR_BOARD_SERIAL_NUM) >> 16) And 255)
            Position = AddByte(bytMessage, Position, (hshSerial(STR_BOARD_SERIAL_NUM) >> 8) And 255)
            AddByte(bytMessage, Position, hshSerial(STR_BOARD_SERIAL_NUM) And 255)
            ReDim Preserve bytMessage(0 To Position)
            objSent = New Message(bytMessage, False)
            objReceived = Me.Send(objSent)
            objResult = New BooleanResponse(objReceived.ToBytes)
        Catch ex As Exception
            Throw ex
        End Try
        Return objResult
    End Function

    ''' <summary>
    ''' The buffer is declared with exactly 12 bytes, indexes 0 to 11, so no trim is needed. The
    ''' last byte is written without advancing Position. The raw reply bytes are returned undecoded.
    ''' </summary>
    Public Function GetSerial() As Byte()
        Dim bytMessage(11) As Byte
        Dim Position As Integer = 0
        Dim objSent As Message
        Dim Received As Message

        Try
            bytMessage(Position) = GetDestinationType() : Position += 1
            Position += AddDestinationAddress(bytMessage, Position)
            bytMessage(Position) = GetSourceType() : Position += 1
            Position += AddSourceAddress(bytMessage, Position)

            bytMessage(Position) = GetCommand(Message.OPUS_COMMANDS.SET_SETUP_PARAM_COMMAND) : Position += 1
            bytMessage(Position) = GetCommand(Message.OPUS_COMMANDS.GAS_DATA_COMMAND)

            objSent = New Message(bytMessage, False)
            Received = Me.Send(objSent)

        Catch ex As Exception
            Throw ex
        End Try


        Return Received.ToBytes
    End Function

    ''' <summary>
    ''' Uses the same 12-byte request layout as GetSerial, then decodes a 32-bit value from the
    ''' reply.
    ''' </summary>
    Public Function GetUnlockCode() As Long
        Dim bytMessage(11) As Byte
        Dim Position As Integer = 0
        Dim objSent As Message
        Dim Received As Message
        Dim Result() As Byte
        Dim PtrLenPos As Integer
        Dim UnlockCode As Long

        Try
            bytMessage(Position) = GetDestinationType() : Position += 1
            Position += AddDestinationAddress(bytMessage, Position)
            bytMessage(Position) = GetSourceType() : Position += 1
            Position += AddSourceAddress(bytMessage, Position)

            bytMessage(Position) = GetCommand(Message.OPUS_COMMANDS.SET_SETUP_PARAM_COMMAND) : Position += 1
            bytMessage(Position) = GetCommand(Message.OPUS_COMMANDS.GET_UNLOCK_CODE_COMMAND)

            objSent = New Message(bytMessage, False)
            Received = Me.Send(objSent)
            Result = Received.ToBytes
            PtrLenPos = 11
            ' As in GetPositionOfLatestTest, this skips the variable field sized by byte 11 and
            ' reads four bytes big-endian. For example, a 0 at index 11 points to index 12, and
            ' bytes 0, 0, 1, 2 at 12 to 15 give 258.
            PtrLenPos += Result(PtrLenPos) + 1
            UnlockCode = CLng(Result(PtrLenPos)) * &H1000000L + _
                          CLng(Result(PtrLenPos + 1)) * &H10000L + _
                          CLng(Result(PtrLenPos + 2)) * &H100L + _
                          CLng(Result(PtrLenPos + 3))


        Catch ex As Exception
            Throw ex
        End Try

        Return UnlockCode
    End Function
#Region " INDIRIZZI DEI COMPONENTI DI MEMORIA "

    ''' <summary>
    ''' Sends SET_SETUP_PARAM_COMMAND with TTL_COMMAND as its sub-code, then lngPtr as five bytes
    ''' big-endian, bits 39 to 0, at indexes 12 to 16. For example, &amp;H100000000 goes out as 1,
    ''' 0, 0, 0, 0. The raw reply bytes are returned.
    ''' </summary>
    Public Function SetPtr(ByVal lngPtr As Long) As Byte()
        Dim bytMessage(200) As Byte
        Dim Position As Integer = 0
        Dim objSent As Message
        Dim Received As Message


        Try
            bytMessage(Position) = GetDestinationType() : Position += 1
            Position += AddDestinationAddress(bytMessage, Position)
            bytMessage(Position) = GetSourceType() : Position += 1
            Position += AddSourceAddress(bytMessage, Position)
            bytMessage(Position) = GetCommand(Message.OPUS_COMMANDS.SET_SETUP_PARAM_COMMAND) : Position += 1
            bytMessage(Position) = GetCommand(Message.OPUS_COMMANDS.TTL_COMMAND) : Position += 1
            Position = AddByte(bytMessage, Position, (lngPtr >> 32) And 255)
            Position = AddByte(bytMessage, Position, (lngPtr >> 24) And 255)
            Position = AddByte(bytMessage, Position, (lngPtr >> 16) And 255)
            Position = AddByte(bytMessage, Position, (lngPtr >> 8) And 255)
            AddByte(bytMessage, Position, lngPtr And 255)
            ReDim Preserve bytMessage(0 To Position)
            objSent = New Message(bytMessage, False)
            Received = Me.Send(objSent)

        Catch ex As Exception
            Throw ex
        End Try
        Return Received.ToBytes

    End Function

    ''' <summary>
    ''' A fixed 12-byte request with FLASH_COMMAND as the sub-code at index 11. It returns the raw
    ''' reply bytes.
    ''' </summary>
    Public Function GetPtr() As Byte()
        Dim bytMessage(11) As Byte
        Dim Position As Integer = 0
        Dim objSent As Message
        Dim Received As Message

        Try
            bytMessage(Position) = GetDestinationType() : Position += 1
            Position += AddDestinationAddress(bytMessage, Position)
            bytMessage(Position) = GetSourceType() : Position += 1
            Position += AddSourceAddress(bytMessage, Position)
            bytMessage(Position) = GetCommand(Message.OPUS_COMMANDS.SET_SETUP_PARAM_COMMAND) : Position += 1
            bytMessage(Position) = GetCommand(Message.OPUS_COMMANDS.FLASH_COMMAND)
            objSent = New Message(bytMessage, False)
            Received = Me.Send(objSent)
        Catch ex As Exception
            Throw ex
        End Try
        Return Received.ToBytes

    End Function

#End Region

    ''' <summary>
    ''' Sends PAUSE_COMMAND as a sub-code with a 16-bit pointer at 12 and 13 and a memory type byte
    ''' at 14, 15 bytes in all. It returns the raw reply bytes.
    ''' </summary>
    Public Function ReadMem(ByVal intPtr As Integer, ByVal bytMemType As Byte) As Byte()
        Dim bytMessage(200) As Byte
        Dim Position As Integer = 0
        Dim objSent As Message
        Dim Received As Message

        Try
            bytMessage(Position) = GetDestinationType() : Position += 1
            Position += AddDestinationAddress(bytMessage, Position)
            bytMessage(Position) = GetSourceType() : Position += 1
            Position += AddSourceAddress(bytMessage, Position)
            bytMessage(Position) = GetCommand(Message.OPUS_COMMANDS.SET_SETUP_PARAM_COMMAND) : Position += 1
            bytMessage(Position) = GetCommand(Message.OPUS_COMMANDS.PAUSE_COMMAND) : Position += 1
            Position = AddByte(bytMessage, Position, (intPtr >> 8) And 255)
            Position = AddByte(bytMessage, Position, intPtr And 255)
            AddByte(bytMessage, Position, bytMemType)
            ReDim Preserve bytMessage(0 To Position)
            objSent = New Message(bytMessage, False)
            Received = Me.Send(objSent)
        Catch ex As Exception
            Throw ex
        End Try
        Return Received.ToBytes
    End Function

    ''' <summary>
    ''' Sends one button string for a language: 16-bit language at 12 and 13, 16-bit button id at 14
    ''' and 15, string length at 16, then the string from 17 with a zero terminator. It returns the
    ''' raw reply bytes.
    ''' </summary>
    Public Function SetLanguageString(ByVal hshStringData As Hashtable) As Byte()
        Dim bytMessage(200) As Byte
        Dim Position As Integer = 0
        Dim i As Integer = 0

        Dim objSent As Message
        Dim Received As Message
        Dim bytString() As Byte

        Try

            bytMessage(Position) = GetDestinationType() : Position += 1
            Position += AddDestinationAddress(bytMessage, Position)
            bytMessage(Position) = GetSourceType() : Position += 1
            Position += AddSourceAddress(bytMessage, Position)
            bytMessage(Position) = GetCommand(Message.OPUS_COMMANDS.SET_SETUP_PARAM_COMMAND) : Position += 1
            bytMessage(Position) = GetCommand(Message.OPUS_COMMANDS.GET_LEAK_TEST_RESULT_COMMAND) : Position += 1
            'Language
            Position = AddByte(bytMessage, Position, (hshStringData(STR_LANGUAGE) >> 8) And 255)
            Position = AddByte(bytMessage, Position, hshStringData(STR_LANGUAGE) And 255)
            'Button
            Position = AddByte(bytMessage, Position, (hshStringData(STR_BUTTON_ID) >> 8) And 255)
            Position = AddByte(bytMessage, Position, hshStringData(STR_BUTTON_ID) And 255)
            Position = AddByte(bytMessage, Position, hshStringData(STR_BUTTON_STRING_LENGTH) And 255)
            bytString = hshStringData(STR_BUTTON_STRING)
            ' The loop bound is read back from index 16, just written from
            ' STR_BUTTON_STRING_LENGTH. The byte array under STR_BUTTON_STRING must hold at least
            ' that many bytes.
            For i = 0 To bytMessage(16) - 1
                bytMessage(17 + i) = bytString(i)
            Next
            ' After the loop, i equals the length, so the terminator lands right after the string.
            ' For example, length 3 puts the string at 17 to 19 and 0 at 20; byte 16 becomes 4 to
            ' count the terminator, and the frame ends at index 20. A length of 255 would overflow
            ' the increment.
            bytMessage(17 + i) = 0
            bytMessage(16) += 1
            ReDim Preserve bytMessage(0 To 17 + i)

            objSent = New Message(bytMessage, False)
            Received = Me.Send(objSent)

        Catch ex As Exception
            Throw ex
        End Try

        Return Received.ToBytes
    End Function

    ' *********CAUTION****************
    ' PERFORM THE LOGIN PROCEDURE TO SET THIS PARAMETERS
    ' ********************************
    Public Sub ExeDownButton()
        ' Sends command bytes 5 and 129 to the GUI module, with a fixed length 5 covering indexes
        ' 10 through 14. ExeUpButton differs only in its last byte.
        Dim bytMessage(200) As Byte
        Dim Position As Integer = 0
        Dim objSent As Message
        Dim objReceived As Message

        Try
            bytMessage(Position) = GetDestinationType() : Position += 1
            Position += AddDestinationAddress(bytMessage, Position)
            bytMessage(Position) = GetSourceType() : Position += 1
            Position += AddSourceAddress(bytMessage, Position)
            Position = AddByte(bytMessage, Position, MODULE_TYPES.OBDp_GUI_MODULE)
            Position = AddByte(bytMessage, Position, 255)
            Position = AddByte(bytMessage, Position, 5)
            Position = AddByte(bytMessage, Position, 5)
            AddByte(bytMessage, Position, 129)
            ReDim Preserve bytMessage(0 To Position)
            objSent = New Message(bytMessage, False)
            objReceived = Me.Send(objSent)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' The same frame as ExeDownButton, but with 132 as its last byte.
    ''' </summary>
    Public Sub ExeUpButton()
        Dim bytMessage(200) As Byte
        Dim Position As Integer = 0
        Dim objSent As Message
        Dim objReceived As Message

        Try
            bytMessage(Position) = GetDestinationType() : Position += 1
            Position += AddDestinationAddress(bytMessage, Position)
            bytMessage(Position) = GetSourceType() : Position += 1
            Position += AddSourceAddress(bytMessage, Position)
            Position = AddByte(bytMessage, Position, MODULE_TYPES.OBDp_GUI_MODULE)
            Position = AddByte(bytMessage, Position, 255)
            Position = AddByte(bytMessage, Position, 5)
            Position = AddByte(bytMessage, Position, 5)
            AddByte(bytMessage, Position, 132)
            ReDim Preserve bytMessage(0 To Position)
            objSent = New Message(bytMessage, False)
            objReceived = Me.Send(objSent)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

#Region " OBD COMMANDS "

    ''' <summary>
    ''' OBD module frame with READ_DEBUG_COMMAND at index 13. The fixed length 4 covers indexes 10
    ''' through 13.
    ''' </summary>
    Public Sub ReadOBDDebug()
        Dim bytMessage(200) As Byte
        Dim Position As Integer = 0
        Dim objSent As Message
        Dim objReceived As Message

        Try
            bytMessage(Position) = GetDestinationType : Position += 1
            Position += AddDestinationAddress(bytMessage, Position)
            bytMessage(Position) = GetSourceType : Position += 1
            Position += AddSourceAddress(bytMessage, Position)
            Position = AddByte(bytMessage, Position, MODULE_TYPES.OBDp_OBD_MODULE)
            Position = AddByte(bytMessage, Position, &HFF)
            Position = AddByte(bytMessage, Position, &H4)
            AddByte(bytMessage, Position, Message.OPUS_COMMANDS.READ_DEBUG_COMMAND)
            ReDim Preserve bytMessage(0 To Position)

            objSent = New Message(bytMessage, False)

            objReceived = Me.Send(objSent)
        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' OBD module frame with GET_MODE_PID_COMMAND at 13, then mode and PID at 14 and 15. The fixed
    ''' length 6 covers indexes 10 through 15.
    ''' </summary>
    Public Sub GetModePid(ByVal Mode As Byte, ByVal Pid As Byte)
        Dim bytMessage(200) As Byte
        Dim Position As Integer = 0
        Dim objSent As Message
        Dim objReceived As Message

        Try
            bytMessage(Position) = GetDestinationType : Position += 1
            Position += AddDestinationAddress(bytMessage, Position)
            bytMessage(Position) = GetSourceType : Position += 1
            Position += AddSourceAddress(bytMessage, Position)
            Position = AddByte(bytMessage, Position, MODULE_TYPES.OBDp_OBD_MODULE)
            Position = AddByte(bytMessage, Position, &HFF)
            Position = AddByte(bytMessage, Position, &H6)
            Position = AddByte(bytMessage, Position, Message.OPUS_COMMANDS.GET_MODE_PID_COMMAND)
            Position = AddByte(bytMessage, Position, Mode)
            AddByte(bytMessage, Position, Pid)
            ReDim Preserve bytMessage(0 To Position)

            objSent = New Message(bytMessage, False)

            objReceived = Me.Send(objSent)
        Catch ex As Exception
            Throw ex
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Sends one chunk of a flash image to the general-purpose module. It carries a 24-bit address
    ''' at 14 to 16, the chunk number at 17 and 18, the total chunk count at 19 and 20, and then
    ''' Length data bytes from 21.
    ''' </summary>
    Public Sub WriteFlash(ByVal Data() As Byte, ByVal Length As Byte, ByVal Address As Long, ByVal MessageNum As Integer, ByVal TotMessageNum As Integer)
        Dim bytMessage(200) As Byte
        Dim Position As Integer = 0
        Dim objSent As Message
        Dim objReceived As Message
        Dim i As Integer = 0
        Dim LenP As Integer

        Try
            bytMessage(Position) = GetDestinationType : Position += 1
            Position += AddDestinationAddress(bytMessage, Position)
            bytMessage(Position) = GetSourceType : Position += 1
            Position += AddSourceAddress(bytMessage, Position)
            Position = AddByte(bytMessage, Position, MODULE_TYPES.OBDp_GP_MODULE)
            Position = AddByte(bytMessage, Position, &HFF)
            LenP = Position
            ' The placeholder 11 + Length is narrowed to a Byte, so Length above 244 throws here.
            ' The buffer ending at 200 limits Length to 180 in any case.
            Position = AddByte(bytMessage, Position, 11 + Length)
            Position = AddByte(bytMessage, Position, Message.OPUS_COMMANDS.WRITE_FLASH_COMMAND)
            Position = AddByte(bytMessage, Position, (Address >> 16) And 255)
            Position = AddByte(bytMessage, Position, (Address >> 8) And 255)
            Position = AddByte(bytMessage, Position, (Address And 255))
            Position = AddByte(bytMessage, Position, (MessageNum >> 8) And 255)
            Position = AddByte(bytMessage, Position, (MessageNum And 255))
            Position = AddByte(bytMessage, Position, (TotMessageNum >> 8) And 255)
            Position = AddByte(bytMessage, Position, (TotMessageNum And 255))
            For i = 0 To Length - 1
                Position = AddByte(bytMessage, Position, Data(i))
            Next
            ' Steps back from one past the last data byte. With Length 4, data sits at 21 to 24,
            ' Position goes from 25 to 24, and the length becomes 15, which equals the
            ' placeholder.
            Position -= 1
            bytMessage(LenP) = Position - 9
            ReDim Preserve bytMessage(0 To Position)

            objSent = New Message(bytMessage, False)

            objReceived = Me.Send(objSent)

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Requests Length bytes of flash from the general-purpose module. The length is at 14 and a
    ''' 24-bit address at 15 to 17.
    ''' </summary>
    Public Sub ReadFlash(ByVal Length As Byte, ByVal Address As Long)
        Dim bytMessage(200) As Byte
        Dim Position As Integer = 0
        Dim objSent As Message
        Dim objReceived As Message

        Try
            bytMessage(Position) = GetDestinationType()
            Position += 1
            Position = Position + AddDestinationAddress(bytMessage, Position)
            bytMessage(Position) = GetSourceType
            Position += 1
            Position = Position + AddSourceAddress(bytMessage, Position)
            Position = AddByte(bytMessage, Position, MODULE_TYPES.OBDp_GP_MODULE)
            Position = AddByte(bytMessage, Position, &HFF)
            Dim LenP As Integer = Position
            ' Only a placeholder, and it must still fit a Byte, so Length above 244 throws. It is
            ' overwritten below with 17 − 9 = 8.
            Position = AddByte(bytMessage, Position, 11 + Length)
            Position = AddByte(bytMessage, Position, Message.OPUS_COMMANDS.READ_FLASH_COMMAND)
            Position = AddByte(bytMessage, Position, Length)
            Position = AddByte(bytMessage, Position, (Address >> 16) And 255)
            Position = AddByte(bytMessage, Position, (Address >> 8) And 255)
            AddByte(bytMessage, Position, (Address And 255))
            bytMessage(LenP) = Position - 9
            ReDim Preserve bytMessage(0 To Position)

            objSent = New Message(bytMessage, False)

            objReceived = Me.Send(objSent)

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' GUI module frame with SWITCH_SCREEN_BUF_COMMAND at 13. The placeholder 11 is replaced with
    ''' 13 − 9 = 4.
    ''' </summary>
    Public Sub SwitchScreenBuf()
        Dim bytMessage(200) As Byte
        Dim Position As Integer = 0
        Dim objSent As Message
        Dim objReceived As Message

        Try
            bytMessage(Position) = GetDestinationType()
            Position += 1
            Position = Position + AddDestinationAddress(bytMessage, Position)
            bytMessage(Position) = GetSourceType
            Position += 1
            Position = Position + AddSourceAddress(bytMessage, Position)
            Position = AddByte(bytMessage, Position, MODULE_TYPES.OBDp_GUI_MODULE)
            Position = AddByte(bytMessage, Position, &HFF)
            Dim LenP As Integer = Position
            Position = AddByte(bytMessage, Position, 11)
            AddByte(bytMessage, Position, Message.OPUS_COMMANDS.SWITCH_SCREEN_BUF_COMMAND)
            bytMessage(LenP) = Position - 9
            ReDim Preserve bytMessage(0 To Position)

            objSent = New Message(bytMessage, False)

            objReceived = Me.Send(objSent)

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' The only command that bypasses Send; it goes straight to the channel.
    ''' </summary>
    Public Sub Reboot()
        Try
            m_Channel.Reboot()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' General-purpose module frame with ERASE_FLASH_COMMAND at 13 and one address byte at 14, so
    ''' the placeholder 11 is replaced with 5.
    ''' </summary>
    Public Sub EraseFlash(ByVal Address As Byte)
        Dim bytMessage(200) As Byte
        Dim Position As Integer = 0
        Dim objSent As Message
        Dim objReceived As Message

        Try
            bytMessage(Position) = GetDestinationType()
            Position += 1
            Position = Position + AddDestinationAddress(bytMessage, Position)
            bytMessage(Position) = GetSourceType
            Position += 1
            Position = Position + AddSourceAddress(bytMessage, Position)
            Position = AddByte(bytMessage, Position, MODULE_TYPES.OBDp_GP_MODULE)
            Position = AddByte(bytMessage, Position, &HFF)
            Dim LenP As Integer = Position
            Position = AddByte(bytMessage, Position, 11)
            Position = AddByte(bytMessage, Position, Message.OPUS_COMMANDS.ERASE_FLASH_COMMAND)
            AddByte(bytMessage, Position, Address)
            bytMessage(LenP) = Position - 9
            ReDim Preserve bytMessage(0 To Position)

            objSent = New Message(bytMessage, False)

            objReceived = Me.Send(objSent)

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' General-purpose module frame with READ_LOG_COMMAND at 13 and a 16-bit address big-endian at
    ''' 14 and 15, so the length becomes 6.
    ''' </summary>
    Public Sub ReadLog(ByVal Address As UInt16)
        Dim bytMessage(200) As Byte
        Dim Position As Integer = 0
        Dim objSent As Message
        Dim objReceived As Message

        Try
            bytMessage(Position) = GetDestinationType()
            Position += 1
            Position = Position + AddDestinationAddress(bytMessage, Position)
            bytMessage(Position) = GetSourceType
            Position += 1
            Position = Position + AddSourceAddress(bytMessage, Position)
            Position = AddByte(bytMessage, Position, MODULE_TYPES.OBDp_GP_MODULE)
            Position = AddByte(bytMessage, Position, &HFF)
            Dim LenP As Integer = Position
            Position = AddByte(bytMessage, Position, 11)
            Position = AddByte(bytMessage, Position, Message.OPUS_COMMANDS.READ_LOG_COMMAND)
            Position = AddByte(bytMessage, Position, (Address >> 8) And 255)
            AddByte(bytMessage, Position, Address And 255)
            bytMessage(LenP) = Position - 9
            ReDim Preserve bytMessage(0 To Position)

            objSent = New Message(bytMessage, False)

            objReceived = Me.Send(objSent)

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Module-frame form of the settings read. READ_SETTINGS_COMMAND sits at 13 instead of 10, and
    ''' the caller's ids follow from 14. Its reply is not decoded, unlike the parameterless
    ''' ReadSettings.
    ''' </summary>
    Public Sub ReadSettings(ByVal Settings() As Byte)
        Dim bytMessage(300) As Byte
        Dim Position As Integer = 0
        Dim objSent As Message
        Dim objReceived As Message

        Try
            bytMessage(Position) = GetDestinationType()
            Position += 1
            Position = Position + AddDestinationAddress(bytMessage, Position)
            bytMessage(Position) = GetSourceType
            Position += 1
            Position = Position + AddSourceAddress(bytMessage, Position)
            Position = AddByte(bytMessage, Position, MODULE_TYPES.OBDp_GP_MODULE)
            Position = AddByte(bytMessage, Position, &HFF)
            Dim LenP As Integer = Position
            Position = AddByte(bytMessage, Position, 11)
            Position = AddByte(bytMessage, Position, Message.OPUS_COMMANDS.READ_SETTINGS_COMMAND)
            For Each Byt As Byte In Settings
                Position = AddByte(bytMessage, Position, Byt)
            Next
            ' Same step back as in WriteMem. With an empty array, Position returns to the command
            ' at 13 and the length becomes 4.
            Position -= 1
            bytMessage(LenP) = Position - 9
            ReDim Preserve bytMessage(0 To Position)

            objSent = New Message(bytMessage, False)

            objReceived = Me.Send(objSent)

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Takes whatever raw frame the channel returns, wraps it as a Message with True as the second
    ''' argument instead of the False used for outgoing frames, and returns only its payload.
    ''' </summary>
    Public Function Monitor() As Byte()
        Try
            Dim bytMsg() As Byte
            bytMsg = m_Channel.Monitor
            Dim objMsg As New Message(bytMsg, True)
            Return objMsg.Payload
        Catch ex As Exception
            Throw ex
        End Try

    End Function

#End Region

#Region " UTILITY "

    ''' <summary>
    ''' Code page 1252 maps each character to exactly one byte. The settings code relies on this to
    ''' count name and text lengths and to carry pre-encoded records through strings.
    ''' </summary>
    Private Shared Function StrToByteArray(ByVal str As String) As Byte()
        Dim objEncode As System.Text.Encoding = System.Text.Encoding.GetEncoding(1252)
        Return objEncode.GetBytes(str)
    End Function

    ''' <summary>
    ''' The reverse of StrToByteArray, also one byte per character.
    ''' </summary>
    Private Shared Function ByteArrayToStr(ByVal bty() As Byte) As String
        Dim objEncode As System.Text.Encoding = System.Text.Encoding.GetEncoding(1252)
        Return objEncode.GetString(bty)
    End Function

    ''' <summary>
    ''' All command methods except Reboot and Monitor funnel through here. The channel receives the
    ''' message with a fixed second argument of 0, and its reply becomes the method's result.
    ''' </summary>
    Friend Function Send(ByRef objMessage As Message) As Message
        Try
            Return m_Channel.Send(objMessage, 0)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Stores the channel that every later send, reboot and monitor call uses.
    ''' </summary>
    Sub New(ByRef oChannel As Channel)
        m_Channel = oChannel
    End Sub

End Class
End Namespace
