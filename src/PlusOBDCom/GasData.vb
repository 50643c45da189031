' Decodes a gas measurement reply into a status block followed by nine big-endian 16-bit values.
' The status block starts at index 11 with its length byte, and the values come from the twenty
' bytes right after that block. Both parts are returned through getters.
Option Strict On
Option Explicit On 

Namespace PlusOBDCom
Public Class GasData
    Public Structure GAS_DATA
        Dim Hexane As Int16
        Dim Propane As Int32
        Dim CO2 As Double
        Dim CO As Double
        Dim O2 As Double
        Dim NOx As Int32
        Dim Lambda As Double
        Dim RPM As Int32
        Dim OilTemperature As Int32
        Dim LambdaType As Int32
    End Structure

    '.Net does not like converting short to integer, 
    'Use nSigned to convert negative short numbers. 
    Private m_GasData As GAS_DATA
    Private m_GasLength As Int32
    Private m_GasArray(20) As Byte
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

        ' Skips the length byte and the status bytes; with InData(11) = 5, the values start at
        ' index 17, so InData must reach index 36.
        offset = offset + (InData(11) + 1)

        Array.Copy(InData, offset, m_GasArray, 0, 20)

        ' High byte comes first: bytes FF FE give 65534, which becomes -2. CO2 and O2 are scaled
        ' by 1/100 and CO by 1/1000.
        m_GasData.Hexane = CShort(nSigned(InData(offset) * 256 + InData(offset + 1)))
        m_GasData.Propane = nSigned(CInt(InData(2 + offset)) * 256 + InData(3 + offset))
        m_GasData.CO2 = nSigned(CInt(InData(4 + offset)) * 256 + InData(5 + offset)) / 100
        m_GasData.CO = nSigned(CInt(InData(6 + offset)) * 256 + InData(7 + offset)) / 1000
        m_GasData.O2 = nSigned(CInt(InData(8 + offset)) * 256 + InData(9 + offset)) / 100
        ' NOx, Lambda and RPM skip nSigned, so they stay unsigned from 0 to 65535.
        m_GasData.NOx = CInt(InData(10 + offset)) * 256 + InData(11 + offset)
        ' Lambda is in thousandths: 03 E8 = 1000 gives 1.000.
        m_GasData.Lambda = (CInt(InData(12 + offset)) * 256 + InData(13 + offset)) / 1000
        m_GasData.RPM = CInt((InData(14 + offset)) * 256 + InData(15 + offset))
        ' OilTemperature is signed, so FF F6 gives -10.
        m_GasData.OilTemperature = nSigned(CInt((InData(16 + offset))) * 256 + InData(17 + offset))

    End Sub

    Public Function GetStatusFlags() As StatusBlock
        Return m_StatusBlock
    End Function

    Public Function GetGasData() As GAS_DATA
        Return m_GasData
    End Function

End Class
End Namespace
