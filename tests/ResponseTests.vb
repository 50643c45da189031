Imports PlusOBDCom

Public Class ResponseTests
    <Fact>
    Public Sub AGasTestIsReadFromItsFrameOnlyWhenItsCrcHolds()
        ' Raw test data for a standard gas test; every value asserted below is read from these
        ' bytes.
        Dim lstData As New List(Of Byte) From {0, 1, &H2C, O400TestDataTypes.DS_STANDARD_GAS, 26, 12, 15, 10, 30, 5,
            &HFF, &HFE, 0, 100, 5, &HDC, 3, &HE8, 0, &HC8, 0, 50, 3, &HE8, 3, &H20, &HFF, &HF6, 0, 1,
            2, Asc("A"), Asc("B"), 0, Asc("C"), &HE9, 0}
        ' The CRC of the test data is computed and appended to it, so a correct frame passes
        ' CheckValidity.
        lstData.AddRange(New Message(New Byte(10) {}, False).CalcCRC(lstData.ToArray()))
        ' Header, a status block of five bytes, the test data, then the message's own two CRC bytes.
        Dim bytFrame() As Byte = New Byte() {7, 0, 0, 0, 0, 41, 0, 0, 0, 0, 37, 5, 0, 0, 0, 0, 0}.Concat(lstData).Concat(New Byte() {0, 0}).ToArray()

        Dim objTest As New GasTestData(bytFrame)
        Assert.Equal(O400TestDataValidity.DS_V_OK, objTest.CheckValidity())
        Assert.Equal(300, objTest.GetTestId())
        Assert.Equal(New DateTime(2026, 12, 15, 10, 30, 5), objTest.GetTestDateTime())
        Dim objGas As GasTestData.GAS_DATA = objTest.GetGasData()
        Assert.Equal(CShort(-2), objGas.Hexane)
        Assert.Equal(15.0, objGas.CO2)
        Assert.Equal(1.0, objGas.CO)
        Assert.Equal(1.0, objGas.Lambda)
        Assert.Equal(800, objGas.RPM)
        Assert.Equal(-10, objGas.OilTemperature)
        Assert.Equal(1, objGas.LambdaType)
        Assert.Equal({"AB", "C" & ChrW(&HE9)}, objGas.VehicleData)

        ' Index 30 is 17 + 13, which falls inside the test data, so flipping one bit there breaks
        ' the CRC without touching the header.
        bytFrame(30) = bytFrame(30) Xor CByte(1)
        objTest = New GasTestData(bytFrame)
        Assert.Equal(O400TestDataValidity.DS_V_CRC_FAIL, objTest.CheckValidity())
        ' When the CRC fails, the gas data carries no vehicle data and the field is Nothing.
        Assert.Null(objTest.GetGasData().VehicleData)
    End Sub
End Class
