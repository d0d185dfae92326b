Imports System.Collections.ObjectModel

''' <summary>
''' Reads and writes the program's SQLite database.
''' </summary>
Partial Public Class Model
    Public Shared Function selectMisuraOffline(idDispositivo As Long, idElenco As Long, fattore As Short, culture As String) As MeasureOffline
        Return Nothing
    End Function

    Public Shared Function selectElencoDescrizione(culture As String, listName As String, value As Long) As String
        Return Nothing
    End Function

    Public Shared Function selectDispositivoByIdDispositivo(idDispositivo As Long) As Device
        Return Nothing
    End Function

    Public Shared Function selectPaginaIndicatori(idDispositivo As Long, idPageIndicators As Long) As List(Of PageIndicator)
        Return Nothing
    End Function

    Public Shared Function selectMenuParametro(idDispositivo As Long, culture As String) As ObservableCollection(Of MenuParameter)
        Return Nothing
    End Function

    ''' <summary>
    ''' The id of the model whose numeric code the device answered with, or Nothing when no model has it.
    ''' </summary>
    Public Shared Function selectIdModelloByCodice(codiceNumerico As Long) As Long?
        Return Nothing
    End Function

    Public Shared Function selectCanaleByIdCanale(idCanale As Long) As Channel
        Return Nothing
    End Function
End Class
