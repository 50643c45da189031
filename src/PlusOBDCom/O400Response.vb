#Region " Usings "

Imports System.Collections.Generic
Imports System.Text

#End Region

Namespace PlusOBDCom
''' <summary>
''' Base class.
''' - Status code parsing.
''' - CRC check.
''' - data validity checking.
''' - status block handling.
''' - test id checking
''' - test type checking
''' </summary>
''' <remarks></remarks>
Public MustInherit Class TestData
    ''' Member variable to hold the value of the TestType property.
    Protected m_TestDataType As O400TestDataTypes
    ''' Member variable to hold the value of the TestId property.
    Protected m_TestDataId As Integer
    ''' Member variable to hold the time stamp of the data.
    Protected m_TestDataDateTime As DateTime

    ''' Data length
    ''' Testdata should be 500 bytes but the maximum vehicle data 
    ''' can contain 21*7 bytes that can change the data length.
    Protected m_TestDataLength As Integer

    ''' Data: 500 test data + 21*vehicle data items
    Protected m_TestDataArray(500) As Byte

    ''' Member variable to hold the value of the StatusList property.
    Protected m_StatusBlock As StatusBlock

    ''' Member variable to hold the value of the DataValid property.
    Protected m_DataValid As O400TestDataValidity

    ''' Member variable to hold the value of the CRCOK property.
    Protected m_CRCOK As Boolean

    ''' Start of text constant.
    Protected Const STX As Integer = 2

    ''' End of text constant.
    Protected Const ETX As Integer = 3

    ''' Escape character constant.
    Protected Const ESC As Integer = 27

    ''' <summary>
    ''' Converts the number value from unsigned to signed using same approach
    ''' as .Net SerialPort class uses for bytes.
    ''' </summary>
    ''' <param name="lUnsignedInt"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function nSigned(ByVal lUnsignedInt As Long) As Integer
        If lUnsignedInt > Short.MaxValue Then
            ' Reads a 16-bit value as two's complement: 32768..65535 map to -32768..-1, e.g. 65535
            ' gives -1 and 40000 gives -25536. Input is expected in 0..65535.
            Return CInt((lUnsignedInt - &H10000%))
        End If
        Return CInt(lUnsignedInt)
    End Function

    ''' <summary>
    ''' Calculates cyclic redundancy check.
    ''' </summary>
    ''' <param name="bytes"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function CalcCRC(ByVal bytes() As Byte) As Byte()
        Dim CRCbites As UInt16
        For idx = 0 To bytes.GetUpperBound(0)
            ' Table-driven CRC-16, high byte first: the top byte of the running value XOR the next
            ' input byte picks one of 256 table entries, and the low byte moves up. The mask keeps
            ' the index in 0..255. The running value starts at 0 and gets no final XOR.
            CRCbites = (CRCbites << 8) Xor CRC16_table((CRCbites >> 8 Xor bytes(idx)) And &HFF)
        Next
        ' The checksum is returned high byte first, e.g. &H1234 gives {&H12, &H34}. An empty array
        ' gives {0, 0}.
        Return New Byte() {CRCbites >> 8, CRCbites And &HFF}
    End Function

    ''' <summary>
    ''' Byte array to String conversion
    ''' </summary>
    ''' <param name="bty"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Shared Function ByteArrayToStr(ByVal bty() As Byte) As String
        ' Code page 1252 is single-byte, so each byte becomes one character and the string length
        ' equals the array length.
        Dim encoding As Encoding = Encoding.GetEncoding(1252)
        Return encoding.GetString(bty)
    End Function

    ''' <summary>
    '''  CRC-16 calculation table
    ''' </summary>
    ''' <remarks></remarks>
    Private CRC16_table As Integer() = { _
        &H0, &HA001, &HE003, &H4002, &H6007, &HC006, &H8004, &H2005, _
        &HC00E, &H600F, &H200D, &H800C, &HA009, &H8, &H400A, &HE00B, _
        &H201D, &H801C, &HC01E, &H601F, &H401A, &HE01B, &HA019, &H18, _
        &HE013, &H4012, &H10, &HA011, &H8014, &H2015, &H6017, &HC016, _
        &H403A, &HE03B, &HA039, &H38, &H203D, &H803C, &HC03E, &H603F, _
        &H8034, &H2035, &H6037, &HC036, &HE033, &H4032, &H30, &HA031, _
        &H6027, &HC026, &H8024, &H2025, &H20, &HA021, &HE023, &H4022, _
        &HA029, &H28, &H402A, &HE02B, &HC02E, &H602F, &H202D, &H802C, _
        &H8074, &H2075, &H6077, &HC076, &HE073, &H4072, &H70, &HA071, _
        &H407A, &HE07B, &HA079, &H78, &H207D, &H807C, &HC07E, &H607F, _
        &HA069, &H68, &H406A, &HE06B, &HC06E, &H606F, &H206D, &H806C, _
        &H6067, &HC066, &H8064, &H2065, &H60, &HA061, &HE063, &H4062, _
        &HC04E, &H604F, &H204D, &H804C, &HA049, &H48, &H404A, &HE04B, _
        &H40, &HA041, &HE043, &H4042, &H6047, &HC046, &H8044, &H2045, _
        &HE053, &H4052, &H50, &HA051, &H8054, &H2055, &H6057, &HC056, _
        &H205D, &H805C, &HC05E, &H605F, &H405A, &HE05B, &HA059, &H58, _
        &HA0E9, &HE8, &H40EA, &HE0EB, &HC0EE, &H60EF, &H20ED, &H80EC, _
        &H60E7, &HC0E6, &H80E4, &H20E5, &HE0, &HA0E1, &HE0E3, &H40E2, _
        &H80F4, &H20F5, &H60F7, &HC0F6, &HE0F3, &H40F2, &HF0, &HA0F1, _
        &H40FA, &HE0FB, &HA0F9, &HF8, &H20FD, &H80FC, &HC0FE, &H60FF, _
        &HE0D3, &H40D2, &HD0, &HA0D1, &H80D4, &H20D5, &H60D7, &HC0D6, _
        &H20DD, &H80DC, &HC0DE, &H60DF, &H40DA, &HE0DB, &HA0D9, &HD8, _
        &HC0CE, &H60CF, &H20CD, &H80CC, &HA0C9, &HC8, &H40CA, &HE0CB, _
        &HC0, &HA0C1, &HE0C3, &H40C2, &H60C7, &HC0C6, &H80C4, &H20C5, _
        &H209D, &H809C, &HC09E, &H609F, &H409A, &HE09B, &HA099, &H98, _
        &HE093, &H4092, &H90, &HA091, &H8094, &H2095, &H6097, &HC096, _
        &H80, &HA081, &HE083, &H4082, &H6087, &HC086, &H8084, &H2085, _
        &HC08E, &H608F, &H208D, &H808C, &HA089, &H88, &H408A, &HE08B, _
        &H60A7, &HC0A6, &H80A4, &H20A5, &HA0, &HA0A1, &HE0A3, &H40A2, _
        &HA0A9, &HA8, &H40AA, &HE0AB, &HC0AE, &H60AF, &H20AD, &H80AC, _
        &H40BA, &HE0BB, &HA0B9, &HB8, &H20BD, &H80BC, &HC0BE, &H60BF, _
        &H80B4, &H20B5, &H60B7, &HC0B6, &HE0B3, &H40B2, &HB0, &HA0B1}

    ''' <summary>
    ''' Gets status flags from the test          
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>Ability to view warning flags of the test.</remarks>
    Public Function GetStatusFlags() As StatusBlock
        Return m_StatusBlock
    End Function

    ''' <summary>
    ''' Gets type of the test          
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>Ability to check test type.</remarks>
    Public Function GetTestType() As O400TestDataTypes
        Return m_TestDataType
    End Function

    ''' <summary>
    ''' Gets identifier of the test      
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>Ability to check test id.</remarks>
    Public Function GetTestId() As Integer
        Return m_TestDataId
    End Function


    ''' <summary>
    ''' Gets time stamp of the data
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>The time stamp is in the device time.</remarks>
    Public Function GetTestDateTime() As DateTime
        Return m_TestDataDateTime
    End Function

    ''' <summary>
    ''' Check validity of the test     
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>Ability to check the valility of the results.</remarks>
    Public Function CheckValidity() As O400TestDataValidity
        Return m_DataValid
    End Function

    ''' <summary>
    ''' Indicates whether the calculated
    ''' cyclic redundancy check of the test data
    ''' matches with the received checksum.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>If this is false communication to the device can not be reliable any more.</remarks>
    Public Function CheckCRC() As Boolean
        Return m_CRCOK
    End Function

