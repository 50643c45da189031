' Decodes a gas calibration reply into a status block followed by five big-endian 16-bit values.
' The status block starts at index 11 with its length byte, and the values come from the ten bytes
' right after that block.
Option Strict On
Option Explicit On 

Namespace PlusOBDCom
Public Class GasCalibData
    Public Structure GAS_CALIB_DATA
        Dim Hexane As Int16
        Dim Propane As Int32
        Dim CO2 As Double
        Dim CO As Double
        Dim O2 As Double
        Dim NOx As Int32
    End Structure

    '.Net does not like converting short to integer, 
    'Use nSigned to convert negative short numbers. 
    Private m_GasCalibData As GAS_CALIB_DATA
    Private m_GasCalibLength As Int32
    Private m_GascalibArray(10) As Byte
    Private m_StatusBlock As StatusBlock

    ''' <summary>
    ''' Reads a 16-bit value as two's complement: 65535 gives -1, 32768 gives -32768, and 32767
    ''' stays as is.
    ''' </summary>
    Private Function nSigned(ByVal lUnsignedInt As Long) As Int32

        If (lUnsignedInt > 32767) Then
            nSigned = CInt(lUnsignedInt - 65536)
        Else
            nSigned = CInt(lUnsignedInt)
        End If

    End Function
    Public Sub New(ByVal InData() As Byte)
        Dim offset As Integer
        offset = 11
        m_StatusBlock = New StatusBlock(InData, CByte(offset))

        'Calculate the end of status block
        offset = offset + (InData(11) + 1)

        ' offset now lies past the length byte and the status bytes; with InData(11) = 5, the
        ' values start at index 17.
        Array.Copy(InData, offset, m_GascalibArray, 0, 10)

        ' High byte comes first: bytes FF FE give 65534, which becomes -2.
        m_GasCalibData.Hexane = CShort(nSigned(InData(offset) * 256 + InData(offset + 1)))
        m_GasCalibData.Propane = nSigned(CInt(InData(2 + offset)) * 256 + InData(3 + offset))
        ' CO2 is sent in hundredths, so 01 F4 = 500 gives 5.0; CO below is in thousandths.
        m_GasCalibData.CO2 = nSigned(CInt(InData(4 + offset)) * 256 + InData(5 + offset)) / 100
        m_GasCalibData.CO = nSigned(CInt(InData(6 + offset)) * 256 + InData(7 + offset)) / 1000
        ' NOx skips nSigned, so it ranges from 0 to 65535.
        m_GasCalibData.NOx = CInt(InData(8 + offset)) * 256 + InData(9 + offset)

    End Sub

    Public Function GetStatusFlags() As StatusBlock
        Return m_StatusBlock
    End Function

    Public Function GetGasCalibData() As GAS_CALIB_DATA
        Return m_GasCalibData
    End Function
End Class
End Namespace
