' Decodes a length-prefixed status block into named flags. The byte at the start index gives the
' block length, and the bytes after it are copied raw. Flags are then read bit by bit from the
' first five of those bytes, highest bit first. Gas and smoke mode come from one bit, so exactly
' one of the two is true.
Option Strict On
Option Explicit On 

Namespace PlusOBDCom
Public Class StatusBlock

    Public Structure STATUS_BLOCK
        Public ErrorFlag As Boolean
        Public WarningFlag As Boolean
        Public GasMode As Boolean
        Public SmokeMode As Boolean
        Public RPMInitActive As Boolean
        Public RPMValid As Boolean
        Public ResetFlag As Boolean
        Public AnalyserStartupActive As Boolean
        Public SwitchToGasActive As Boolean
        Public GasPauseOn As Boolean
        Public WaterInProbe As Boolean
        Public LowGasFlow As Boolean
        Public GasZeroCalibActive As Boolean
        Public UserAppRunning As Boolean
        Public DailyCheckActive As Boolean
        Public RtcNotSet As Boolean
        Public LeakTestActive As Boolean
        Public HCTestActive As Boolean
        Public GasCalibActive As Boolean
        Public NewO2InstallActive As Boolean
        Public NewNOxInstallActive As Boolean
        Public HCAsPropane As Boolean
        Public SmokeWarmingUp As Boolean
        Public SmokeZeroCalibActive As Boolean
        Public LinearityTestActive As Boolean
        Public AccPreSamplingActive As Boolean
        Public AccSamplingActive As Boolean
        Public AccProcessResultActive As Boolean
        Public SmokeFanOff As Boolean
        Public HighPressure As Boolean
    End Structure

    Private m_StatusFlags As STATUS_BLOCK
    Private m_StatusLength As Int32
    Private m_StatusArray(1) As Byte

    ''' <summary>
    ''' start is a Byte, so the length byte and the five flag bytes must lie within the first 256
    ''' positions of InData.
    ''' </summary>
    Public Sub New(ByVal InData() As Byte, ByVal start As Byte)
        m_StatusLength = InData(start)
        start = CType(start + 1, Byte)
        ' A length of 0 gives ReDim (-1), an empty array. The flag reads below still use five
        ' bytes after the length byte whatever the length says.
        ReDim m_StatusArray(m_StatusLength - 1)
        Array.Copy(InData, CInt(start), m_StatusArray, 0, m_StatusLength)

        ' Example: a first byte of A4 sets ErrorFlag (80), SmokeMode (20) and ResetFlag (04).
        m_StatusFlags.ErrorFlag = (InData(start) And &H80) <> 0
        m_StatusFlags.WarningFlag = (InData(start) And &H40) <> 0
        ' The 20 bit chooses smoke mode; when it is clear, the block reports gas mode.
        If (InData(start) And &H20) > 0 Then
            m_StatusFlags.GasMode = False
            m_StatusFlags.SmokeMode = True
        Else
            m_StatusFlags.GasMode = True
            m_StatusFlags.SmokeMode = False
        End If

        m_StatusFlags.RPMInitActive = (InData(start) And &H10) <> 0
        m_StatusFlags.RPMValid = (InData(start) And &H8) <> 0
        m_StatusFlags.ResetFlag = (InData(start) And &H4) <> 0
        m_StatusFlags.AnalyserStartupActive = (InData(start) And &H2) <> 0


        ' Bit 01 of the first byte is not read.
        start = CType(start + 1, Byte)

        m_StatusFlags.SwitchToGasActive = (InData(start) And &H80) <> 0
        m_StatusFlags.GasPauseOn = (InData(start) And &H40) <> 0
        m_StatusFlags.WaterInProbe = (InData(start) And &H20) <> 0
        m_StatusFlags.LowGasFlow = (InData(start) And &H10) <> 0
        m_StatusFlags.GasZeroCalibActive = (InData(start) And &H8) <> 0
        m_StatusFlags.UserAppRunning = (InData(start) And &H4) <> 0
        m_StatusFlags.DailyCheckActive = (InData(start) And &H2) <> 0
        m_StatusFlags.RtcNotSet = (InData(start) And &H1) <> 0

        start = CType(start + 1, Byte)
        m_StatusFlags.LeakTestActive = (InData(start) And &H80) <> 0
        m_StatusFlags.HCTestActive = (InData(start) And &H40) <> 0
        m_StatusFlags.GasCalibActive = (InData(start) And &H20) <> 0
        m_StatusFlags.NewO2InstallActive = (InData(start) And &H10) <> 0
        m_StatusFlags.NewNOxInstallActive = (InData(start) And &H8) <> 0
        m_StatusFlags.HCAsPropane = (InData(start) And &H4) <> 0
        'unused bit
        start = CType(start + 1, Byte)
        ' Bit 80 of the fourth byte is not read.
        m_StatusFlags.SmokeWarmingUp = (InData(start) And &H40) <> 0
        m_StatusFlags.SmokeZeroCalibActive = (InData(start) And &H20) <> 0
        m_StatusFlags.LinearityTestActive = (InData(start) And &H10) <> 0
        m_StatusFlags.AccPreSamplingActive = (InData(start) And &H8) <> 0
        m_StatusFlags.AccSamplingActive = (InData(start) And &H4) <> 0
        m_StatusFlags.AccProcessResultActive = (InData(start) And &H2) <> 0
        m_StatusFlags.SmokeFanOff = (InData(start) And &H1) <> 0

        start = CType(start + 1, Byte)
        ' Only bit 80 of the fifth byte is read.
        m_StatusFlags.HighPressure = (InData(start) And &H80) <> 0
    End Sub

    Public Function GetStatusFlags() As STATUS_BLOCK
        Return m_StatusFlags
    End Function

End Class
End Namespace
