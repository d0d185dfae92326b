Imports System.Collections.ObjectModel
Imports System.Reflection

Partial Public Class Model
    ''' <summary>The parameters of a menu of the model (-1: of all its menus).</summary>
    Public Shared Function selectParametri(idModello As Long, idMenuParametro As Long, culture As String) As List(Of Parameter)
        Try
            Dim parameters As New List(Of Parameter)
            Using connection = openConnection(), command = createCommand(connection, $"SELECT p.*, {textOf("ParameterDescriptions", "IdParametro", "p.IdParametro")} AS Testo, {textOf("ParameterMenuDescriptions", "IdMenuParametro", "p.IdMenuParametro")} AS TestoMenu, " &
                    "(SELECT group_concat(Valore || '=' || Descrizione, '|') FROM EnumeratorValues v WHERE v.IdEnumeratore = p.IdEnumeratore AND v.Culture = COALESCE((SELECT Culture FROM EnumeratorValues WHERE IdEnumeratore = p.IdEnumeratore AND Culture = $culture LIMIT 1), $defaultCulture)) AS Valori " &
                    "FROM Parameters p JOIN ParameterMenus m ON m.IdMenuParametro = p.IdMenuParametro WHERE m.IdModello = $idModello AND $idMenu IN (-1, p.IdMenuParametro) ORDER BY m.Ordine, m.IdMenuParametro, p.Ordine",
                    "$idModello", idModello, "$idMenu", idMenuParametro, "$culture", culture, "$defaultCulture", DEFAULT_CULTURE), reader = command.ExecuteReader()
                While reader.Read()
                    parameters.Add(New Parameter With {.DescrizioneMenu = reader("TestoMenu").ToString(), .Descrizione = reader("Testo").ToString(), .Indirizzo = reader("Indirizzo"),
                        .NumeroRegistri = reader("NumeroRegistri"), .Formato = reader("Formato"), .Scala = reader("Scala"), .UM = reader("UM"), .Precisione = reader("Precisione"),
                        .Tipo = reader("Tipo"), .ValoreMin = nullableDouble(reader("ValoreMin")), .ValoreMax = nullableDouble(reader("ValoreMax")),
                        .LivelloPsw = reader("LivelloPsw"), .Valori = reader("Valori").ToString().Split({"|"c}, StringSplitOptions.RemoveEmptyEntries).
                            Select(Function(v) New KeyValuePair(Of Double, String)(v.Split("="c)(0), v.Substring(v.IndexOf("="c) + 1))).ToList()})
                End While
            End Using
            Return parameters
        Catch ex As Exception
            _log.Error($"{Common.Utility.whoIAm(MethodBase.GetCurrentMethod())} {ex.Message}{vbCrLf}{ex.StackTrace}")
            Return Nothing
        End Try
    End Function

    Private Shared Function nullableDouble(value As Object) As Double?
        If IsDBNull(value) Then Return Nothing
        Return CDbl(value)
    End Function

    Public Shared Function selectComandi(idModello As Long, culture As String) As ObservableCollection(Of Command)
        Try
            Dim commands As New ObservableCollection(Of Command)
            Using connection = openConnection(), command = createCommand(connection, $"SELECT Codice, RebootRequest, {textOf("CommandDescriptions", "IdComando", "c.IdComando")} AS Testo FROM Commands c WHERE IdModello = $idModello ORDER BY Ordine",
                    "$idModello", idModello, "$culture", culture, "$defaultCulture", DEFAULT_CULTURE), reader = command.ExecuteReader()
                While reader.Read()
                    commands.Add(New Command With {.Codice = reader("Codice"), .RebootRequest = CLng(reader("RebootRequest")) <> 0, .Descrizione = reader("Testo").ToString()})
                End While
            End Using
            Return commands
        Catch ex As Exception
            _log.Error($"{Common.Utility.whoIAm(MethodBase.GetCurrentMethod())} {ex.Message}{vbCrLf}{ex.StackTrace}")
            Return Nothing
        End Try
    End Function
End Class
