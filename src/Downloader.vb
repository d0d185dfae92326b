Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.IO
Imports ClosedXML.Excel

''' <summary>
''' Writes the files that the user downloads: offline log tables and parameter lists.
''' </summary>
Public Class Downloader
    ''' <summary>
    ''' Writes the log table as text: a header line of the column names, then one line per row,
    ''' tab separated. The measures are not needed: the table's columns already name them.
    ''' </summary>
    Public Shared Sub downloadLogOfflineTxt(measures As ObservableCollection(Of MeasureOffline), table As DataTable, fileName As String)
        Dim lines As New List(Of String)
        lines.Add(String.Join(vbTab, table.Columns.Cast(Of DataColumn).Select(Function(c) columnTitle(c))))
        For Each row As DataRow In table.Rows
            lines.Add(String.Join(vbTab, row.ItemArray))
        Next
        File.WriteAllLines(fileName, lines)
    End Sub

    ''' <summary>
    ''' Writes the log table read by dates as an XLSX workbook: a title row (device id, dateFrom,
    ''' dateTo), the header row and one row per table row.
    ''' </summary>
    Public Shared Sub downloadLogOfflineXls(idDispositivo As Long, measures As ObservableCollection(Of MeasureOffline), table As DataTable, fileName As String, dateFrom As Date?, dateTo As Date?)
        Using workbook As New XLWorkbook
            Dim sheet = workbook.Worksheets.Add("DataLog")
            sheet.Cell(1, 1).Value = CDbl(idDispositivo)
            sheet.Cell(1, 2).Value = dateFrom.Value
            sheet.Cell(1, 3).Value = dateTo.Value
            writeTable(sheet, table)
            saveWorkbook(workbook, fileName)
        End Using
    End Sub

    ''' <summary>
    ''' Writes the log table read from the built-in memory as an XLSX workbook: a title row
    ''' (device id), the header row and one row per table row.
    ''' </summary>
    Public Shared Sub downloadLogOfflineBuiltInMemXls(idDispositivo As Long, measures As ObservableCollection(Of MeasureOffline), table As DataTable, fileName As String)
        Using workbook As New XLWorkbook
            Dim sheet = workbook.Worksheets.Add("DataLog")
            sheet.Cell(1, 1).Value = CDbl(idDispositivo)
            writeTable(sheet, table)
            saveWorkbook(workbook, fileName)
        End Using
    End Sub

    ''' <summary>
    ''' A column's name with the REPLACE_WITH_DOT token of the log readings turned back into ".".
    ''' </summary>
    Private Shared Function columnTitle(column As DataColumn) As String
        Return column.ColumnName.Replace("REPLACE_WITH_DOT", ".")
    End Function

    ''' <summary>
    ''' The header on row 2, the table's rows from row 3. The log tables hold their values as text
    ''' in the table's culture: numbers and dates are written back as numbers and dates.
    ''' </summary>
    Private Shared Sub writeTable(sheet As IXLWorksheet, table As DataTable)
        Dim number As Double
        Dim dateValue As Date
        For c As Integer = 0 To table.Columns.Count - 1
            sheet.Cell(2, c + 1).Value = columnTitle(table.Columns(c))
        Next
        For r As Integer = 0 To table.Rows.Count - 1
            For c As Integer = 0 To table.Columns.Count - 1
                Dim text = Convert.ToString(table.Rows(r)(c), table.Locale)
                Dim cell = sheet.Cell(r + 3, c + 1)
                If Double.TryParse(text, NumberStyles.Float, table.Locale, number) Then
                    cell.Value = number
                ElseIf Date.TryParse(text, table.Locale, DateTimeStyles.None, dateValue) Then
                    cell.Value = dateValue
                Else
                    cell.Value = text
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Saved through a stream, so that a name the dialogs allow with another extension (.xls)
    ''' still gets the workbook.
    ''' </summary>
    Private Shared Sub saveWorkbook(workbook As XLWorkbook, fileName As String)
        Using stream = File.Create(fileName)
            workbook.SaveAs(stream)
        End Using
    End Sub

    ''' <summary>The model code, then a line per parameter: menu, description, value, unit.</summary>
    Public Shared Sub downloadParametersTxt(parameters As IEnumerable(Of Parameter), codiceModello As String, idModello As Long, fileName As String)
        File.WriteAllLines(fileName, {codiceModello}.Concat(parameters.Select(Function(p) String.Join(vbTab, p.DescrizioneMenu, p.Descrizione, valueText(p, CultureInfo.InvariantCulture), p.UM))))
    End Sub

    ''' <summary>For a fixed-width font: model, device, date, then the parameters in columns.</summary>
    Public Shared Sub downloadParametersTxtPrintable(parameters As IEnumerable(Of Parameter), codiceModello As String, idModello As Long, idDispositivo As Long, culture As String, fileName As String)
        Dim format = CultureInfo.GetCultureInfo(If(culture, Model.DEFAULT_CULTURE))
        Const COLUMNS = "{0,-20}{1,-36}{2,12}  {3}"
        File.WriteAllLines(fileName, {$"Model: {codiceModello}    Device: {idDispositivo}    Date: {Date.Now.ToString("g", format)}", "", String.Format(COLUMNS, "Menu", "Description", "Value", "Unit")}.Concat(
                           parameters.Select(Function(p) String.Format(COLUMNS, p.DescrizioneMenu, p.Descrizione, valueText(p, format), p.UM).TrimEnd())))
    End Sub

    Private Shared Function valueText(parameter As Parameter, format As IFormatProvider) As String
        If parameter.Valore Is Nothing Then Return String.Empty
        Return If(parameter.Valori.FirstOrDefault(Function(v) v.Key = parameter.Valore.Value).Value, parameter.Valore.Value.ToString($"F{parameter.Precisione}", format))
    End Function
End Class