End Class
''' <summary>
''' LAMBDA – Oil temperature – vehicle data.
''' </summary>
''' <remarks></remarks>
Public Class TempTestData
    Inherits TestData

    ''' <summary>
    ''' Index of the next byte to read in a valid frame; it starts after the test type, on the
    ''' test's time stamp.
    ''' </summary>
    Protected m_DataIndex As Integer

    ''' <summary>
    ''' Every position is taken from the frame itself, so InData must hold the whole frame: header,
    ''' status block, validity byte and the two trailing bytes.
    ''' </summary>
    Public Sub New(ByVal InData() As Byte)
        ' The status block starts at byte 11, and InData(11) holds its length. Data begins after
        ' the length byte and that many bytes, e.g. a length of 4 puts the validity byte at 16.
        Dim RawDataStart As Integer = 11
        ' get status flag block
        m_StatusBlock = New StatusBlock(InData, RawDataStart)
        ' sum offset and receive length
        RawDataStart += InData(RawDataStart) + 1

        ' copy byte array 
        Dim copyLength As Integer = InData.Length - RawDataStart - 2
        ' copyLength leaves out the last two bytes of the frame. If the frame ends less than two
        ' bytes after the validity byte, copyLength is negative and Array.Copy throws. The buffer
        ' only grows here. Shrinking happens at the trim below.
        If copyLength > m_TestDataArray.Length Then
            ReDim m_TestDataArray(copyLength - 1)
        End If
        Array.Copy(InData, RawDataStart, m_TestDataArray, 0, copyLength)
        ' Only DS_V_OK frames get the CRC check, test id and type. Any other validity byte is
        ' stored as it is, and id, type and the CRC flag keep their defaults of 0 and False.
        If InData(RawDataStart) = O400TestDataValidity.DS_V_OK Then
            m_DataValid = O400TestDataValidity.DS_V_OK

            ' from end of header to CRC
            RawDataStart += 1
            ' Trims the 501-byte buffer to exactly the copied length, so the CRC covers only
            ' received bytes and not leftover zero padding. After the one-byte bump the length is
            ' InData.Length minus the old start minus 2, the same as copyLength.
            ReDim Preserve m_TestDataArray(InData.Length - RawDataStart - 2)

            ' calculate CRC from received bytes 
            Dim temp() As Byte = CalcCRC(m_TestDataArray)
            ' match CRC
            If temp(0) = 0 And temp(1) = 0 Then
                ' Reaching this point means the CRC over the copied range gave two zero bytes,
                ' which the code takes as a match, so that range must end with the received
                ' checksum. The test id is big-endian from the two bytes after the validity byte,
                ' e.g. &H01, &H2C gives 300.
                m_TestDataId = InData(RawDataStart) * 256 + InData(RawDataStart + 1)
                m_TestDataType = CType(InData(RawDataStart + 2), O400TestDataTypes)
                m_CRCOK = True
                m_DataIndex = RawDataStart + 3
            Else
                ' The validity is overwritten, and id and type stay at their defaults, so callers
                ' must check validity before using them.
                m_DataValid = O400TestDataValidity.DS_V_CRC_FAIL
                m_CRCOK = False
            End If
        Else
            ' CType does not check the byte against the defined enum members, so any value 0..255
            ' passes through.
            m_DataValid = CType(InData(RawDataStart), O400TestDataValidity)
        End If
    End Sub

    ''' <summary>
    ''' Reads the next big-endian 16-bit word.
    ''' </summary>
    Protected Function ReadWord(ByVal InData() As Byte) As Integer
        ReadWord = InData(m_DataIndex) * 256 + InData(m_DataIndex + 1)
        m_DataIndex += 2
    End Function

    ''' <summary>
    ''' Reads the time stamp: year - 2000, month, day, hour, minute, second.
    ''' </summary>
    Protected Sub ReadTimeStamp(ByVal InData() As Byte)
        m_TestDataDateTime = New DateTime(InData(m_DataIndex) + 2000, InData(m_DataIndex + 1), InData(m_DataIndex + 2), _
                                          InData(m_DataIndex + 3), InData(m_DataIndex + 4), InData(m_DataIndex + 5))
        m_DataIndex += 6
    End Sub

    ''' <summary>
    ''' Reads one set of gas values in GAS_DATA order, scaled as GasData scales them.
    ''' </summary>
    Protected Function ReadGasSet(ByVal InData() As Byte) As GasTestData.GAS_DATA
        Dim GasSet As New GasTestData.GAS_DATA
        GasSet.Hexane = CShort(nSigned(ReadWord(InData)))
        GasSet.Propane = nSigned(ReadWord(InData))
        GasSet.CO2 = nSigned(ReadWord(InData)) / 100
        GasSet.CO = nSigned(ReadWord(InData)) / 1000
        GasSet.O2 = nSigned(ReadWord(InData)) / 100
        GasSet.NOx = ReadWord(InData)
        GasSet.Lambda = ReadWord(InData) / 1000
        GasSet.RPM = ReadWord(InData)
        GasSet.OilTemperature = nSigned(ReadWord(InData))
        GasSet.LambdaType = ReadWord(InData)
        Return GasSet
    End Function

    ''' <summary>
    ''' Reads a count byte and that many zero-terminated code page 1252 strings.
    ''' </summary>
    Protected Function ReadVehicleData(ByVal InData() As Byte) As String()
        Dim VehicleData(InData(m_DataIndex) - 1) As String
        m_DataIndex += 1
        For i As Integer = 0 To VehicleData.Length - 1
            Dim intEnd As Integer = Array.IndexOf(InData, CByte(0), m_DataIndex)
            VehicleData(i) = Encoding.GetEncoding(1252).GetString(InData, m_DataIndex, intEnd - m_DataIndex)
            m_DataIndex = intEnd + 1
        Next
        Return VehicleData
    End Function
