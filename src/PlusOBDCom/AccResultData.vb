' Decodes one accelerator result reply: the status block starts at offset 11, and the six bytes
' after it are stored raw and read as three big-endian 16-bit values: opacity, k value and RPM.
' The getters return the status block and a copy of the decoded structure.
Namespace PlusOBDCom
Public Class AccResultData
  Private m_AccResultData As ACC_RESULT_DATA
  Private m_AccResultLength As Integer
  Private m_AccResultArray() As Byte = New Byte(6) {}
  Private m_StatusBlock As StatusBlock


  Public Structure ACC_RESULT_DATA
    Dim Opacity As Double
    Dim kValue As Double
    Dim RPM As Integer
  End Structure


  Public Sub New(ByVal InData() As Byte)
    Dim index As Integer = 11

    m_AccResultData = New ACC_RESULT_DATA
    m_StatusBlock = New StatusBlock(InData, index)

    ' InData(11) counts the status bytes after it, so the payload starts at 12 + InData(11); for
    ' InData(11) = 3 it starts at 15.
    index += (InData(11) + 1)
    Array.Copy(InData, index, m_AccResultArray, 0, 6)

    m_AccResultData.Opacity = (InData(index) * 256 + InData(index + 1)) / 10
    m_AccResultData.kValue = (InData(index + 2) * 256 + InData(index + 3)) / 100
    m_AccResultData.RPM = (InData(index + 4) * 256 + InData(index + 5))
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


  Public Function GetAccResultData() As ACC_RESULT_DATA
    Return m_AccResultData
  End Function


End Class
End Namespace
