' Decodes a reply describing the current gas setup. After the status block, whose length byte sits
' at offset 11, the payload is a fixed layout of big-endian words for lambda limits and gas
' constants, plus an HC type byte. Getters return the status block and a copy of the decoded
' values.
Imports System.Text
Namespace PlusOBDCom
Public Class MeasuringConfig
  Private m_CurrentGasTypeData As GAS_TYPE_DATA
  Private m_StatusBlock As StatusBlock

  Public Structure GAS_TYPE_DATA
    Dim LambdaMax As Decimal
    Dim LambdaMin As Decimal
    Dim Hcv As Decimal
    Dim Ocv As Decimal
    Dim HcFactor As Decimal
    Dim AFR As Decimal
    Dim HcType As Byte
    Dim Kfactor As Decimal
  End Structure

  Public Sub New(ByVal InData() As Byte)
    Dim index As Integer

    m_CurrentGasTypeData = New GAS_TYPE_DATA

    index = 11
    m_StatusBlock = New StatusBlock(InData, index)

    index += (InData(11) + 1)

    ' Offsets from the payload start are 0 lambda max, 2 lambda min, 4 Hcv, 6 Ocv, 8 HC factor, 10
    ' AFR, 13 HC type and 14 K factor; byte 12 is not read. Hcv and Ocv are in ten-thousandths and
    ' the rest in hundredths, so &H00 &H64 gives a lambda of 1.00.
    m_CurrentGasTypeData.LambdaMax = ((InData(index) * 256 + InData(index + 1))) / 100
    m_CurrentGasTypeData.LambdaMin = ((InData(index + 2) * 256 + InData(index + 3))) / 100

    m_CurrentGasTypeData.Hcv = ((InData(index + 4) * 256 + InData(index + 5))) / 10000
    m_CurrentGasTypeData.Ocv = ((InData(index + 6) * 256 + InData(index + 7))) / 10000
    m_CurrentGasTypeData.HcFactor = ((InData(index + 8) * 256 + InData(index + 9))) / 100
    m_CurrentGasTypeData.AFR = ((InData(index + 10) * 256 + InData(index + 11))) / 100
    m_CurrentGasTypeData.HcType = InData(index + 13)
    m_CurrentGasTypeData.Kfactor = ((InData(index + 14) * 256 + InData(index + 15))) / 100

  End Sub


  Private Shared Function ByteArrayToStr(ByVal bty() As Byte) As String
    Dim wtb As Encoding = Encoding.GetEncoding(1252)
    Return wtb.GetString(bty)
  End Function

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

  Public Function GetSettingsData() As GAS_TYPE_DATA
    Return m_CurrentGasTypeData
  End Function


End Class
End Namespace
