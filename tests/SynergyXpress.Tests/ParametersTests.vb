Imports System.Collections.ObjectModel
Imports System.IO
Imports Xunit

' The parameter requests (menu 2, model 1) through ChannelClass against the device stand-in.
Public Class ParametersTests
    Private ReadOnly _device As DeviceStandIn.StandIn = TestDevice.standIn()

    ''' <summary>
    ''' Every request here is for model 1 and parameter menu 2.
    ''' </summary>
    Private Function run(item As QueueItem) As List(Of ModbusProtocol.Message)
        item.IdModello = 1
        item.ParameterMenuCode = 2
        Return TestDevice.run(_device, item)(0).Messages
    End Function

    Private Function read(type As QueueItem.ITEM_TYPE) As List(Of Parameter)
        ' Each message's Tag carries the Parameter it reads or writes.
        Return run(New QueueItem(type)).Select(Function(m) CType(m.Tag, Parameter)).ToList()
    End Function

    <Fact>
    Public Sub WriteChangesTheRegistersAndTheRereadShowsIt()
        Dim parameters = read(QueueItem.ITEM_TYPE.PARAMETER_READ)
        Assert.Equal(New Double?() {400.0, -1.5, 123456.0, 0.0}, parameters.Select(Function(p) p.Valore))
        ' Only NUM parameters become editable, so only they are written.
        parameters.ForEach(Sub(p) p.IsEditable = p.Tipo = "NUM")
        parameters(0).Valore = 230.5
        parameters(1).Valore = -2.0
        parameters(2).Valore = 70000
        parameters(3).Valore = 1
        ' 600 is outside the first parameter's range, so the setter throws and the value stays
        ' 230.5.
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() parameters(0).Valore = 600)
        Dim write = run(New QueueItem(QueueItem.ITEM_TYPE.PARAMETER_WRITE) With {.Parameters = New ObservableCollection(Of Parameter)(parameters)})
        ' There are three writes, each echoed, because the fourth parameter, set to 1, is not
        ' sent.
        Assert.Equal({True, True, True}, write.Select(Function(m) m.isRequestAndAnswerEqual()))
        ' With scale 10, 230.5 is 2305 and -2.0 is -20, which is 65516 in 16 bits; 70000 is 1 *
        ' 65536 + 4464 over two registers; register 1004 stays 0.
        Assert.Equal({2305, 65516, 1, 4464, 0}, {1000, 1001, 1002, 1003, 1004}.Select(Function(a) _device.getRegister(a)))
        Assert.Equal(New Double?() {230.5, -2.0, 70000.0, 0.0, 1.0, 1.0, 1234.0, 5678.0}, read(QueueItem.ITEM_TYPE.PARAMETER_READ_ALL).Select(Function(p) p.Valore))
    End Sub

    <Fact>
    Public Sub PasswordsAuthorisationAndCommandsAsTheHandlersExpect()
        Dim messages = run(New QueueItem(QueueItem.ITEM_TYPE.READ_DEVICE_PASSWORDS))
        ' Three password messages, and the third one's Parameter allows values up to 9999.
        Assert.Equal({1, 1234, 5678}, messages.Select(Function(m) m.AnswerP.Data))
        Assert.Equal(9999.0, messages(2).Tag.ValoreMax)
        Assert.Equal(1.0, run(New QueueItem(QueueItem.ITEM_TYPE.PAR_AUTH_READ))(0).Value)
        Dim commands = Model.selectComandi(1, "en-US")
        Assert.True(run(New QueueItem(QueueItem.ITEM_TYPE.COMMAND_SEND) With {.Command = commands(1)})(0).isRequestAndAnswerEqual())
        ' Each command writes its own value to the COMMAND register.
        Assert.Equal(100, _device.getRegister(RegisterMap.COMMAND))
        run(New QueueItem(QueueItem.ITEM_TYPE.PARAMETER_RESET_TO_DEFAULT) With {.Command = commands(0)})
        Assert.Equal(329, _device.getRegister(RegisterMap.COMMAND))
    End Sub

    <Fact>
    Public Sub DownloadsHoldEveryParameter()
        Dim parameters = read(QueueItem.ITEM_TYPE.PARAMETER_READ_ALL)
        Dim file = Path.GetTempFileName()
        Downloader.downloadParametersTxt(parameters, "SX100", 1, file)
        Dim lines = IO.File.ReadAllLines(file)
        Assert.Equal(parameters.Count + 1, lines.Length)
        ' Tab-separated lines follow a header line, and the sixth parameter shows its value as the
        ' text Enabled.
        Assert.Equal("Communication|Passwords enabled|Enabled|", lines(6).Replace(vbTab, "|"))
        Downloader.downloadParametersTxtPrintable(parameters, "SX100", 1, 1, "it-IT", file)
        lines = IO.File.ReadAllLines(file)
        Assert.Equal(parameters.Count + 3, lines.Length)
        ' The printable form has three header lines and Italian decimals, and each value ends
        ' where the word Value ends in the header.
        Assert.Equal(lines(2).IndexOf("Value") + 5, lines(4).IndexOf("-1,5  V") + 4)
        Assert.All(parameters, Sub(p) Assert.Contains(lines, Function(l) l.Contains(p.Descrizione)))
    End Sub
End Class
