Imports System.Collections.ObjectModel

Partial Public Class Model
    ''' <summary>The parameters of a menu of the model (-1: of all its menus).</summary>
    Public Shared Function selectParametri(idModello As Long, idMenuParametro As Long, culture As String) As List(Of Parameter)
        ' An $idMenu of -1 matches every menu through IN (-1, p.IdMenuParametro). Valori joins the
        ' enumerator's "value=description" pairs with '|'. The culture is chosen per enumerator as
        ' a whole: it uses $culture if that enumerator has any row in it, otherwise
        ' DEFAULT_CULTURE. Each pair is split at its first '=', so "1=On|2=Off" gives (1, "On")
        ' and (2, "Off"). A parameter with no enumerator gets NULL, which becomes an empty list.
        ' Results are ordered by menu, then by parameter Ordine.
        Return selectList(New List(Of Parameter), $"SELECT p.*, {textOf("ParameterDescriptions", "IdParametro", "p.IdParametro")} AS Testo, {textOf("ParameterMenuDescriptions", "IdMenuParametro", "p.IdMenuParametro")} AS TestoMenu, " &
                "(SELECT group_concat(Valore || '=' || Descrizione, '|') FROM EnumeratorValues v WHERE v.IdEnumeratore = p.IdEnumeratore AND v.Culture = COALESCE((SELECT Culture FROM EnumeratorValues WHERE IdEnumeratore = p.IdEnumeratore AND Culture = $culture LIMIT 1), $defaultCulture)) AS Valori " &
                "FROM Parameters p JOIN ParameterMenus m ON m.IdMenuParametro = p.IdMenuParametro WHERE m.IdModello = $idModello AND $idMenu IN (-1, p.IdMenuParametro) ORDER BY m.Ordine, m.IdMenuParametro, p.Ordine",
            Function(r) New Parameter With {.DescrizioneMenu = r("TestoMenu").ToString(), .Descrizione = r("Testo").ToString(), .Indirizzo = r("Indirizzo"),
                .NumeroRegistri = r("NumeroRegistri"), .Formato = r("Formato"), .Scala = r("Scala"), .UM = r("UM"), .Precisione = r("Precisione"),
                .Tipo = r("Tipo"), .ValoreMin = nullableDouble(r("ValoreMin")), .ValoreMax = nullableDouble(r("ValoreMax")),
                .LivelloPsw = r("LivelloPsw"), .Valori = r("Valori").ToString().Split({"|"c}, StringSplitOptions.RemoveEmptyEntries).
                    Select(Function(v) New KeyValuePair(Of Double, String)(v.Split("="c)(0), v.Substring(v.IndexOf("="c) + 1))).ToList()},
            withCulture(culture, "$idModello", idModello, "$idMenu", idMenuParametro))
    End Function

    ''' <summary>
    ''' Returns Nothing for a NULL column, so ValoreMin and ValoreMax stay unset rather than
    ''' becoming 0.
    ''' </summary>
    Private Shared Function nullableDouble(value As Object) As Double?
        If IsDBNull(value) Then Return Nothing
        Return CDbl(value)
    End Function

    Public Shared Function selectComandi(idModello As Long, culture As String) As ObservableCollection(Of Command)
        ' Commands are listed in Ordine order. Any nonzero RebootRequest counts as true, and the
        ' text falls back to DEFAULT_CULTURE.
        Return selectList(New ObservableCollection(Of Command), $"SELECT Codice, RebootRequest, {textOf("CommandDescriptions", "IdComando", "c.IdComando")} AS Testo FROM Commands c WHERE IdModello = $idModello ORDER BY Ordine",
            Function(r) New Command With {.Codice = r("Codice"), .RebootRequest = CLng(r("RebootRequest")) <> 0, .Descrizione = r("Testo").ToString()},
            withCulture(culture, "$idModello", idModello))
    End Function
End Class
