Partial Public Class Model
    ''' <summary>
    ''' The text of an event code of the model in the culture (else in DEFAULT_CULTURE), or Nothing.
    ''' </summary>
    Public Shared Function selectEventText(idModello As Long, codice As Integer, culture As String) As String
        Return selectModelText("EventTexts", "Codice", idModello, codice, culture)
    End Function

    ''' <summary>
    ''' The text of an alarm bit of the model in the culture (else in DEFAULT_CULTURE), or Nothing.
    ''' </summary>
    Public Shared Function selectAlarmText(idModello As Long, bit As Integer, culture As String) As String
        Return selectModelText("AlarmTexts", "Bit", idModello, bit, culture)
    End Function

    Private Shared Function selectModelText(table As String, keyColumn As String, idModello As Long, key As Integer, culture As String) As String
        Return TryCast(selectValue($"SELECT {textOf(table, $"IdModello = $idModello AND {keyColumn}", "$key")}",
                                   withCulture(culture, "$idModello", idModello, "$key", key), $"selectModelText {table}"), String)
    End Function

    ''' <summary>
    ''' The cultures the texts are kept in.
    ''' </summary>
    Public Shared Function selectCultures() As DeviceLanguages
        Return selectList(New DeviceLanguages, "SELECT Culture, Descrizione FROM Cultures ORDER BY Descrizione",
            Function(r) New DeviceLanguage With {.CultureName = CStr(r("Culture")), .Description = CStr(r("Descrizione"))}, {})
    End Function
End Class
