Option Strict Off

Imports Xunit
Imports MB = ModbusProtocol
Imports FN = ModbusProtocol.Constants.MODBUS_FUNCTION
Imports PR = ModbusProtocol.Constants.PROTOCOL
Imports DF = ModbusProtocol.Constants.DATA_FORMAT

' The namespace is the project's RootNamespace, SynergyXpress.Tests.
Public Class ModbusProtocolTests

    ' Frames and requests

    <Fact>
    Public Sub RtuReadRoundTrip()
        Dim m As New MB.Message(1, FN.f3_READHOLD_MULTIPLE_REGISTER, 0, 2) With {.Format = DF.UINT32, .ScaleFactor = 10}
        Assert.Equal(New Byte() {1, 3, 0, 0, 0, 2, &HC4, &HB}, MB.ProtocolModbus.buildRequest(m, PR.RTU, 0))
        Assert.True(MB.ProtocolModbus.parseAnswer(m, New Byte() {1, 3, 4, 0, 1, 0, 2, &H2A, &H32}, PR.RTU))
        Assert.Equal(New Byte() {0, 1, 0, 2}, m.AnswerP.Buffer)
        Assert.Equal(6553.8, m.Value.Value, 6)
        Assert.True(m.isRequestAndAnswerEqual())
    End Sub

    <Fact>
    Public Sub TcpReadRoundTrip()
        Dim m As New MB.Message(17, FN.f4_READINPUT_REGISTER, 8, 1) With {.Format = DF.INT16}
        Assert.Equal(New Byte() {0, 5, 0, 0, 0, 6, 17, 4, 0, 8, 0, 1}, MB.ProtocolModbus.buildRequest(m, PR.TCP, 5))
        Assert.True(MB.ProtocolModbus.parseAnswer(m, New Byte() {0, 5, 0, 0, 0, 5, 17, 4, 2, &HFF, &HFE}, PR.TCP))
        Assert.Equal(New Byte() {&HFF, &HFE}, m.AnswerP.Buffer)
        Assert.Equal(-2.0, m.Value.Value)
    End Sub

    <Fact>
    Public Sub WriteSingleEcho()
        Dim m As New MB.Message(1, FN.f6_WRITE_SINGLE_REGISTER, 1, New Integer() {3})
        Dim frame As Byte() = MB.ProtocolModbus.buildRequest(m, PR.RTU, 0)
        Assert.Equal(New Byte() {1, 6, 0, 1, 0, 3, &H98, &HB}, frame)
        Assert.True(MB.ProtocolModbus.parseAnswer(m, frame, PR.RTU))
        Assert.True(m.isRequestAndAnswerEqual())
        m.AnswerP = New MB.MessagePacket With {.Buffer = {0, 1, 0, 4}, .ModbusFunction = FN.f6_WRITE_SINGLE_REGISTER}
        Assert.False(m.isRequestAndAnswerEqual())
    End Sub

    <Fact>
    Public Sub WriteMultipleEcho()
        Dim m As New MB.Message(1, FN.f16_WRITE_MULTIPLE_REGISTERS, 1, New Integer() {10, 258})
        Assert.Equal(New Byte() {1, &H10, 0, 1, 0, 2, 4, 0, &HA, 1, 2, &H92, &H30}, MB.ProtocolModbus.buildRequest(m, PR.RTU, 0))
        Assert.True(MB.ProtocolModbus.parseAnswer(m, New Byte() {1, &H10, 0, 1, 0, 2, &H10, 8}, PR.RTU))
        Assert.True(m.isRequestAndAnswerEqual())
        m.AnswerP.Buffer = New Byte() {0, 1, 0, 1}
        Assert.False(m.isRequestAndAnswerEqual())
    End Sub

    <Fact>
    Public Sub BadCrcRejected()
        Dim m As New MB.Message(1, FN.f3_READHOLD_MULTIPLE_REGISTER, 0, 2)
        Assert.False(MB.ProtocolModbus.parseAnswer(m, New Byte() {1, 3, 4, 0, 1, 0, 2, &H2A, &H33}, PR.RTU))
        Assert.Null(m.AnswerP)
        Assert.False(String.IsNullOrEmpty(m.ErrorMessage))
    End Sub

    <Fact>
    Public Sub ExceptionAnswerRejected()
        Dim m As New MB.Message(1, FN.f3_READHOLD_MULTIPLE_REGISTER, 0, 2)
        Assert.Equal(5, MB.ProtocolModbus.rtuFrameLength(New Byte() {1, &H83, 2}))
        Assert.False(MB.ProtocolModbus.parseAnswer(m, New Byte() {1, &H83, 2, &HC0, &HF1}, PR.RTU))
        Assert.Null(m.AnswerP)
        Assert.False(String.IsNullOrEmpty(m.ErrorMessage))
    End Sub

    ' Conversions

    <Fact>
    Public Sub ConvertToLong()
        Assert.Equal(&HFF34L, MB.Utility.convertToLong(1, New Byte() {9, &HFF, &H34}, 2))
    End Sub

    <Fact>
    Public Sub ConvertToIntegerNegative()
        Assert.Equal(-2, MB.Utility.convertToInteger(0, New Byte() {&HFF, &HFE}, 2))
        Assert.Equal(-2, MB.Utility.convertToInteger(0, New Byte() {&HFF, &HFF, &HFF, &HFE}, 4))
    End Sub

    <Fact>
    Public Sub ConvertToDate()
        Dim b As Byte() = {7, &HE8, 0, 5, 0, 6, 0, 7, 0, 8, 0, 9}
        Assert.Equal(New Date(2024, 5, 6, 7, 8, 9), MB.Utility.convertToDate(0, b, 12))
    End Sub

    <Fact>
    Public Sub FromS1990ToDate()
        Assert.Equal(New Date(2024, 5, 6, 7, 8, 9), MB.Utility.fromS1990ToDate(New Byte() {&H40, &H99, &HE4, &H59}, 0, 4))
        Assert.Equal(&H4099E459L, MB.Utility.toS1990(New Date(2024, 5, 6, 7, 8, 9)))
    End Sub

    <Fact>
    Public Sub FromS1990ToDateWaveForm()
        Dim b As Byte() = {&HAA, &H40, &HBB, &H99, 0, &HE4, 0, &H59}
        Assert.Equal(New Date(2024, 5, 6, 7, 8, 9), MB.Utility.fromS1990ToDateWaveForm(b, 0, 8))
    End Sub

    <Fact>
    Public Sub ApplyMask()
        Assert.Equal(CDbl(&H12), MB.Utility.applyMask(&HABCD1234L, 16, 24))
        Assert.Equal(CDbl(&HB), MB.Utility.applyMask(&HABCD1234L, 4, 28))
    End Sub

    <Fact>
    Public Sub GetDataFormats()
        Assert.Equal(-123.0, MB.ProtocolModbus.getData(New Byte() {&HFF, &H85}, 2, PR.RTU, DF.INT16))
        Assert.Equal(65538.0, MB.ProtocolModbus.getData(New Byte() {0, 1, 0, 2}, 4, PR.TCP, DF.UINT32))
        Assert.Equal(-2.0, MB.ProtocolModbus.getData(New Byte() {&HFF, &HFF, &HFF, &HFE}, 4, PR.RTU, DF.INT32))
        ' A 16-bit value in a 4-byte slot, the format given as a plain number (1 = INT16).
        Assert.Equal(-2.0, MB.ProtocolModbus.getData(New Byte() {0, 0, &HFF, &HFE}, 4, PR.RTU, 1))
    End Sub
End Class
