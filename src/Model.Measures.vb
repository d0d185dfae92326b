Partial Public Class Model
    ''' <summary>
    ''' The measures of a menu in its order: its items (ids below 1000), else the page of indicators of its model.
    ''' </summary>
    Public Shared Function selectMisureMenu(idMenuMeasure As Long, idPageIndicators As Long, culture As String) As List(Of Measure)
        ' Both FROM clauses alias their join table as i, so the i.Ordine and i.NuovaRiga columns
        ' that selectMisure reads resolve either way. For example, idMenuMeasure 5 reads
        ' MeasureMenuItems, while 1200 reads IndicatorPages for page idPageIndicators, limited to
        ' that menu's model. $page is always passed, even when unused. Sel is always 0, so no
        ' measure comes back selected.
        Return selectMisure(If(idMenuMeasure < 1000, "MeasureMenuItems i JOIN Measures ms ON ms.IdMisura = i.IdMisura WHERE i.IdMenuMeasure = $menu",
            "IndicatorPages i JOIN Measures ms ON ms.IdMisura = i.IdMisura WHERE i.IdPagina = $page AND ms.IdModello = (SELECT IdModello FROM MeasureMenus WHERE IdMenuMeasure = $menu)") &
            " ORDER BY i.Ordine", "i.NuovaRiga, 0 AS Sel", culture, "$menu", idMenuMeasure, "$page", idPageIndicators)
    End Function

    ''' <summary>
    ''' The measures of the device's model; IsSelected: those the chart plots.
    ''' </summary>
    Public Shared Function selectMisureDispositivo(idDispositivo As Long, idChart As Long, culture As String) As List(Of Measure)
        ' The LEFT JOIN keeps every measure of the model. Sel is true only where a ChartMeasures
        ' row exists for this chart. For a measure the chart does not plot, i.Ordine is NULL, and
        ' selectMisure turns that into Ordine 0. An idChart that no ChartMeasures row has yields
        ' all measures unselected.
        Return selectMisure("Measures ms JOIN Devices d ON d.IdModello = ms.IdModello LEFT JOIN ChartMeasures i ON i.IdMisura = ms.IdMisura AND i.IdChart = $chart WHERE d.IdDispositivo = $device ORDER BY ms.IdMisura",
                            "0 AS NuovaRiga, i.IdChart IS NOT NULL AS Sel", culture, "$device", idDispositivo, "$chart", idChart)
    End Function

    ''' <summary>
    ''' Callers must give a fromWhere that aliases a table with an Ordine column as i.
    ''' newLineAndSelectedColumns must produce columns named NuovaRiga and Sel. The culture
    ''' parameters are appended here, so parameters holds only the caller's own pairs.
    ''' </summary>
    Private Shared Function selectMisure(fromWhere As String, newLineAndSelectedColumns As String, culture As String, ParamArray parameters As Object()) As List(Of Measure)
        ' Descrizione and DescrizioneBreve come from textOf, so each uses the culture's text and
        ' falls back to DEFAULT_CULTURE. If neither exists, ToString of DBNull gives an empty
        ' string. A NULL IndicatoreDefault takes TipoIndicatore, and a NULL Ordine becomes 0.
        ' NuovaRiga and Sel are read as Long, and any nonzero value counts as true.
        Return selectList(New List(Of Measure), $"SELECT ms.*, {textOf("MeasureDescriptions", "IdMisura", "ms.IdMisura")} AS Testo, {textOf("MeasureDescriptions", "IdMisura", "ms.IdMisura", "DescrizioneBreve")} AS Breve, i.Ordine, {newLineAndSelectedColumns} FROM {fromWhere}",
            Function(r) New Measure With {
                .IdMisura = CLng(r("IdMisura")), .Indirizzo = CInt(r("Indirizzo")), .NumeroRegistri = CInt(r("NumeroRegistri")), .Formato = CInt(r("Formato")),
                .Scala = CDbl(r("Scala")), .UM = CStr(r("UM")), .Precisione = CInt(r("Precisione")), .TipoIndicatore = CStr(r("TipoIndicatore")),
                .IndicatoreDefault = CStr(If(IsDBNull(r("IndicatoreDefault")), r("TipoIndicatore"), r("IndicatoreDefault"))),
                .FondoScala = nullableLong(r("FondoScala")), .IdEnumeratore = nullableLong(r("IdEnumeratore")), .Descrizione = r("Testo").ToString(),
                .DescrizioneBreve = r("Breve").ToString(), .Ordine = If(nullableLong(r("Ordine")), 0), .NuovaRiga = CLng(r("NuovaRiga")) <> 0, .IsSelected = CLng(r("Sel")) <> 0},
            withCulture(culture, parameters))
    End Function

    ''' <summary>
    ''' The measure menus of the device's model up to a password level (0 everyone, 1 user, 2 advanced).
    ''' </summary>
    Public Shared Function selectMenuMisure(idDispositivo As Long, livelloPsw As Integer, culture As String) As List(Of MenuMeasure)
        ' Menus at or below the level are kept; for example, level 1 returns the level 0 and level
        ' 1 menus in Ordine order. The text column is unaliased, so it is read by ordinal 2.
        Return selectList(New List(Of MenuMeasure), $"SELECT m.IdMenuMeasure, m.IdMenuPagina, {textOf("MeasureMenuDescriptions", "IdMenuMeasure", "m.IdMenuMeasure")} FROM MeasureMenus m JOIN Devices d ON d.IdModello = m.IdModello WHERE d.IdDispositivo = $device AND m.LivelloPsw <= $level ORDER BY m.Ordine",
            Function(r) New MenuMeasure With {.IdMenuMeasure = r.GetInt64(0), .IdMenuPagina = r.GetInt64(1), .Descrizione = r(2).ToString()},
            withCulture(culture, "$device", idDispositivo, "$level", livelloPsw))
    End Function

    ''' <summary>
    ''' The charts of a device, each with the measures of the device (IsSelected: plotted).
    ''' </summary>
    Public Shared Function selectCharts(idDispositivo As Long, culture As String) As List(Of Chart)
        ' The read delegate runs selectMisureDispositivo for each chart row while this reader is
        ' still open. That call opens its own connection and adds one more query per chart. If
        ' that query fails, the chart's Measures is Nothing. No culture parameters are needed here
        ' because this SELECT has no culture text.
        Return selectList(New List(Of Chart), "SELECT IdChart, Descrizione FROM Charts WHERE IdDispositivo = $device ORDER BY Descrizione",
            Function(r) New Chart With {.IdChart = r.GetInt64(0), .IdDispositivo = idDispositivo, .Descrizione = r.GetString(1),
                                        .Measures = selectMisureDispositivo(idDispositivo, r.GetInt64(0), culture)}, {"$device", idDispositivo})
    End Function

    ''' <summary>
    ''' Inserts the chart when its IdChart is 0 (and sets the new id), else updates it; its measures: the selected ones.
    ''' </summary>
    Public Shared Sub saveChart(chart As Chart)
        ' Unlike the selects, failures here are logged and then rethrown, so the caller sees them.
        ' The statements share one connection but run without a transaction.
        Try
            Using connection = openConnection()
                If chart.IdChart = 0 Then
                    ' Both statements run in one command, and ExecuteScalar returns the first
                    ' column of the first result, which is the last_insert_rowid of the INSERT.
                    ' That value becomes the chart's new id.
                    chart.IdChart = CLng(createCommand(connection, "INSERT INTO Charts (IdDispositivo, Descrizione) VALUES ($device, $name); SELECT last_insert_rowid();",
                                                       "$device", chart.IdDispositivo, "$name", chart.Descrizione).ExecuteScalar())
                Else
                    ' An existing chart loses all its ChartMeasures rows. The loop below then
                    ' writes back only the currently selected ones.
                    createCommand(connection, "UPDATE Charts SET Descrizione = $name WHERE IdChart = $id; DELETE FROM ChartMeasures WHERE IdChart = $id;",
                                  "$name", chart.Descrizione, "$id", chart.IdChart).ExecuteNonQuery()
                End If
                ' Ordine numbers only the selected measures, starting at 1 in list order. For
                ' example, if the second and fifth measures are selected, they get Ordine 1 and 2.
                ' chart.Measures must be set before calling.
                Dim order As Integer = 0
                For Each measure In chart.Measures.Where(Function(m) m.IsSelected)
                    order += 1
                    createCommand(connection, "INSERT INTO ChartMeasures (IdChart, IdMisura, Ordine) VALUES ($id, $measure, $order)",
                                  "$id", chart.IdChart, "$measure", measure.IdMisura, "$order", order).ExecuteNonQuery()
                Next
            End Using
        Catch ex As Exception
            logError(ex)
            Throw
        End Try
    End Sub
End Class
