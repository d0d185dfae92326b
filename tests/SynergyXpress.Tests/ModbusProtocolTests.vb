Imports Xunit
Imports MB = ModbusProtocol
Imports FN = ModbusProtocol.Constants.MODBUS_FUNCTION
Imports PR = ModbusProtocol.Constants.PROTOCOL
Imports DF = ModbusProtocol.Constants.DATA_FORMAT

''' <summary>
''' Builds and parses Modbus frames by hand and checks the byte conversions of ModbusProtocol.
''' </summary>
Public Class ModbusProtocolTests
    <Fact>
    Public Sub ReadRoundTripInEachFraming()
        Dim rtu As New MB.Message(1, FN.f3_READHOLD_MULTIPLE_REGISTER, 0, 2) With {.Format = DF.UINT32, .ScaleFactor = 10}
        ' An RTU read: unit 1, function 3, start 0, count 2, then the two CRC bytes.
        Assert.Equal(New Byte() {1, 3, 0, 0, 0, 2, &HC4, &HB}, MB.ProtocolModbus.buildRequest(rtu, PR.RTU, 0))
        Assert.True(MB.ProtocolModbus.parseAnswer(rtu, New Byte() {1, 3, 4, 0, 1, 0, 2, &H2A, &H32}, PR.RTU))
        ' The answer buffer keeps only the data bytes, without the unit, function, byte count or
        ' CRC.
        Assert.Equal(New Byte() {0, 1, 0, 2}, rtu.AnswerP.Buffer)
        ' UINT32 0x00010002 is 65538, and dividing by the ScaleFactor of 10 gives 6553.8.
        Assert.Equal(6553.8, rtu.Value.Value, 6)
        Dim tcp As New MB.Message(17, FN.f4_READINPUT_REGISTER, 8, 1) With {.Format = DF.INT16}
        ' TCP adds its header instead of a CRC: transaction 5 from the third argument, protocol 0,
        ' and length 6 for unit, function and four bytes.
        Assert.Equal(New Byte() {0, 5, 0, 0, 0, 6, 17, 4, 0, 8, 0, 1}, MB.ProtocolModbus.buildRequest(tcp, PR.TCP, 5))
        Assert.True(MB.ProtocolModbus.parseAnswer(tcp, New Byte() {0, 5, 0, 0, 0, 5, 17, 4, 2, &HFF, &HFE}, PR.TCP))
        Assert.Equal(-2.0, tcp.Value.Value)
    End Sub

    <Fact>
    Public Sub WriteEchoEqualsItsRequestOnly()
        Dim one As New MB.Message(1, FN.f6_WRITE_SINGLE_REGISTER, 1, New Integer() {3})
        Dim many As New MB.Message(1, FN.f16_WRITE_MULTIPLE_REGISTERS, 1, New Integer() {10, 258})
        ' In the write echoes, function 6 repeats the address and value, and function 16 repeats
        ' the address and register count.
        Assert.True(MB.ProtocolModbus.parseAnswer(one, New Byte() {1, 6, 0, 1, 0, 3, &H98, &HB}, PR.RTU))
        Assert.True(MB.ProtocolModbus.parseAnswer(many, New Byte() {1, &H10, 0, 1, 0, 2, &H10, 8}, PR.RTU))
        Assert.Equal({True, True}, {one.isRequestAndAnswerEqual(), many.isRequestAndAnswerEqual()})
        one.AnswerP.Buffer = {0, 1, 0, 4}
        many.AnswerP.Buffer = {0, 1, 0, 1}
        ' A changed value in the echo (4 for 3) or a changed count (1 for 2) makes the comparison
        ' fail.
        Assert.Equal({False, False}, {one.isRequestAndAnswerEqual(), many.isRequestAndAnswerEqual()})
    End Sub

    <Fact>
    Public Sub BadCrcAndExceptionAnswerRejected()
        ' An exception answer sets the top bit of the function, and its frame of unit, function,
        ' code and CRC is 5 bytes long.
        Assert.Equal(5, MB.ProtocolModbus.rtuFrameLength(New Byte() {1, &H83, 2}))
        ' The valid answer from above with one CRC byte changed, and an exception answer to
        ' function 3.
        For Each frame In {New Byte() {1, 3, 4, 0, 1, 0, 2, &H2A, &H33}, New Byte() {1, &H83, 2, &HC0, &HF1}}
            Dim m As New MB.Message(1, FN.f3_READHOLD_MULTIPLE_REGISTER, 0, 2)
            Assert.False(MB.ProtocolModbus.parseAnswer(m, frame, PR.RTU))
            Assert.Null(m.AnswerP)
            Assert.False(String.IsNullOrEmpty(m.ErrorMessage))
        Next
    End Sub

    <Fact>
    Public Sub GetDataFormats()
        ' 0xFF85 is 65413, and subtracting 65536 gives -123.
        Assert.Equal(-123.0, MB.ProtocolModbus.getData(New Byte() {&HFF, &H85}, 2, PR.RTU, DF.INT16))
        Assert.Equal(65538.0, MB.ProtocolModbus.getData(New Byte() {0, 1, 0, 2}, 4, PR.TCP, DF.UINT32))
        Assert.Equal(-2.0, MB.ProtocolModbus.getData(New Byte() {&HFF, &HFF, &HFF, &HFE}, 4, PR.RTU, DF.INT32))
        ' A 16-bit value in a 4-byte slot, the format given as a plain number (1 = INT16).
        Assert.Equal(-2.0, MB.ProtocolModbus.getData(New Byte() {0, 0, &HFF, &HFE}, 4, PR.RTU, 1))
    End Sub

    <Fact>
    Public Sub ConversionsOnHandMadeBytes()
        ' Reading starts at offset 1, so the leading 9 is skipped, and the two bytes big-endian
        ' make 0xFF34.
        Assert.Equal(&HFF34L, MB.Utility.convertToLong(1, New Byte() {9, &HFF, &H34}, 2))
        Assert.Equal({-2, -2}, {MB.Utility.convertToInteger(0, New Byte() {&HFF, &HFE}, 2), MB.Utility.convertToInteger(0, New Byte() {&HFF, &HFF, &HFF, &HFE}, 4)})
        Dim d As New Date(2024, 5, 6, 7, 8, 9)
        ' Six big-endian words: 0x07E8 is 2024, then month, day, hours, minutes and seconds.
        Assert.Equal(d, MB.Utility.convertToDate(0, New Byte() {7, &HE8, 0, 5, 0, 6, 0, 7, 0, 8, 0, 9}, 12))
        Assert.Equal(d, MB.Utility.fromS1990ToDate(New Byte() {&H40, &H99, &HE4, &H59}, 0, 4))
        ' The waveform form spreads the same four bytes over the low bytes of four words, and the
        ' high bytes 0xAA and 0xBB change nothing.
        Assert.Equal(d, MB.Utility.fromS1990ToDateWaveForm(New Byte() {&HAA, &H40, &HBB, &H99, 0, &HE4, 0, &H59}, 0, 8))
        Assert.Equal(&H4099E459L, MB.Utility.toS1990(d))
        ' Both expected values fit shifting left by the second argument within 32 bits, then right
        ' by the third: 0x12340000 shifted right by 24 is 0x12.
        Assert.Equal(CDbl(&H12), MB.Utility.applyMask(&HABCD1234L, 16, 24))
        Assert.Equal(CDbl(&HB), MB.Utility.applyMask(&HABCD1234L, 4, 28))
    End Sub
End Class
