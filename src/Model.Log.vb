Imports System.Collections.ObjectModel

Partial Public Class Model
    ''' <summary>The values of a named list (Enumerators.Nome) described in the culture.</summary>
    Public Shared Function selectElencoValori(culture As String, listName As String) As ObservableCollection(Of ComboboxListValue)
        ' Only values that have a row in DEFAULT_CULTURE are listed, ordered by Valore. The
        ' culture's row, when one exists, supplies only the text. A value present solely in
        ' another culture never appears. On error the result is Nothing.
        Return selectList(New ObservableCollection(Of ComboboxListValue), "SELECT v.Valore, COALESCE(c.Descrizione, v.Descrizione) AS Testo FROM Enumerators e JOIN EnumeratorValues v USING (IdEnumeratore) " &
            "LEFT JOIN EnumeratorValues c ON c.IdEnumeratore = v.IdEnumeratore AND c.Valore = v.Valore AND c.Culture = $culture WHERE e.Nome = $name AND v.Culture = $defaultCulture ORDER BY v.Valore",
            Function(r) New ComboboxListValue With {.Value = CLng(r("Valore")), .Description = CStr(r("Testo"))}, withCulture(culture, "$name", listName))
    End Function
End Class