End Class
''' <summary>
''' Gas/Diesel & Gas analysis.
'''	(Actually protoclol is same as HILO but order of bytes is different)
''' </summary>
''' <remarks></remarks>
Public Class GasTestData
    Inherits TempTestData

    Public Structure GAS_DATA
        Public Hexane As Short
        Public Propane As Integer
        Public CO2 As Double
        Public CO As Double
        Public O2 As Double
        Public NOx As Integer
        Public Lambda As Double
        Public RPM As Integer
        Public OilTemperature As Integer
        Public LambdaType As Integer
        Public VehicleDataCount As Integer
        Public VehicleData() As String
    End Structure
    Private m_GasData As GAS_DATA

    Public Sub New(ByVal InData() As Byte)
        MyBase.New(InData)
        If m_DataValid <> O400TestDataValidity.DS_V_OK Then Return
        ReadTimeStamp(InData)
        m_GasData = ReadGasSet(InData)
        m_GasData.VehicleData = ReadVehicleData(InData)
        m_GasData.VehicleDataCount = m_GasData.VehicleData.Length
    End Sub

    ''' <summary>
    ''' Gets Gas test data
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetGasData() As GAS_DATA
        ' GAS_DATA is a structure, so the caller gets a copy. Its VehicleData array is still the
        ' same array held here.
        Return m_GasData
    End Function

End Class
''' <summary>
''' HILO gas analysis (high and low values).
''' </summary>
''' <remarks></remarks>
Public Class HiLoTestData
    Inherits TempTestData
    Public Structure HILO_DATA
        Public HiHexane As Short
        Public HiPropane As Integer
        Public HiCO2 As Double
        Public HiCO As Double
        Public HiO2 As Double
        Public HiNOx As Integer
        Public HiLambda As Double
        Public HiRPM As Integer
        Public HiOilTemperature As Integer
        Public HiLambdaType As Integer
        Public LoHexane As Short
        Public LoPropane As Integer
        Public LoCO2 As Double
        Public LoCO As Double
        Public LoO2 As Double
        Public LoNOx As Integer
        Public LoLambda As Double
        Public LoRPM As Integer
        Public LoOilTemperature As Integer
        Public LoLambdaType As Integer
        Public VehicleDataCount As Integer
        Public VehicleData() As String
    End Structure

    Private m_HiLoData As HILO_DATA

    Public Sub New(ByVal InData() As Byte)
        MyBase.New(InData)
        If m_DataValid <> O400TestDataValidity.DS_V_OK Then Return
        ReadTimeStamp(InData)
        Dim Hi As GasTestData.GAS_DATA = ReadGasSet(InData)
        Dim Lo As GasTestData.GAS_DATA = ReadGasSet(InData)
        With m_HiLoData
            .HiHexane = Hi.Hexane
            .HiPropane = Hi.Propane
            .HiCO2 = Hi.CO2
            .HiCO = Hi.CO
            .HiO2 = Hi.O2
            .HiNOx = Hi.NOx
            .HiLambda = Hi.Lambda
            .HiRPM = Hi.RPM
            .HiOilTemperature = Hi.OilTemperature
            .HiLambdaType = Hi.LambdaType
            .LoHexane = Lo.Hexane
            .LoPropane = Lo.Propane
            .LoCO2 = Lo.CO2
            .LoCO = Lo.CO
            .LoO2 = Lo.O2
            .LoNOx = Lo.NOx
            .LoLambda = Lo.Lambda
            .LoRPM = Lo.RPM
            .LoOilTemperature = Lo.OilTemperature
            .LoLambdaType = Lo.LambdaType
            .VehicleData = ReadVehicleData(InData)
            .VehicleDataCount = .VehicleData.Length
        End With
    End Sub

    ''' <summary>
    ''' Gets HILO Gas test data
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetGasData() As HILO_DATA
        ' HILO_DATA is returned as a copy, but its VehicleData array is shared with this object.
        Return m_HiLoData
    End Function

End Class
''' <summary>
''' Diesel Smoke.
''' </summary>
''' <remarks></remarks>
Public Class SmokeTestData
    Inherits TempTestData
    Public Structure SMOKE_DATA
        Public Opacity As Double
        Public kValue As Double
        Public RPM As Integer
        Public OilTemperature As Integer
        Public GasTemperature As Integer
        Public TubeTemperature As Integer
        Public VehicleDataCount As Integer
        Public VehicleData() As String
    End Structure

    Private m_SmokeData As SMOKE_DATA

    ''' <summary>
    ''' Opacity and k value are scaled as SmokeData scales them; the oil temperature is signed.
    ''' </summary>
    Public Sub New(ByVal InData() As Byte)
        MyBase.New(InData)
        If m_DataValid <> O400TestDataValidity.DS_V_OK Then Return
        ReadTimeStamp(InData)
        m_SmokeData.Opacity = ReadWord(InData) / 10
        m_SmokeData.kValue = ReadWord(InData) / 100
        m_SmokeData.RPM = ReadWord(InData)
        m_SmokeData.OilTemperature = nSigned(ReadWord(InData))
        m_SmokeData.GasTemperature = ReadWord(InData)
        m_SmokeData.TubeTemperature = ReadWord(InData)
        m_SmokeData.VehicleData = ReadVehicleData(InData)
        m_SmokeData.VehicleDataCount = m_SmokeData.VehicleData.Length
    End Sub

    ''' <summary>
    ''' Get smoke test data
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetSmokeData() As SMOKE_DATA
        ' SMOKE_DATA is returned as a copy, but its VehicleData array is shared with this object.
        Return m_SmokeData
    End Function

