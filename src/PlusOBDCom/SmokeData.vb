' Decodes a smoke measurement reply. After the status block, whose length byte sits at offset 11,
' twelve payload bytes are kept raw and read as opacity, k value, RPM and three temperatures.
' Getters return the status block and a copy of the decoded structure.
Namespace PlusOBDCom
Public Class SmokeData
  Private m_SmokeData As SMOKE_DATA
  Private m_SmokeLength As Integer
  Private m_SmokeArray() As Byte = New Byte(20) {}
  Private m_StatusBlock As StatusBlock


  Public Structure SMOKE_DATA
    Dim Opacity As Double
    Dim kValue As Double
    Dim RPM As Integer
    Dim OilTemperature As Integer
    Dim GasTemperature As Integer
    Dim TubeTemperature As Integer
  End Structure


  Public Sub New(ByVal InData() As Byte)
    Dim index As Integer

    m_SmokeData = New SMOKE_DATA

    index = 11
    m_StatusBlock = New StatusBlock(InData, index)

    index += (InData(11) + 1)
    Array.Copy(InData, index, m_SmokeArray, 0, 12)

    m_SmokeData.Opacity = (InData(index) * 256 + InData(index + 1)) / 10
    m_SmokeData.kValue = (InData(index + 2) * 256 + InData(index + 3)) / 100
    m_SmokeData.RPM = (InData(index + 4) * 256 + InData(index + 5))
    ' Oil temperature is a signed word: &HFF &HF6 is 65526, which nSigned turns into -10. The gas
    ' and tube temperatures are single unsigned bytes, from 0 to 255.
    m_SmokeData.OilTemperature = nSigned(InData(index + 6) * 256 + InData(index + 7))
    '    end of word, index+8 spare 
    m_SmokeData.GasTemperature = (InData(index + 9) And &HFF)
    '    index + 10 spare
    m_SmokeData.TubeTemperature = (InData(index + 11) And &HFF)
  End Sub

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

  Public Function GetSmokeData() As SMOKE_DATA
    Return m_SmokeData
  End Function

End Class
End Namespace
