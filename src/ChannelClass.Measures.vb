Imports ModbusProtocol

Partial Public Class ChannelClass
    ''' <summary>
    ''' Messages: a read per measure of the menu item.IdMenuMeasure (of its page of indicators
    ''' item.IdPageIndicators from 1000), with the measure's metadata in item.Culture.
    ''' </summary>
    Private Sub readMenuMeasures(item As QueueItem)
        send(item, Model.selectMisureMenu(item.IdMenuMeasure, item.IdPageIndicators, item.Culture).Select(AddressOf readMeasure).ToList())
    End Sub

    ''' <summary>
    ''' Messages: a read per measure selected in item.Chart.
    ''' </summary>
    Private Sub readChartMeasures(item As QueueItem)
        send(item, item.Chart.Measures.Where(Function(m) m.IsSelected).Select(AddressOf readMeasure).ToList())
    End Sub

    Private Function readMeasure(measure As Measure) As Message
        Dim message As Message = readRegisters(measure.Indirizzo, measure.NumeroRegistri)(0)
        With message
            .Format = measure.Formato
            .ScaleFactor = measure.Scala
            .MeasureId = CInt(measure.IdMisura)
            .DescriptionShort = measure.DescrizioneBreve
            .UM = measure.UM
            .IndicatorType = measure.TipoIndicatore
            .IndicatorOrder = measure.Ordine
            .IndicatorNewLine = measure.NuovaRiga
            .FsIndicator = measure.FondoScala
            .DefaultIndicator = measure.IndicatoreDefault
            .IdMeasureEnumerator = measure.IdEnumeratore
            .Precision = measure.Precisione
        End With
        Return message
    End Function
End Class
