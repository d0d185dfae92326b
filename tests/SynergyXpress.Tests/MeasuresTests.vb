Imports Xunit

' The measure page and trend requests through ChannelClass against the device stand-in.
Public Class MeasuresTests
    ''' <summary>
    ''' xUnit makes a new instance for each test, so the database is ensured before each one.
    ''' </summary>
    Public Sub New()
        TestDatabase.ensure()
    End Sub

    ''' <summary>
    ''' Runs one item in the Italian culture through TestDevice and gives its messages.
    ''' </summary>
    Private Shared Function execute(item As QueueItem) As List(Of ModbusProtocol.Message)
        item.Culture = "it-IT"
        Return TestDevice.run(item)(0).Messages
    End Function

    <Fact>
    Public Sub MenuGivesAScaledReadPerMeasureWithItsMetadata()
        Dim messages = execute(New QueueItem(QueueItem.ITEM_TYPE.PAGE_LOAD_MENU) With {.IdMenuMeasure = 2})

        ' The order is the menu's, not ascending ids: 103 comes before 102.
        Assert.Equal({101, 103, 102, 104}, messages.Select(Function(m) m.MeasureId))
        ' Values are already scaled: 0.95 is a UINT32 reading divided by the ScaleFactor of 1000.
        Assert.Equal({12.4, 0.95, 50.02, 1.0}, messages.Select(Function(m) m.Value.Value))
        Dim pf = messages(1)
        ' The second measure's metadata comes from the database in the it-IT culture set by
        ' execute; its unit is empty.
        Assert.Equal({"FP", "", "F", "F"}, {pf.DescriptionShort, pf.UM, pf.IndicatorType, pf.DefaultIndicator})
        Assert.Equal({ModbusProtocol.Constants.DATA_FORMAT.UINT32, 1000.0, 2, 2}, {pf.Format, pf.ScaleFactor, pf.IndicatorOrder, pf.Precision})
        Assert.True(messages(2).IndicatorNewLine)
        ' The last measure carries enumerator 10.
        Assert.Equal(CType(10, Long?), messages(3).IdMeasureEnumerator)
    End Sub

    <Fact>
    Public Sub IndicatorPageGivesItsMeasures()
        Dim messages = execute(New QueueItem(QueueItem.ITEM_TYPE.PAGE_LOAD_MENU) With {.IdMenuMeasure = 1000, .IdPageIndicators = 1000})

        ' The indicator page's measures 1 and 100 come first, then the same four measures as menu
        ' 2, in the same order.
        Assert.Equal({1, 100, 101, 103, 102, 104}, messages.Select(Function(m) m.MeasureId))
        Assert.Equal({230.5, 500}, {messages(0).Value, messages(1).FsIndicator})
    End Sub

    <Fact>
    Public Sub TrendReadsTheMeasuresOfTheChart()
        Dim messages = execute(New QueueItem(QueueItem.ITEM_TYPE.TREND_LOAD_MEASURES) With {.Chart = Model.selectCharts(1, "en-US").First(Function(c) c.IdChart = 1)})

        ' Chart 1 reads measures 1 and 101, with the same values as on the pages.
        Assert.Equal({1, 101}, messages.Select(Function(m) m.MeasureId))
        Assert.Equal({230.5, 12.4}, messages.Select(Function(m) m.Value.Value))
    End Sub

    <Fact>
    Public Sub MenusFollowThePasswordLevel()
        ' Password level 0 shows two menus, and level 1 adds a third, named here in Italian.
        Assert.Equal({1000L, 1L}, Model.selectMenuMisure(1, 0, "en-US").Select(Function(m) m.IdMenuMeasure))
        Assert.Equal({"Panoramica", "Tensioni", "Potenza"}, Model.selectMenuMisure(1, 1, "it-IT").Select(Function(m) m.Descrizione))
    End Sub

    <Fact>
    Public Sub SavedChartKeepsItsChosenMeasures()
        Dim chart As New Chart With {.IdDispositivo = 1, .Descrizione = "Test", .Measures = Model.selectMisureDispositivo(1, 0, "en-US")}
        chart.Measures.ForEach(Sub(m) m.IsSelected = m.IdMisura = 100 OrElse m.IdMisura = 101)
        Model.saveChart(chart)
        ' Measures(1) is measure 100, since 101 is the one left selected, so the second save must
        ' drop it.
        chart.Measures(1).IsSelected = False
        Model.saveChart(chart)

        Dim saved = Model.selectCharts(1, "en-US").Single(Function(c) c.IdChart = chart.IdChart)
        Assert.Equal({101L}, saved.Measures.Where(Function(m) m.IsSelected).Select(Function(m) m.IdMisura))
    End Sub
End Class