End Class
''' <summary>
''' Diesel Smoke with acceleration.
''' </summary>
''' <remarks></remarks>
Public Class AccelerationTestData
    Inherits TempTestData
    Public Structure ACC_SMOKE_DATA
        Public Opacity As Double
        Public kValue As Double
        Public RPM As Integer
        Public OilTemperature As Integer
    End Structure

    Private m_AccSmokeData() As ACC_SMOKE_DATA
    Private m_VehicleDataCount As Integer
    Private m_VehicleData() As String
    Private m_AccCount As Integer

    ''' <summary>
    ''' A count byte, then that many opacity, k value, RPM and oil temperature sets, scaled as in
    ''' SmokeTestData.
    ''' </summary>
    Public Sub New(ByVal InData() As Byte)
        MyBase.New(InData)
        If m_DataValid <> O400TestDataValidity.DS_V_OK Then Return
        ReadTimeStamp(InData)
        m_AccCount = InData(m_DataIndex)
        m_DataIndex += 1
        ReDim m_AccSmokeData(m_AccCount - 1)
        For i As Integer = 0 To m_AccCount - 1
            m_AccSmokeData(i).Opacity = ReadWord(InData) / 10
            m_AccSmokeData(i).kValue = ReadWord(InData) / 100
            m_AccSmokeData(i).RPM = ReadWord(InData)
            m_AccSmokeData(i).OilTemperature = nSigned(ReadWord(InData))
        Next
        m_VehicleData = ReadVehicleData(InData)
        m_VehicleDataCount = m_VehicleData.Length
    End Sub

    ''' <summary>
    ''' Gets acceleration smoke test data
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetAccelerationData() As ACC_SMOKE_DATA()
        ' Returns the stored array itself, not a copy, so changes made by the caller show up here.
        Return m_AccSmokeData
    End Function

    ''' <summary>
    ''' Gets array of vehicle device data. 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetVehicleData() As String()
        ' The same array is returned, so caller changes affect this object.
        Return m_VehicleData
    End Function

    ''' <summary>
    ''' Gets count of vehicle device data 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetVehicleDataCount() As Integer
        Return m_VehicleDataCount
    End Function

    ''' <summary>
    ''' Gets count of acceleration data structures 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetAccelerationCount() As Integer
        Return m_AccCount
    End Function

