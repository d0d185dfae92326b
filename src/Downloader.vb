Imports System.Collections.ObjectModel

''' <summary>
''' Writes the files that the user downloads: offline log tables and parameter lists.
''' </summary>
Public Class Downloader
    Public Shared Sub downloadLogOfflineTxt(measures As ObservableCollection(Of MeasureOffline), table As DataTable, fileName As String)
    End Sub

    Public Shared Sub downloadLogOfflineXls(idDispositivo As Long, measures As ObservableCollection(Of MeasureOffline), table As DataTable, fileName As String, dateFrom As Date?, dateTo As Date?)
    End Sub

    Public Shared Sub downloadLogOfflineBuiltInMemXls(idDispositivo As Long, measures As ObservableCollection(Of MeasureOffline), table As DataTable, fileName As String)
    End Sub

    Public Shared Sub downloadParametersTxt(parameters As IEnumerable(Of Parameter), codiceModello As String, idModello As Long, fileName As String)
    End Sub

    Public Shared Sub downloadParametersTxtPrintable(parameters As IEnumerable(Of Parameter), codiceModello As String, idModello As Long, idDispositivo As Long, culture As String, fileName As String)
    End Sub
End Class
