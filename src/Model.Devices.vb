Imports System.Reflection

Partial Public Class Model
    ''' <summary>
    ''' The models of the database: id and model code.
    ''' </summary>
    Public Shared Function selectModelli() As List(Of KeyValuePair(Of Long, String))
        Try
            Dim models As New List(Of KeyValuePair(Of Long, String))
            Using connection = openConnection()
                Using command = createCommand(connection, "SELECT IdModello, CodiceModello FROM Models ORDER BY CodiceModello")
                    Using reader = command.ExecuteReader()
                        While reader.Read()
                            models.Add(New KeyValuePair(Of Long, String)(CLng(reader("IdModello")), CStr(reader("CodiceModello"))))
                        End While
                    End Using
                End Using
            End Using
            Return models
        Catch ex As Exception
            _log.Error($"{Common.Utility.whoIAm(MethodBase.GetCurrentMethod())} {ex.Message}{vbCrLf}{ex.StackTrace}")
            Return Nothing
        End Try
    End Function
End Class
