' Decodes a settings reply into one SETTINGS_DATA value. After the status block, whose length byte
' sits at offset 11, the payload is a run of one-byte tags, each followed by a fixed-size value
' for that tag; the constructor walks them in order until an &HEF end marker or an unknown tag.
' Multi-byte numbers are big-endian and scaled by dividing by 10, 100 or 10000, text is decoded as
' code page 1252, and up to five acceleration sequences are kept in arrival order. Getters return
' the status block and a copy of the decoded settings.
Imports System.Text
Namespace PlusOBDCom
Public Class AllSettings
  Private m_SettingsData As SETTINGS_DATA
  Private m_SettingsLength As Integer
  ''' <summary>
  ''' Holds the first 12 payload bytes as received, whatever tags they belong to; the tag loop does
  ''' not read from it.
  ''' </summary>
  Private m_SettingsArray() As Byte = New Byte(20) {}
  Private m_StatusBlock As StatusBlock
  ''' <summary>
  ''' Counts the acceleration sequence records seen so far, which picks the AccSequence slot for the
  ''' next one; it is separate from AccSequenceCount, which the device reports through its own tag.
  ''' </summary>
  Private m_AccSequences As Integer

  Public Structure GAS_TYPE_DATA
    Dim Hcv As Decimal
    Dim Ocv As Decimal
    Dim HcFactor As Decimal
    Dim AFR As Decimal
    Dim HcType As Byte
    Dim Kfactor As Decimal
  End Structure

  Public Structure LEAK_CHECK_BEHAVIOUR
    Dim EveryDay As Boolean
    Dim OnPowerOn As Boolean
  End Structure

  Public Structure HC_TEST_BEHAVIOUR
    Dim EveryDay As Boolean
    Dim OnPowerOn As Boolean
    Dim OnPauseOff As Boolean
    Dim B4Measurement As Boolean
  End Structure


  Public Structure ACC_SEQUENCE
    Dim Length As Byte
    Dim Address As Integer
    Dim Data As String
  End Structure


  Public Structure SETTINGS_DATA
    Dim AutoPauseTime As Integer
    Dim DailyCheckOn As Boolean
    Dim NOxOn As Boolean
    Dim P5PumpOn As Boolean
    Dim ShowPEFInP5 As Boolean
    Dim VehicleDataOnPrintout As Boolean
    Dim SettingsLock As Byte
    Dim LambdaOn As Boolean
    Dim LambdaMax As Decimal
    Dim LambdaMin As Decimal
    Dim O2WarningLevel As Byte
    Dim O2ErrorLevel As Byte
    Dim FactorySettingsCounter As Integer
    Dim DistributorSettingsCounter As Integer
    Dim CustomerSettingsCounter As Integer
    Dim StdGas As GAS_TYPE_DATA
    Dim LpgGas As GAS_TYPE_DATA
    Dim CngGas As GAS_TYPE_DATA
    Dim LambdaAsAFR As Boolean
    Dim StdGasActive As Boolean
    Dim LpgGasActive As Boolean
    Dim CngGasActive As Boolean
    Dim UserGasActive As Boolean
    Dim LeakCheckBehaviour As LEAK_CHECK_BEHAVIOUR
    Dim HcTestBehaviour As HC_TEST_BEHAVIOUR
    Dim CalibrationLock As Boolean
    Dim Approval As Byte
    Dim Filename As String
    Dim Printouts As Byte
    Dim AccSequenceCount As Byte
    Dim AccSequence1 As ACC_SEQUENCE
    Dim AccSequence2 As ACC_SEQUENCE
    Dim AccSequence3 As ACC_SEQUENCE
    Dim AccSequence4 As ACC_SEQUENCE
    Dim AccSequence5 As ACC_SEQUENCE
    Dim VacuumLevel As Byte
    Dim India As Byte
    Dim Korea As Byte
    Dim CalibrationDays As Integer
    Dim PrintCoCorr As Byte
  End Structure


  Public Sub New(ByVal InData() As Byte)
    Dim index As Integer

    m_SettingsData = New SETTINGS_DATA

    index = 11
    m_StatusBlock = New StatusBlock(InData, index)

    ' The payload starts right after the status bytes, at 12 + InData(11), so a length byte of 2
    ' puts the first tag at offset 14.
    index += (InData(11) + 1)
    Array.Copy(InData, index, m_SettingsArray, 0, 12)

    ' Both sequence counters start at zero; if no &H15 tag arrives, AccSequenceCount stays 0 even
    ' when sequence records are present.
    m_SettingsData.AccSequenceCount = 0
    m_AccSequences = 0

    ' Each Case must advance index past its tag byte and exactly its value bytes, since a wrong
    ' step count makes every later tag misread. No length is checked, so data without an &HEF
    ' marker and with only known tags runs off the end of InData and throws
    ' IndexOutOfRangeException.
    Do Until InData(index) = &HEF    'until EndOfData
      Select Case InData(index)
        Case &H5  'AutoStart
          index += 1
          ' The pause time is a big-endian word: bytes &H01 &H2C give 300.
          m_SettingsData.AutoPauseTime = (InData(index) * 256 + InData(index + 1))
          index += 2

        Case &H1  'DailyCheck
          index += 1
          m_SettingsData.DailyCheckOn = (InData(index) <> 0)
          index += 1

        Case &H0  'NOxMode
          index += 1
          m_SettingsData.NOxOn = (InData(index) <> 0)
          index += 1

        Case &H4  'P5OnOff
          index += 1
          m_SettingsData.P5PumpOn = (InData(index) <> 0)
          index += 1

        Case &H2  'ShowPEF
          index += 1
          m_SettingsData.ShowPEFInP5 = (InData(index) <> 0)
          index += 1

        Case &H3  'VehicleData
          index += 1
          m_SettingsData.VehicleDataOnPrintout = (InData(index) <> 0)
          index += 1

        Case &H6  'Settings Lock
          index += 1
          m_SettingsData.SettingsLock = InData(index)
          index += 1

        Case &H7  'Lambda
          index += 1
          m_SettingsData.LambdaOn = (InData(index) <> 0)
          ' The lambda limits are words in hundredths: &H00 &H69 gives 1.05.
          m_SettingsData.LambdaMax = ((InData(index + 1) * 256 + InData(index + 2)) / 100)
          m_SettingsData.LambdaMin = ((InData(index + 3) * 256 + InData(index + 4)) / 100)
          index += 5

        Case &H8  'O2 > Warning Level
          index += 1
          m_SettingsData.O2WarningLevel = InData(index)
          index += 1

        Case &H9  'O2 > Error level
          index += 1
          m_SettingsData.O2ErrorLevel = InData(index)
          index += 1

        Case &HA  'Counters
          index += 1
          m_SettingsData.FactorySettingsCounter = (InData(index) * 256 + InData(index + 1))
          m_SettingsData.DistributorSettingsCounter = (InData(index + 2) * 256 + InData(index + 3))
          m_SettingsData.CustomerSettingsCounter = (InData(index + 4) * 256 + InData(index + 5))
          index += 6

        Case &HF  'Lambda Displayed as AFR
          index += 1
          m_SettingsData.LambdaAsAFR = (InData(index)) <> 0
          index += 1

        Case &HE  'Measurement Mode
          index += 1
          ' Bit 8 is the standard gas, 2 is LPG, 4 is CNG and 1 is the user gas; several may be
          ' set, so &H0A marks both standard gas and LPG active.
          m_SettingsData.StdGasActive = (InData(index) And 8) <> 0
          m_SettingsData.LpgGasActive = (InData(index) And 2) <> 0
          m_SettingsData.CngGasActive = (InData(index) And 4) <> 0
          m_SettingsData.UserGasActive = (InData(index) And 1) <> 0
          index += 1

        Case &HB  '	Standard Gas Setup
          index += 1
          ' Hcv and Ocv are in ten-thousandths and the rest in hundredths, so &H01 &HF4 (500)
          ' gives an Hcv of 0.05 or an AFR of 5.00. The three gas setup tags share this 11-byte
          ' layout, with HcType a raw byte at offset 8.
          m_SettingsData.StdGas.Hcv = ((InData(index) * 256 + InData(index + 1))) / 10000
          m_SettingsData.StdGas.Ocv = ((InData(index + 2) * 256 + InData(index + 3))) / 10000
          m_SettingsData.StdGas.HcFactor = ((InData(index + 4) * 256 + InData(index + 5))) / 100
          m_SettingsData.StdGas.AFR = ((InData(index + 6) * 256 + InData(index + 7))) / 100
          m_SettingsData.StdGas.HcType = InData(index + 8)
          m_SettingsData.StdGas.Kfactor = ((InData(index + 9) * 256 + InData(index + 10))) / 100
          index += 11

        Case &HC  'LPG Setup
          index += 1
          m_SettingsData.LpgGas.Hcv = ((InData(index) * 256 + InData(index + 1))) / 10000
          m_SettingsData.LpgGas.Ocv = ((InData(index + 2) * 256 + InData(index + 3))) / 10000
          m_SettingsData.LpgGas.HcFactor = ((InData(index + 4) * 256 + InData(index + 5))) / 100
          m_SettingsData.LpgGas.AFR = ((InData(index + 6) * 256 + InData(index + 7))) / 100
          m_SettingsData.LpgGas.HcType = InData(index + 8)
          m_SettingsData.LpgGas.Kfactor = ((InData(index + 9) * 256 + InData(index + 10))) / 100
          index += 11

        Case &HD  'CNG Setup
          index += 1
          m_SettingsData.CngGas.Hcv = ((InData(index) * 256 + InData(index + 1))) / 10000
          m_SettingsData.CngGas.Ocv = ((InData(index + 2) * 256 + InData(index + 3))) / 10000
          m_SettingsData.CngGas.HcFactor = ((InData(index + 4) * 256 + InData(index + 5))) / 100
          m_SettingsData.CngGas.AFR = ((InData(index + 6) * 256 + InData(index + 7))) / 100
          m_SettingsData.CngGas.HcType = InData(index + 8)
          m_SettingsData.CngGas.Kfactor = ((InData(index + 9) * 256 + InData(index + 10))) / 100
          index += 11

        Case &H10  'LeakCheck + HcTest Behaviour
          index += 1
          ' The first value byte holds the leak check flags and the second holds the HC test
          ' flags, with each flag in a separate bit.
          m_SettingsData.LeakCheckBehaviour.EveryDay = (InData(index) And 1) <> 0
          m_SettingsData.LeakCheckBehaviour.OnPowerOn = (InData(index) And 2) <> 0
          index += 1
          m_SettingsData.HcTestBehaviour.EveryDay = (InData(index) And 1) <> 0
          m_SettingsData.HcTestBehaviour.OnPowerOn = (InData(index) And 2) <> 0
          m_SettingsData.HcTestBehaviour.OnPauseOff = (InData(index) And 4) <> 0
          m_SettingsData.HcTestBehaviour.B4Measurement = (InData(index) And 8) <> 0
          index += 1

        Case &H11  'Calibration Lock
          index += 1
          m_SettingsData.CalibrationLock = InData(index) <> 0
          index += 1

        ' The two value bytes are skipped without being stored, so the following tags stay
        ' aligned.
        Case &H12 'Pef (not used any more)
          index += 1
          index += 2

        Case &H13  'Approval
          index += 1
          m_SettingsData.Approval = InData(index)
          index += 1

        Case &HEE  'Filename Header
          '                        -----------------------
          index += 1
          ' FnBuf has 25 bytes but only 24 are copied, so its last byte stays zero and is decoded
          ' with the name as a trailing zero character.
          Dim FnBuf(24) As Byte
          Array.Copy(InData, index, FnBuf, 0, 24)
          m_SettingsData.Filename = ByteArrayToStr(FnBuf)
          index += 24

        Case &H14  'Number Of Printouts
          '                        -----------------------
          index += 1
          m_SettingsData.Printouts = InData(index)
          index += 1

        Case &H15  'Number Of Acceleration Sequences
          index += 1
          m_SettingsData.AccSequenceCount = InData(index)
          index += 1

        Case &H16 'Acceleration Mode Sequence
          index += 1
          Dim Sequence As ACC_SEQUENCE
          ' The record layout is a 2-byte big-endian address, a 1-byte length, then that many data
          ' bytes.
          Sequence.Address = (InData(index) * 256 + InData(index + 1))
          index += 2
          Sequence.Length = InData(index)
          index += 1
          Dim MsgBuf(200) As Byte
          ' Copying Length bytes into the 201-byte buffer and then shrinking it to Length makes
          ' Data exactly Length characters long. A Length of 0 gives an empty string, and a Length
          ' over 201 makes Array.Copy throw.
          Array.Copy(InData, index, MsgBuf, 0, Sequence.Length)
          ReDim Preserve MsgBuf(0 To Sequence.Length - 1)
          Sequence.Data = ByteArrayToStr(MsgBuf)
          index += Sequence.Length
          ' Only the first five records are stored; later ones are still consumed and counted but
          ' not kept.
          Select Case m_AccSequences
            Case 0
              m_SettingsData.AccSequence1 = Sequence
            Case 1
              m_SettingsData.AccSequence2 = Sequence
            Case 2
              m_SettingsData.AccSequence3 = Sequence
            Case 3
              m_SettingsData.AccSequence4 = Sequence
            Case 4
              m_SettingsData.AccSequence5 = Sequence
          End Select
          m_AccSequences += 1

        Case &H17 'Vacuum Level
          index += 1
          m_SettingsData.VacuumLevel = InData(index)
          index += 1

        Case &H18 'India
          index += 1
          m_SettingsData.India = InData(index)
          index += 1

        Case &H19 'Korea
          index += 1
          m_SettingsData.Korea = InData(index)
          index += 1

        Case &H1A 'Calibration Days
          index += 1
          m_SettingsData.CalibrationDays = ((InData(index) * 256 + InData(index + 1)))
          index += 2

        Case &H1B 'PrintCoCorr
          index += 1
          m_SettingsData.PrintCoCorr = InData(index)
          index += 1

        ' An unknown tag ends parsing, since the size of its value is unknown; tags after it,
        ' including any &HEF, are never read.
        Case Else
          index += 1
          Exit Do

      End Select
    Loop
  End Sub


  ''' <summary>
  ''' Decodes with Windows code page 1252, one character per byte, zero bytes included.
  ''' </summary>
  Private Shared Function ByteArrayToStr(ByVal bty() As Byte) As String
    Dim wtb As Encoding = Encoding.GetEncoding(1252)
    Return wtb.GetString(bty)
  End Function

  ''' <summary>
  ''' Reads a 16-bit value as two's complement: 65535 becomes -1 and 32768 becomes -32768, while 0
  ''' to 32767 pass through unchanged.
  ''' </summary>
  Private Function nSigned(ByVal lUnsignedInt As Long) As Integer
    Dim iRetVal As Integer

    If lUnsignedInt > 32767 Then
      iRetVal = CInt(lUnsignedInt - 65536)
    Else
      iRetVal = CInt(lUnsignedInt)
    End If

    Return iRetVal

  End Function

  Public Function GetStatusFlags() As StatusBlock
    Return m_StatusBlock
  End Function

  ''' <summary>
  ''' Returns a copy of the structure, so changes by the caller do not reach the stored settings.
  ''' </summary>
  Public Function GetSettingsData() As SETTINGS_DATA
    Return m_SettingsData
  End Function


End Class
End Namespace