End Class

''' <summary>
''' Collects vehicle data definitions and single byte responses.
''' </summary>
''' <remarks>
''' Response to vehicle data request (Vehicle data definitions).
''' Response to vehicle data array.
''' Response request descriptions (boolean response).
''' Response set settings (boolean response).
''' </remarks>
Public Class VehicleDataDefines
#Region " Class Member Declarations "
    ''' <summary>
    ''' Member variable to hold the value of the data length property.
    ''' </summary>
    ''' <remarks></remarks>
    Private m_VehicledataDefLength As Integer
    ''' 25*21
    ''' <summary>
    ''' Member variable to hold the value of the data property.
    ''' </summary>
    ''' <remarks></remarks>
    Private m_VehicledataDefArray(500) As Byte
    ''' <summary>
    ''' Member variable to hold the value of the StatusList property.
    ''' </summary>
    ''' <remarks></remarks>
    Private m_StatusBlock As StatusBlock
    ''' <summary>
    ''' Member variable to hold the value of the item count property.
    ''' </summary>
    ''' <remarks></remarks>
    Private m_VehicleDataDefCount As Integer
    ''' <summary>
    ''' Member variable to hold the value of the property data table.
    ''' </summary>
    ''' <remarks></remarks>
    Private m_VehicleDataDef() As String

    ''' <summary>
    ''' End of text constant.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Const ETX As Integer = 3


