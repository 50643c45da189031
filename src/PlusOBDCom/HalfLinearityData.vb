' Decodes a half-linearity check reply. After the status block, whose length byte sits at offset
' 11, six payload bytes are kept raw and read as a measured intensity and a reference intensity,
' each a big-endian word in tenths, plus a result code.
Namespace PlusOBDCom
Public Class HalfLinearityData
  Private m_HalfLinearityData As HALF_LINEARITY_DATA
  Private m_HalfLinearityLength As Integer
  Private m_HalfLinearityArray() As Byte = New Byte(6) {}
  Private m_StatusBlock As StatusBlock


  Public Structure HALF_LINEARITY_DATA
    Dim Intensity As Double
    Dim RefIntensity As Double
    Dim Result As O400EnumResponse
  End Structure


  Public Sub New(ByVal InData() As Byte)
    Dim index As Integer

    m_HalfLinearityData = New HALF_LINEARITY_DATA

    index = 11
    m_StatusBlock = New StatusBlock(InData, index)

    index += (InData(11) + 1)
    Array.Copy(InData, index, m_HalfLinearityArray, 0, 6)

    m_HalfLinearityData.Intensity = (InData(index) * 256 + InData(index + 1)) / 10
    m_HalfLinearityData.RefIntensity = (InData(index + 2) * 256 + InData(index + 3)) / 10
    ' The byte is cast to O400EnumResponse without a range check, so any value from 0 to 255 is
    ' stored as is; the sixth copied byte is not decoded.
    m_HalfLinearityData.Result = CType(InData(index + 4), O400EnumResponse)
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


  Public Function GetHalfLinearityData() As HALF_LINEARITY_DATA
    Return m_HalfLinearityData
  End Function


End Class
End Namespace
