Imports Xunit

' The Channel and Device screens' jobs: saving channels and devices (the model check: ChannelClassTests).
Public Class DevicesTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so the database is ensured before every test.
    ''' </summary>
    Public Sub New()
        TestDatabase.ensure()
    End Sub

    <Fact>
    Public Sub SaveChannelInsertsThenUpdates()
        Dim channel As New Channel With {.Descrizione = "Test serial", .Tipo = Channel.CHANNEL_TYPE.SERIAL, .PortName = "COM7",
            .BaudRate = 9600, .Parity = System.IO.Ports.Parity.Even, .StopBits = System.IO.Ports.StopBits.Two}
        Model.saveCanale(channel)
        ' An id above 1 shows that a new row was made; id 1 is already taken, and
        ' SaveDeviceInsertsThenUpdates relies on channel 1.
        Assert.True(channel.IdCanale > 1)
        Dim saved = Model.selectCanaleByIdCanale(channel.IdCanale)
        ' Parity and StopBits come back as the same enum names, and the baud rate comes back
        ' unchanged.
        Assert.Equal({"COM7", "9600", "Even", "Two"}, {saved.PortName, saved.BaudRate.ToString(), saved.Parity.ToString(), saved.StopBits.ToString()})

        channel.Tipo = Channel.CHANNEL_TYPE.TCP
        channel.IpAddress = "127.0.0.1"
        channel.Port = 5021
        ' Saving the same object again updates its row by IdCanale, now with the TCP fields.
        Model.saveCanale(channel)
        saved = Model.selectCanaleByIdCanale(channel.IdCanale)
        Assert.Equal(Channel.CHANNEL_TYPE.TCP, saved.Tipo)
        Assert.Equal(5021, saved.Port)
    End Sub

    <Fact>
    Public Sub SaveDeviceInsertsThenUpdates()
        Dim device As New Device With {.Descrizione = "Test device", .IdCanale = 1}
        Model.saveDispositivo(device)
        Assert.True(device.IdDispositivo > 1)
        ' No model has been chosen yet, so the saved device has no model code.
        Assert.Null(Model.selectDispositivoByIdDispositivo(device.IdDispositivo).CodiceModello)

        ' The model chosen (or read from the device) and saved brings the model's code.
        device.IdModello = Assert.Single(Model.selectModelli(), Function(m) m.Value = "SX100").Key
        device.Descrizione = "Test device 2"
        ' The second save updates the same row, and reading it back brings the code of the chosen
        ' model, SX100.
        Model.saveDispositivo(device)
        Dim saved = Model.selectDispositivoByIdDispositivo(device.IdDispositivo)
        Assert.Equal("Test device 2", saved.Descrizione)
        Assert.Equal("SX100", saved.CodiceModello)
    End Sub
End Class
