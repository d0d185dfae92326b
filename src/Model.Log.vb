Imports System.Collections.ObjectModel
Imports System.Reflection

Partial Public Class Model
    ''' <summary>The values of a named list (Enumerators.Nome) described in the culture.</summary>
    Public Shared Function selectElencoValori(culture As String, listName As String) As ObservableCollection(Of ComboboxListValue)
        Try
            Dim values As New ObservableCollection(Of ComboboxListValue)
            Using connection = openConnection()
                Using command = createCommand(connection, "SELECT v.Valore, COALESCE(c.Descrizione, v.Descrizione) AS Testo FROM Enumerators e JOIN EnumeratorValues v USING (IdEnumeratore) " &
                                              "LEFT JOIN EnumeratorValues c ON c.IdEnumeratore = v.IdEnumeratore AND c.Valore = v.Valore AND c.Culture = $culture WHERE e.Nome = $name AND v.Culture = $defaultCulture ORDER BY v.Valore",
                                              "$name", listName, "$culture", culture, "$defaultCulture", DEFAULT_CULTURE)
                    Using reader = command.ExecuteReader()
                        While reader.Read()
                            values.Add(New ComboboxListValue With {.Value = CLng(reader("Valore")), .Description = CStr(reader("Testo"))})
                        End While
                    End Using
                End Using
            End Using
            Return values
        Catch ex As Exception
            _log.Error($"{Common.Utility.whoIAm(MethodBase.GetCurrentMethod())} {ex.Message}{vbCrLf}{ex.StackTrace}")
            Return Nothing
        End Try
    End Function
End Class
