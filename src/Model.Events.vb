Imports System.Reflection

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
        Try
            Using connection = openConnection()
                Using command = createCommand(connection, $"SELECT Descrizione FROM {table} WHERE IdModello = $idModello AND {keyColumn} = $key AND Culture IN ($culture, $defaultCulture) ORDER BY Culture = $culture DESC LIMIT 1",
                                              "$idModello", idModello, "$key", key, "$culture", culture, "$defaultCulture", DEFAULT_CULTURE)
                    Return CType(command.ExecuteScalar(), String)
                End Using
            End Using
        Catch ex As Exception
            _log.Error($"{Common.Utility.whoIAm(MethodBase.GetCurrentMethod())} {table} {ex.Message}{vbCrLf}{ex.StackTrace}")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The cultures the texts are kept in.
    ''' </summary>
    Public Shared Function selectCultures() As DeviceLanguages
        Try
            Dim languages As New DeviceLanguages
            Using connection = openConnection()
                Using command = createCommand(connection, "SELECT Culture, Descrizione FROM Cultures ORDER BY Descrizione")
                    Using reader = command.ExecuteReader()
                        While reader.Read()
                            languages.Add(New DeviceLanguage With {.CultureName = CStr(reader("Culture")), .Description = CStr(reader("Descrizione"))})
                        End While
                    End Using
                End Using
            End Using
            Return languages
        Catch ex As Exception
            _log.Error($"{Common.Utility.whoIAm(MethodBase.GetCurrentMethod())} {ex.Message}{vbCrLf}{ex.StackTrace}")
            Return Nothing
        End Try
    End Function
End Class
