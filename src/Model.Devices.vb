Partial Public Class Model
    ''' <summary>
    ''' The models of the database: id and model code.
    ''' </summary>
    Public Shared Function selectModelli() As List(Of KeyValuePair(Of Long, String))
        Return selectList(New List(Of KeyValuePair(Of Long, String)), "SELECT IdModello, CodiceModello FROM Models ORDER BY CodiceModello",
            Function(r) New KeyValuePair(Of Long, String)(CLng(r("IdModello")), CStr(r("CodiceModello"))), {})
    End Function
End Class
