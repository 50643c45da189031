' Parses and builds framed messages for a serial link. A body holds a one-byte destination type
' and four-byte big-endian address, the same for the source, then a command, status block and
' payload depending on the source type, and a two-byte CRC. The constructor does one of two
' things. It can unwrap a received escaped frame, strip the escapes with RemoveEscapeCharacters
' and verify it with CalcCRC. Or it can read a bare body and compute a CRC for it. ToBytes lays
' the parsed fields back out, and ToEscapedBytes passes that through AddEscapeCharacters to get an
' STX/ETX frame for sending. CalcCRC depends on the lookup table that the constructor fills first.
Namespace PlusOBDCom
Friend Class Message


    ''' <summary>
    ''' Starts True. The constructor clears it when an escaped frame is too short, lacks STX or ETX,
    ''' or fails the CRC check. The unescaped path never clears it.
    ''' </summary>
    Private m_success As Boolean = True
    Private m_lngSourceAddress As Long
    Private m_sourceType As PlusOBDCom.PRODUCT_TYPES
    Private m_lngDestAddress As Long
    Private m_destType As PlusOBDCom.PRODUCT_TYPES
    Private m_ocmdCommand As OPUS_COMMANDS
    ''' <summary>
    ''' Two CRC bytes, high byte first. They are copied from a received frame, or computed by
    ''' CalcCRC for unescaped input, and ToBytes appends them unchanged.
    ''' </summary>
    Private m_bytCRC(1) As Byte
    Private m_bytStatusBlockLength As Byte
    Private m_bytStatusBlock() As Byte
    ''' <summary>
    ''' Holds the id ii * 10 + jj for each set bit jj of status byte ii, keyed by the id's decimal
    ''' string; each (ii, jj) pair is visited once, so keys cannot collide.
    ''' </summary>
    Private m_colStatusFlags As New Collection
    Private m_bytPayload() As Byte
    Private m_hshPayload As New Hashtable

    ' Leak test states
    Public Const LEAK_TEST_PENDING As Integer = 0
    Public Const LEAK_TEST_GOOD As Integer = 1
    Public Const LEAK_TEST_BAD As Integer = 2

    Public Const HC_PENDING As Integer = 0
    Public Const HC_GOOD As Integer = 1
    Public Const HC_BAD As Integer = 2

    Public Const BUSY As Integer = 0
    Public Const IN_PROGRESS As Integer = 1
    Public Const FINISHED As Integer = 2
    Public Const FAILED As Integer = 3

    Public Const UNDEFINED_CALLER As Integer = 0
    Public Const USERAPP_CALLER As Integer = 1
    Public Const PC_CALLER As Integer = 2
    Public Const AUTOMATIC_CALLER As Integer = 3

    ''' <summary>
    ''' Frame delimiters: the constructor expects them at both ends of an escaped input and
    ''' AddEscapeCharacters writes them around the body.
    ''' </summary>
    Public Const STX As Integer = 2
    Public Const ETX As Integer = 3
    ''' <summary>
    ''' 256-entry lookup for CalcCRC, assigned at the start of the constructor because both
    ''' constructor paths call CalcCRC.
    ''' </summary>
    Private CRC16_table As Integer()


    ''' <summary>
    ''' With Escaped=True the input is a whole received frame (STX, escaped body ending in its CRC,
    ''' ETX) and is checked before fields are read. With Escaped=False it is a bare body with no
    ''' delimiters and no CRC; fields are read without checks and the CRC is computed from it.
    ''' </summary>
    Sub New(ByVal bytInput As Byte(), ByVal Escaped As Boolean)
        ' Create CRC16 table values
        CRC16_table = New Integer() {&H0&, &HA001&, &HE003&, &H4002&, &H6007&, &HC006&, &H8004&, &H2005&, &HC00E&, &H600F&, &H200D&, &H800C&, &HA009&, &H8&, &H400A&, &HE00B&,
        &H201D&, &H801C&, &HC01E&, &H601F&, &H401A&, &HE01B&, &HA019&, &H18&, &HE013&, &H4012&, &H10&, &HA011&, &H8014&, &H2015&, &H6017&, &HC016&,
        &H403A&, &HE03B&, &HA039&, &H38&, &H203D&, &H803C&, &HC03E&, &H603F&, &H8034&, &H2035&, &H6037&, &HC036&, &HE033&, &H4032&, &H30&, &HA031&,
        &H6027&, &HC026&, &H8024&, &H2025&, &H20&, &HA021&, &HE023&, &H4022&, &HA029&, &H28&, &H402A&, &HE02B&, &HC02E&, &H602F&, &H202D&, &H802C&,
        &H8074&, &H2075&, &H6077&, &HC076&, &HE073&, &H4072&, &H70&, &HA071&, &H407A&, &HE07B&, &HA079&, &H78&, &H207D&, &H807C&, &HC07E&, &H607F&,
        &HA069&, &H68&, &H406A&, &HE06B&, &HC06E&, &H606F&, &H206D&, &H806C&, &H6067&, &HC066&, &H8064&, &H2065&, &H60&, &HA061&, &HE063&, &H4062&,
        &HC04E&, &H604F&, &H204D&, &H804C&, &HA049&, &H48&, &H404A&, &HE04B&, &H40&, &HA041&, &HE043&, &H4042&, &H6047&, &HC046&, &H8044&, &H2045&,
        &HE053&, &H4052&, &H50&, &HA051&, &H8054&, &H2055&, &H6057&, &HC056&, &H205D&, &H805C&, &HC05E&, &H605F&, &H405A&, &HE05B&, &HA059&, &H58&,
        &HA0E9&, &HE8&, &H40EA&, &HE0EB&, &HC0EE&, &H60EF&, &H20ED&, &H80EC&, &H60E7&, &HC0E6&, &H80E4&, &H20E5&, &HE0&, &HA0E1&, &HE0E3&, &H40E2&,
        &H80F4&, &H20F5&, &H60F7&, &HC0F6&, &HE0F3&, &H40F2&, &HF0&, &HA0F1&, &H40FA&, &HE0FB&, &HA0F9&, &HF8&, &H20FD&, &H80FC&, &HC0FE&, &H60FF&,
        &HE0D3&, &H40D2&, &HD0&, &HA0D1&, &H80D4&, &H20D5&, &H60D7&, &HC0D6&, &H20DD&, &H80DC&, &HC0DE&, &H60DF&, &H40DA&, &HE0DB&, &HA0D9&, &HD8&,
        &HC0CE&, &H60CF&, &H20CD&, &H80CC&, &HA0C9&, &HC8&, &H40CA&, &HE0CB&, &HC0&, &HA0C1&, &HE0C3&, &H40C2&, &H60C7&, &HC0C6&, &H80C4&, &H20C5&,
        &H209D&, &H809C&, &HC09E&, &H609F&, &H409A&, &HE09B&, &HA099&, &H98&, &HE093&, &H4092&, &H90&, &HA091&, &H8094&, &H2095&, &H6097&, &HC096&,
        &H80&, &HA081&, &HE083&, &H4082&, &H6087&, &HC086&, &H8084&, &H2085&, &HC08E&, &H608F&, &H208D&, &H808C&, &HA089&, &H88&, &H408A&, &HE08B&,
        &H60A7&, &HC0A6&, &H80A4&, &H20A5&, &HA0&, &HA0A1&, &HE0A3&, &H40A2&, &HA0A9&, &HA8&, &H40AA&, &HE0AB&, &HC0AE&, &H60AF&, &H20AD&, &H80AC&,
        &H40BA&, &HE0BB&, &HA0B9&, &HB8&, &H20BD&, &H80BC&, &HC0BE&, &H60BF&, &H80B4&, &H20B5&, &H60B7&, &HC0B6&, &HE0B3&, &H40B2&, &HB0&, &HA0B1&}
        Dim ii As Integer ' counter variable
        Dim jj As Integer ' counter variable
        Dim lngIndex As Integer ' counter variable

        Dim tempBytCRC As Byte()

        ' starta index-räknare för payload läsning
        lngIndex = 5
        If Escaped = True Then
            ' Inputs under 11 bytes, counted before unescaping, return at once with Success False
            ' and no fields set.
            If bytInput.Length < 11 Then
                m_success = False
                Exit Sub
            End If

            ' Kontrollera att meddelandet startar med STX ans slutat med ETX
            If Not bytInput(0) = STX Or _
            Not bytInput(bytInput.GetUpperBound(0)) = ETX Then
                ' A missing delimiter only marks the message failed; parsing still continues, so
                ' fields can be filled while Success is False.
                m_success = False
            End If

            ' Ta bort ESC-tecken
            bytInput = RemoveEscapeCharacters(bytInput)

            ' Beräkna CRC (OK om 0)
            tempBytCRC = CalcCRC(bytInput)
            ' A CRC taken over the message including its trailing CRC bytes is 0,0 when the
            ' message is intact. Otherwise no field is read and Success is False.
            If tempBytCRC(0) = 0 And tempBytCRC(1) = 0 Then
                ' Läs mottagaradress från byte 0-4
                m_destType = bytInput(0)
                ' Big-endian: bytes 01 02 03 04 give &H01020304 (16909060). The Long multipliers
                ' keep the products out of Integer range.
                m_lngDestAddress = bytInput(1) * 16777216L + bytInput(2) * 65536L + bytInput(3) * 256L + bytInput(4)

                ' Läs avsändaradress från byte 5-9
                m_sourceType = bytInput(5)
                m_lngSourceAddress = bytInput(6) * 16777216L + bytInput(7) * 65536L + bytInput(8) * 256L + bytInput(9)

                ' Läs kommandot (byte 10) om källan är OPUS
                Dim i As Integer = 10
                ' Here only OPUS400 sources have a command byte and status block read; for any
                ' other source i stays 10, so the payload starts at byte 10.
                If m_sourceType = PlusOBDCom.PRODUCT_TYPES.PRODUCT_TYPE_OPUS400 Then

                    ' Läs kommandot (byte 10)
                    m_ocmdCommand = bytInput(i)
                    i += 1

                    m_bytStatusBlockLength = bytInput(i)
                    i += 1

                    ' ReDim to upper bound N makes N+1 elements, one more than the loop fills;
                    ' ToBytes copies only the first N.
                    ReDim Preserve m_bytStatusBlock(m_bytStatusBlockLength)
                    For ii = 0 To m_bytStatusBlockLength - 1
                        m_bytStatusBlock(ii) = bytInput(i)
                        i += 1

                        ' Gå igenom varje bit
                        For jj = 0 To 7

                            ' Om biten är satt, lägg till ett id i samlingen
                            If (m_bytStatusBlock(ii) And (2 ^ jj)) > 0 Then
                                ' Ids step by 10 per status byte, e.g. status byte 1 = &H05 has
                                ' bits 0 and 2 set and adds ids 10 and 12.
                                Dim intId As Integer = ii * 10 + jj
                                m_colStatusFlags.Add(intId, CStr(intId))
                            End If
                        Next
                    Next
                End If

                ' Hämta payload
                ReDim m_bytPayload(bytInput.Length - i - 1 - 2)
                ' The payload is what lies between the status block and the two CRC bytes. With 20
                ' unescaped bytes, a status length of 2 and i = 14, it is 20 - 14 - 2 = 4 bytes at
                ' positions 14 to 17. When nothing is left, the ReDim to upper bound -1 gives an
                ' empty array and the copy is skipped.
                If m_bytPayload.Length > 0 Then
                    System.Array.Copy(bytInput, i, m_bytPayload, 0, bytInput.Length - i - 2)
                End If
                ' The received CRC is kept so that ToBytes reproduces the body as it arrived.
                System.Array.Copy(bytInput, (bytInput.Length - 2), m_bytCRC, 0, 2) ' Läs CRC'n
            Else
                m_success = False
            End If
        Else
            ' Läs mottagaradress från byte 0-4
            m_destType = bytInput(0)
            ' This path runs no length, delimiter or CRC check, so Success stays True. An input
            ' shorter than the fields read raises an index error.
            m_lngDestAddress = bytInput(1) * 16777216L + bytInput(2) * 65536L + bytInput(3) * 256L + bytInput(4)

            ' Läs avsändaradress från byte 5-9
            m_sourceType = bytInput(5)
            m_lngSourceAddress = bytInput(6) * 16777216L + bytInput(7) * 65536L + bytInput(8) * 256L + bytInput(9)

            ' Läs kommandot (byte 10)
            m_ocmdCommand = bytInput(10)
            lngIndex = 11

            ' Läs statusblocket (från byte 11) om källan är OPUS
            If m_sourceType = PlusOBDCom.PRODUCT_TYPES.PRODUCT_TYPE_OPUS400 Then
                m_bytStatusBlockLength = bytInput(lngIndex)
                lngIndex += 1

                ReDim Preserve m_bytStatusBlock(m_bytStatusBlockLength)
                For ii = 0 To m_bytStatusBlockLength - 1
                    m_bytStatusBlock(ii) = bytInput(lngIndex)
                    lngIndex += 1

                    ' Gå igenom varje bit
                    For jj = 0 To 7

                        ' Om biten är satt, lägg till ett id i samlingen
                        If (m_bytStatusBlock(ii) And (2 ^ jj)) > 0 Then
                            Dim intId As Integer = ii * 10 + jj
                            m_colStatusFlags.Add(intId, CStr(intId))
                        End If
                    Next
                Next
            End If

            ' Hämta nyttodata
            ReDim m_bytPayload(bytInput.Length - lngIndex - 1)
            ' No CRC is stripped here, so the payload runs to the last input byte. The CRC is then
            ' computed over the whole input for ToBytes to append.
            If m_bytPayload.Length > 0 Then
                System.Array.Copy(bytInput, lngIndex, m_bytPayload, 0, bytInput.Length - lngIndex)
            End If

            ' Hämta CRC
            m_bytCRC = CalcCRC(bytInput)

        End If

    End Sub


    ''' <summary>
    ''' Drops the leading STX and trailing ETX and replaces each ESC + byte pair with that byte XOR
    ''' &amp;H80. escapeIndexOffset counts the ESC bytes seen, so reading runs that many positions
    ''' ahead of writing. Example: STX, A, ESC, &amp;H82, B, ETX gives A, &amp;H02, B.
    ''' </summary>
    Private Function RemoveEscapeCharacters(ByVal bytIn As Byte()) As Byte()


        ' Ta bort ESC-tecken
        Dim escapeIndexOffset As Integer
        ' Sized at input length minus one and trimmed after the loop.
        Dim bytUnescaped As Byte() = New Byte(bytIn.Length - 2) {}
        Dim indexOffset As Integer = 1

        ' Stops before the ETX, whose position relative to the output index moves one closer for
        ' every skipped ESC.
        Do While indexOffset < bytIn.Length - 1 - escapeIndexOffset
            ' Ta reda på om nästa byte är ett ESC-tecken
            If bytIn(indexOffset + escapeIndexOffset) = Channel.ESC Then
                escapeIndexOffset += 1
                bytUnescaped(indexOffset - 1) = bytIn(indexOffset + escapeIndexOffset) Xor &H80
            Else
                bytUnescaped(indexOffset - 1) = bytIn(indexOffset + escapeIndexOffset)
            End If
            indexOffset += 1
        Loop
        ' Final length is input length - 2 (STX and ETX) - number of ESC bytes, so 6 input bytes
        ' with one ESC leave 3.
        ReDim Preserve bytUnescaped(bytUnescaped.Length - 2 - escapeIndexOffset)
        Return bytUnescaped

    End Function

    ''' <summary>
    ''' Returnerar om kommandot utfördes med framgång.
    ''' </summary>
    Public ReadOnly Property Success() As Boolean
        Get
            Return m_success
        End Get
    End Property

    ''' <summary>
    ''' Empty unless the message came from an OPUS400 source whose status block had set bits.
    ''' </summary>
    Public ReadOnly Property Status As Collection
        Get
            Return m_colStatusFlags
        End Get
    End Property

    Public ReadOnly Property DestinationAddress As Long
        Get
            Return m_lngDestAddress
        End Get
    End Property
    Public ReadOnly Property SourceAddress As Long
        Get
            Return m_lngSourceAddress
        End Get
    End Property

    ''' <summary>
    ''' Returnerar resultat. Tillgänglig efter ett lyddande kommando eller om Message skapade från inkommande ström.
    ''' </summary>
    Public ReadOnly Property Results() As Hashtable
        Get
            Return m_hshPayload
        End Get
    End Property

    ''' <summary>
    ''' Returnerar payload.
    ''' </summary>
    Public ReadOnly Property Payload() As Byte()
        Get
            Return m_bytPayload
        End Get
    End Property

    ''' <summary>
    ''' Returnerar kommandot i bytes.
    ''' </summary>
    Public Function ToBytes() As Byte()
        ' 501-byte working buffer, trimmed to the written length at the end; the laid-out message
        ' must fit in it.
        Dim bytMessage As Byte() = New Byte(500) {}
        Dim intIndex As Integer = 0

        bytMessage(intIndex) = m_destType
        intIndex += 1
        ' The reverse of the constructor's decoding: &H01020304 is written as 01 02 03 04.
        bytMessage(intIndex) = (m_lngDestAddress And &HFF000000) >> 24
        intIndex += 1
        bytMessage(intIndex) = (m_lngDestAddress And &HFF0000) >> 16
        intIndex += 1
        bytMessage(intIndex) = (m_lngDestAddress And &HFF00) >> 8
        intIndex += 1
        bytMessage(intIndex) = (m_lngDestAddress And &HFF)
        intIndex += 1

        bytMessage(intIndex) = m_sourceType
        intIndex += 1
        bytMessage(intIndex) = (m_lngSourceAddress And &HFF000000) >> 24
        intIndex += 1
        bytMessage(intIndex) = (m_lngSourceAddress And &HFF0000) >> 16
        intIndex += 1
        bytMessage(intIndex) = (m_lngSourceAddress And &HFF00) >> 8
        intIndex += 1
        bytMessage(intIndex) = (m_lngSourceAddress And &HFF)
        intIndex += 1

        ' The command is written at byte 10 for every source type.
        bytMessage(intIndex) = m_ocmdCommand
        intIndex += 1

        ' Exactly the length byte's count of status bytes is copied, so the extra slot from the
        ' constructor's ReDim is left out.
        If m_sourceType = PlusOBDCom.PRODUCT_TYPES.PRODUCT_TYPE_OPUS400 Then
            bytMessage(intIndex) = m_bytStatusBlockLength
            intIndex += 1
            Array.Copy(m_bytStatusBlock, 0, bytMessage, intIndex, m_bytStatusBlockLength)
            intIndex += m_bytStatusBlockLength
        End If

        Array.Copy(m_bytPayload, 0, bytMessage, intIndex, m_bytPayload.Length)
        intIndex += m_bytPayload.Length

        ' CRC goes last, high byte first, as CalcCRC returns it.
        Array.Copy(m_bytCRC, 0, bytMessage, intIndex, 2)
        intIndex += 2

        ' Trims to the bytes written: 11 header bytes, the optional status length and block, the
        ' payload and 2 CRC bytes.
        ReDim Preserve bytMessage(intIndex - 1)

        Return bytMessage


    End Function


    ''' <summary>
    ''' Returnerar kommandot i bytes med ESC-tecken.
    ''' </summary>
    Public Function ToEscapedBytes() As Byte()
        ' The result is STX, the escaped body, ETX: the form the constructor accepts with
        ' Escaped=True.
        Dim bytDataToOpus As Byte() = ToBytes()

        ' Add escapecharacters and control bytes
        bytDataToOpus = AddEscapeCharacters(bytDataToOpus)

        Return bytDataToOpus

    End Function

    ''' <summary>
    ''' Wraps bytIn in STX and ETX and replaces each STX, ETX or Channel.ESC byte by Channel.ESC
    ''' plus a code. STX becomes ESC &amp;H82 and ETX becomes ESC &amp;H83, which
    ''' RemoveEscapeCharacters turns back into &amp;H02 and &amp;H03 by XOR &amp;H80.
    ''' </summary>
    Private Function AddEscapeCharacters(ByVal bytIn As Byte()) As Byte()
        ' Both arrays start two bytes longer than the message to make room for STX and ETX; each
        ' escape grows bytEscaped by one more.
        ReDim Preserve bytIn(bytIn.Length + 1)
        Dim bytEscaped As Byte() = New Byte(bytIn.GetUpperBound(0)) {}
        Dim escapeIndexOffset As Integer
        bytEscaped(0) = STX ' safe to assume if not specified (checksum will fail)

        ' Output position is input index + 1 (after the STX) + escapes written so far.
        For indexOffset As Integer = 0 To bytIn.Length - 2
            Select Case bytIn(indexOffset)
                Case STX
                    ReDim Preserve bytEscaped(bytEscaped.Length)
                    bytEscaped(indexOffset + escapeIndexOffset + 1) = Channel.ESC
                    escapeIndexOffset += 1
                    bytEscaped(indexOffset + escapeIndexOffset + 1) = &H82
                Case ETX
                    ReDim Preserve bytEscaped(bytEscaped.Length)
                    bytEscaped(indexOffset + escapeIndexOffset + 1) = Channel.ESC
                    escapeIndexOffset += 1
                    bytEscaped(indexOffset + escapeIndexOffset + 1) = &H83
                Case Channel.ESC
                    ReDim Preserve bytEscaped(bytEscaped.Length)
                    bytEscaped(indexOffset + escapeIndexOffset + 1) = Channel.ESC
                    escapeIndexOffset += 1
                    bytEscaped(indexOffset + escapeIndexOffset + 1) = &H9B
                Case Else
                    bytEscaped(indexOffset + escapeIndexOffset + 1) = bytIn(indexOffset)
            End Select
        Next
        ' Assigned after the loop so the ETX takes the final slot of the grown array.
        bytEscaped(bytEscaped.Length - 1) = ETX ' safe to assume if not specified (checksum will fail)
        Return bytEscaped
    End Function

    ''' <summary>
    ''' Command codes carried at body byte 10. Some values repeat: WRITE_FLASH_COMMAND and
    ''' SET_HC_LAMBDA_COMMAND are both 17, READ_FLASH_COMMAND and GET_ERROR_COMMAND both 18, and
    ''' likewise 20, 21, 26, 35 and 39. So a received byte can match more than one name, and
    ''' comparisons work only by value. Every value fits in the single byte ToBytes writes.
    ''' </summary>
    Friend Enum OPUS_COMMANDS
        ANALYSER_CONFIG_COMMAND = 0
        STATUS_COMMAND = 1
        GAS_DATA_COMMAND = 2
        PAUSE_COMMAND = 3
        CALIBRATION_DAYS_COMMAND = 4
        ZERO_CALIBRATION_COMMAND = 5
        START_HC_TEST_COMMAND = 6
        GET_HC_TEST_RESULT_COMMAND = 7
        START_LEAK_TEST_COMMAND = 8
        GET_LEAK_TEST_RESULT_COMMAND = 9
        ' Sub-commands of SET_SETUP_PARAM_COMMAND, numbered as SET_SETUP_PARAM_COMMAND below.
        _SP_LOCK_SETTING = 10
        _SP_LOCKING_CODE = 11
        GET_UNLOCK_CODE_COMMAND = 13
        FLASH_COMMAND = 14
        TTL_COMMAND = 15
        SETUP_RPM_COMMAND = 16
        SET_HC_LAMBDA_COMMAND = 17
        GET_ERROR_COMMAND = 18
        CALIBRATE_COMMAND = 19
        INSTALL_NEW_O2_COMMAND = 20
        INSTALL_NEW_NOX_COMMAND = 21
        READ_PEF_FACTOR_COMMAND = 22
        GET_PRESSURE_COMMAND = 23
        GET_O2_VOLTAGE_COMMAND = 24
        CALIBRATION_DATA_COMMAND = 25
        CALIBRATION_STAGE1_COMMAND = 26
        CALIBRATION_ABORT_STAGE1_COMMAND = 27
        PRINT_COMMAND = 29
        SET_DISPLAY_LED_COMMAND = 30
        GET_HILO_AVALABILITY_COMMAND = 32
        GET_HILO_DATA_COMMAND = 33
        GET_HILO_TIME_DATE_COMMAND = 34
        GET_VEHICLE_DATA_COMMAND = 35
        OLD_GAS_DATA_COMMAND = 36
        GET_TEST_COMMAND = 37
        GET_VEHICLE_DATA_DEFINES_COMMAND = 38
        ERASE_TEST_COMMAND = 39
        GET_LATEST_TEST_POSITION_COMMAND = 40
        GET_MEASURING_CONFIG = 41
        RPM_IT_COMMAND = 51
        SWITCH_MODE_COMMAND = 127
        ZERO_SMOKE_COMMAND = 129
        SMOKE_DATA_COMMAND = 130
        PREPARE_FOR_ACC_COMMAND = 131
        START_SAMPLING_COMMAND = 132
        STOP_SAMPLING_COMMAND = 133
        GET_ACC_RESULT_COMMAND = 134
        START_HALF_INTENSITY_COMMAND = 135
        HALF_INTENSITY_RESULT_COMMAND = 136
        SMOKE_FILTER_SELECTION_COMMAND = 137
        SET_SMOKE_CALIBRATION_COMMAND = 138
        READ_SMOKE_CALIBRATION_COMMAND = 139
        SMOKE_FAN_COMMAND = 140
        CONFIG_SMOKE_FILTER = 141
        START_FILTER_TEST = 142
        GET_FILTER_TEST_RESULT = 143
        OLD_SMOKE_DATA_COMMAND = 148
        GET_ACC_AVALABILITY_COMMAND = 144
        GET_OLD_TYPE_ACCELERATION_RESULT = 145
        GET_ACC_TIME_DATE_COMMAND = 146
        GET_ACC_VEHICLE_DATA_COMMAND = 147
        GET_APPROVED_RESULT = 149
        SEND_TEST = 243
        SET_SETTINGS_COMMAND = 244
        READ_SETTINGS_COMMAND = 245
        SET_SETUP_PARAM_COMMAND = 246
        CONFIGURE_RPM_CARDS_COMMAND = 248
        READ_CLOCK_COMMAND = 249
        SET_CLOCK_COMMAND = 250
        RAM_SETUP_COMMAND = 251
        ' Module commands, numbered as the device's OBDp commands (Form1.OBDPMessage.OBDPCommands).
        WRITE_FLASH_COMMAND = 17
        READ_FLASH_COMMAND = 18
        SWITCH_SCREEN_BUF_COMMAND = 20
        ERASE_FLASH_COMMAND = 21
        READ_LOG_COMMAND = 26 ' No number is known; 26 is free in the GP range of OBDPCommands.
        GET_MODE_PID_COMMAND = 35
        READ_DEBUG_COMMAND = 39

    End Enum
    ''' <summary>
    ''' These codes overlap OPUS_COMMANDS values (GET_UNLOCK_CODE_SUB_CMD and
    ''' GET_UNLOCK_CODE_COMMAND are both 13), so which list a byte belongs to depends on its
    ''' position in the message.
    ''' </summary>
    Friend Enum SET_SETUP_PARAM_COMMAND
        SET_SERIAL_SUB_CMD = 1
        GET_SERIAL_SUB_CMD = 2
        READ_EE_PAGE_SUB_CMD = 3
        ERASE_EE_BLOCK_SUB_CMD = 4
        INIT_EEPROM_SUB_CMD = 5
        READ_BT_SUB_CMD = 6
        SET_BT_SUB_CMD = 7
        SET_SHOP_INFO_SUB_CMD = 8
        SET_STRING_INFO_SUB_CMD = 9
        LOCK_SETTINGS_SUB_CMD = 10
        UNLOCK_SETTINGS_SUB_CMD = 11
        GET_UNLOCK_CODE_SUB_CMD = 13
        GET_DS_PTR_SUB_CMD = 14
        SET_DS_PTR_SUB_CMD = 15
    End Enum

    ''* @brief This function calculates the checksum of given data array.
    ''* @param Reference to message data bytes.
    Public Function CalcCRC(ByVal bytes As Byte()) As Byte()
        ' Table-driven 16-bit CRC starting from 0. Each input byte is XORed with the high byte of
        ' the running value to select a table entry, which is XORed with the value shifted left by
        ' 8. The UInt16 shift discards bits moved past 16.
        Dim crc As UInt16 = 0
        For i As Integer = 0 To bytes.GetUpperBound(0)
            crc = (crc << 8) Xor CRC16_table(((crc >> 8) Xor bytes(i)) And 255)
        Next
        Dim newCRC() As Byte = New Byte(1) {}
        ' High byte first: the order in which ToBytes appends the CRC and the constructor's
        ' escaped path reads it back.
        newCRC(0) = CType(crc >> 8, Byte)
        newCRC(1) = CType(crc And 255, Byte)
        Return newCRC
    End Function

End Class
End Namespace
