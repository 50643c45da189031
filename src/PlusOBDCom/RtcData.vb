' Holds a DateTime and a status block and hands each back through its own getter.
Namespace PlusOBDCom
Public Class RtcData
  Private m_RtcData As DateTime
  Private m_RtcResultLength As Integer
  Private m_RtcResultArray() As Byte
  Private m_StatusBlock As StatusBlock

  Public Function GetStatusFlags() As StatusBlock
    Return m_StatusBlock
  End Function

  Public Function GetRtcData() As DateTime
    Return m_RtcData
  End Function

End Class
End Namespace
