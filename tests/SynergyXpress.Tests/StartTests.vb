Imports Xunit

' The start's jobs on the database created from src/Database/SynergyXpress.sql.
Public Class StartTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test finds the shared database, which
    ''' ensure creates only once.
    ''' </summary>
    Public Sub New()
        TestDatabase.ensure()
    End Sub

    <Fact>
    Public Sub SampleDeviceWithItsModelAndChannel()
        Dim device = Model.selectDispositivoByIdDispositivo(1)
        Assert.Equal("SX100", device.CodiceModello)
        ' The model id looked up by code 1001 must be the device's own, while an unknown code such
        ' as 9999 gives Nothing.
        Assert.Equal(Model.selectIdModelloByCodice(1001), device.IdModello)
        Assert.True(device.IsPswAvailable)
        Assert.Equal({"1"}, device.ListParAuthValues)
        Assert.Equal(32, device.PressSensorTableLenCfg)
        Assert.Equal(8, device.Aux2SensorNameLenCfg)
        Assert.Null(Model.selectIdModelloByCodice(9999))
        Assert.Contains(Model.selectDispositivi(), Function(d) d.IdDispositivo = 1)

        ' The channel is reached through the device's IdCanale and must be TCP on loopback, port
        ' 5020, slave 1.
        Dim channel = Model.selectCanaleByIdCanale(device.IdCanale)
        Assert.Equal(Channel.CHANNEL_TYPE.TCP, channel.Tipo)
        Assert.Equal("127.0.0.1", channel.IpAddress)
        Assert.Equal(5020, channel.Port)
        Assert.Equal(1, channel.SlaveAddress)
        Assert.Contains(Model.selectCanali(), Function(c) c.IdCanale = channel.IdCanale)
    End Sub

    <Fact>
    Public Sub ResourcesInTheUserCultureElseEnglishElseTheId()
        ' The lookup uses the requested culture when it has the text, falls back to English for
        ' German, and returns the id itself when no text exists.
        Assert.Equal("Impostazione scritta", New InteractionLayer("it-IT").getResource("951"))
        Assert.Equal("Memory full in", New InteractionLayer("en-US").getResource("973"))
        Assert.Equal("Setting not written", New InteractionLayer("de-DE").getResource("952"))
        Assert.Equal("99999", New InteractionLayer("it-IT").getResource("99999"))
    End Sub

    <Fact>
    Public Sub EnumeratorAndNamedListDescriptions()
        ' A value with a description gets that text, but 7 has none and comes back as its number.
        Assert.Equal("Abilitato", New InteractionLayer("it-IT").getEnumeratorDescription(3, 1.0))
        Assert.Equal("7", New InteractionLayer("it-IT").getEnumeratorDescription(3, 7))
        Assert.Equal("Circular", Model.selectElencoDescrizione("en-US", "LogType", 1))
        Assert.Equal("All'accensione", Model.selectElencoDescrizione("it-IT", "LogStartType", 1))
        Assert.Null(Model.selectElencoDescrizione("en-US", "Stato", 5))
    End Sub

    <Fact>
    Public Sub ParameterMenuTree()
        ' The tree for these arguments has one root with two submenus in order, and the first
        ' submenu is a leaf.
        Dim tree = Model.selectMenuParametro(1, "it-IT")
        Dim root = Assert.Single(tree)
        Assert.Equal("Impostazioni", root.Descrizione)
        Assert.Equal({"Impianto", "Comunicazione"}, root.SubMenus.Select(Function(m) m.Descrizione))
        Assert.True(root.SubMenus(0).NotHasSubMenus)
    End Sub

    <Fact>
    Public Sub IndicatorPageOfTheDeviceModel()
        Dim indicator = Model.selectPaginaIndicatori(1, 1000).First()
        Assert.Equal(1L, indicator.IdMisura)
        Assert.Equal("G", indicator.IndicatorType)
        Assert.Empty(Model.selectPaginaIndicatori(1, 1001))
    End Sub

    <Fact>
    Public Sub OfflineMeasureScaledByTheDeviceFactor()
        ' Passing 100 instead of 0 as the third argument changes Scala from 10 to 100, and an
        ' unknown measure gives Nothing.
        Dim measure = Model.selectMisuraOffline(1, 2, 0, "it-IT")
        Assert.Equal("Tensione L1-N", measure.Descrizione)
        Assert.Equal(10.0, measure.Scala)
        Assert.Equal("1", measure.Precisione)
        Assert.Equal(100.0, Model.selectMisuraOffline(1, 2, 100, "it-IT").Scala)
        Assert.Null(Model.selectMisuraOffline(1, 99, 0, "it-IT"))
    End Sub
End Class