#End Region

#Region " Class Constructors "

    ''' <summary>
    ''' In the constructor vehicle definitions list is analyzed
    ''' </summary>
    ''' <param name="InData"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal InData() As Byte)
        ' The status block is read first because its length decides where the definition list
        ' starts.
        Dim DataTokenStartPos As Integer = 11 ' Offset to data 
        m_StatusBlock = New StatusBlock(InData, DataTokenStartPos)
        ' Same header layout as the test frames, e.g. 11 + 4 + 1 = 16 when InData(11) is 4.
        DataTokenStartPos += InData(11) + 1

        Dim parasLen As Integer
        Dim Data(24) As Byte
        ' copy byte array from source to destination
        If InData.Length - DataTokenStartPos > m_VehicledataDefArray.Length Then
            ' The copy runs to the end of the frame, including any bytes after ETX. The buffer
            ' grows only when more than 501 bytes remain.
            ReDim m_VehicledataDefArray(InData.Length - DataTokenStartPos - 1)
        End If
        Array.Copy(InData, _
        DataTokenStartPos, _
        m_VehicledataDefArray, 0, _
        InData.Length - DataTokenStartPos)

        Dim index As Integer = 0
        Dim defTable As Integer = 0
        ReDim Preserve m_VehicleDataDef(defTable)
        Array.Clear(Data, 0, Data.Length)



        ' Entries are zero-terminated strings read until ETX or the end of the frame. An ETX byte
        ' ends the scan even in the middle of an entry, and bytes after the last zero are never
        ' stored.
        While DataTokenStartPos + index < InData.Length AndAlso InData(DataTokenStartPos + index) <> ETX
            If InData(DataTokenStartPos + index) = 0 Then
                If parasLen > 0 Then
                    ' Trims the buffer to the bytes actually read so the string has no trailing
                    ' NUL characters, e.g. an entry of two letters gives a 2-byte array.
                    ReDim Preserve Data(parasLen - 1)
                    m_VehicleDataDef(defTable) _
                    = ByteArrayToStr(Data)
                Else
                    ' Two zeros in a row give an empty string entry, which still counts.
                    m_VehicleDataDef(defTable) = ""
                End If
                defTable += 1
                parasLen = 0
                ReDim Preserve m_VehicleDataDef(defTable)
                Data = New Byte(24) {}
                Array.Clear(Data, 0, Data.Length)
            Else
                ' Entries longer than 25 bytes grow the buffer one byte at a time.
                If parasLen > Data.GetUpperBound(0) Then
                    ReDim Preserve Data(parasLen)
                End If
                Data(parasLen) = InData(DataTokenStartPos + index)
                parasLen += 1
            End If
            index += 1
        End While
        ' The count equals the number of zero terminators seen. The array always has one more slot
        ' than the count, left Nothing, and GetItem never returns it.
        m_VehicleDataDefCount = defTable

    End Sub
#End Region

#Region " Class Properties "
    ''' <summary>
    ''' Gets requested item.         
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetItem(ByVal item As Integer) As String
        ' item must not be negative. An index at or past the count gives an empty string.
        If item < m_VehicleDataDefCount Then
            Return m_VehicleDataDef(item)
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Get item count.         
    ''' </summary>
    ''' <returns></returns>
    Public Function GetItemCount() As Integer
        Return m_VehicleDataDefCount
    End Function

    ''' <summary>
    ''' Returns status block.         
    ''' </summary>
    ''' <returns></returns>
    Public Function GetStatusFlags() As StatusBlock
        Return m_StatusBlock
    End Function

#End Region

#Region " Class methods "
    ''' <summary>
    ''' Byte array to String conversion.
    ''' </summary>
    ''' <param name="bty">byte array</param>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Protected Shared Function ByteArrayToStr(ByVal bty() As Byte) As String
        Dim encoding As Encoding = Encoding.GetEncoding(1252)
        Return encoding.GetString(bty)
    End Function

#End Region

End Class
''' <summary>
''' Boolean response.
''' Add device data vehicle data count (before OK response).
''' </summary>
''' <remarks></remarks>
Public Class BooleanResponse
#Region " Class Member Declarations "

    Private m_result As Boolean

    Private m_StatusBlock As StatusBlock

#End Region

#Region " Class Constructors "

    ''' <summary>
    ''' Boolean response
    ''' </summary>
    ''' <param name="InData">Received data</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal InData() As Byte)
        m_result = False
        Dim DataTokenStartPos As Integer = 11 ' Offset to data 

        m_StatusBlock = New StatusBlock(InData, DataTokenStartPos)
        DataTokenStartPos += InData(11) + 1
        ' Any nonzero byte counts as True.
        m_result = InData(DataTokenStartPos) <> 0
    End Sub

    ''' <summary>
    ''' Boolean response with a forced result.
    ''' </summary>
    ''' <param name="InData"></param>
    ''' <param name="result">Force response.</param>
    ''' <remarks>The serial position returns a wrong answer when the device has added some data before OK. Added count of data added.</remarks>
    Public Sub New(ByVal InData() As Byte, ByVal result As Boolean)
        m_result = False
        Dim DataTokenStartPos As Integer = 11 ' Offset to data 
        m_StatusBlock = New StatusBlock(InData, DataTokenStartPos)
        ' The result comes from the argument, not from the frame. The frame must still hold at
        ' least 13 bytes, since byte 12 is read here.
        DataTokenStartPos += InData(DataTokenStartPos + 1)
        m_result = result
    End Sub

#End Region

#Region " Class Methods "
    Public Function GetStatusFlags() As StatusBlock
        Return m_StatusBlock
    End Function
    ''' <summary>
    ''' Gets response         
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetResult() As Boolean
        Return m_result
    End Function
#End Region

End Class

''' <summary>
''' Set settings response.
''' </summary>
''' <remarks></remarks>
Public Class SetSettingsResponse
#Region " Class Member Declarations "

    Private m_FactoryResult As Boolean

    Private m_DistributorResult As Boolean

    Private m_CustomerResult As Boolean

    Private m_StatusBlock As StatusBlock

#End Region

#Region " Class Constructors "

    ''' <summary>
    ''' Set settings response
    ''' </summary>
    ''' <param name="InData">Received data.</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal InData() As Byte)
        m_FactoryResult = False
        m_DistributorResult = False
        m_CustomerResult = False
        Dim DataTokenStartPos As Integer = 11 ' Offset to data 

        m_StatusBlock = New StatusBlock(InData, DataTokenStartPos)
        DataTokenStartPos += InData(11) + 1
        ' A cleared bit means success: bit 0 factory, bit 1 distributor, bit 2 customer. E.g. &H05
        ' gives factory False, distributor True, customer False.
        m_FactoryResult = (InData(DataTokenStartPos) And 1) = 0
        m_DistributorResult = (InData(DataTokenStartPos) And 2) = 0
        m_CustomerResult = (InData(DataTokenStartPos) And 4) = 0
    End Sub

#End Region

#Region " Class Methods "
    ''' <summary>
    ''' Gets status block.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetStatusFlags() As StatusBlock
        Return m_StatusBlock
    End Function
#End Region

#Region " Class Properties "

    Public Property FactoryResult() As Boolean
        Get
            Return m_FactoryResult
        End Get
        Set(ByVal value As Boolean)
            m_FactoryResult = value
        End Set
    End Property

    Public Property DistributorResult() As Boolean
        Get
            Return m_DistributorResult
        End Get
        Set(ByVal value As Boolean)
            m_DistributorResult = value
        End Set
    End Property

    Public Property CustomerResult() As Boolean
        Get
            Return m_CustomerResult
        End Get
        Set(ByVal value As Boolean)
            m_CustomerResult = value
        End Set
    End Property

#End Region

End Class
''' <summary>
''' Byte enum response
''' </summary>
''' <remarks></remarks>
Public Class ByteEnumResponse
#Region " Class Member Declarations "

    Private m_result As O400EnumResponse

    Private m_StatusBlock As StatusBlock

#End Region

#Region " Class Constructors "

    ''' <summary>
    ''' Byte enum response.
    ''' </summary>
    ''' <param name="InData">Received data.</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal InData() As Byte)
        Dim DataTokenStartPos As Integer = 11 ' Offset to data 
        m_StatusBlock = New StatusBlock(InData, DataTokenStartPos)
        DataTokenStartPos += InData(11) + 1
        ' CType does not check the byte against the defined members of O400EnumResponse, so any
        ' value 0..255 is kept as it is.
        m_result = CType(InData(DataTokenStartPos), O400EnumResponse)

    End Sub

#End Region

#Region " Class Methods "
    ''' <summary>
    ''' Gets status flags.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetStatusFlags() As StatusBlock
        Return m_StatusBlock
    End Function
    ''' <summary>
    ''' Gets result.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetResult() As O400EnumResponse
        Return m_result
    End Function


#End Region

End Class

''' <summary>
''' Pairs a setting type with its value. The value is kept as Object, so a value type is boxed, and
''' the caller casts it back according to the type.
''' </summary>
Public Class O400Setting
    Private m_Type As O400SettingType
    Private m_Value As Object

    Public Sub New(ByVal Type As O400SettingType, ByVal Value As Object)
        m_Type = Type
        m_Value = Value
    End Sub

    Public Function GetSettingsType() As O400SettingType
        Return m_Type
    End Function

    Public Function GetSettingsValue() As Object
        Return m_Value
    End Function

End Class
End Namespace
