''' <summary>
''' The user of the program: the culture of the texts and the authentication of the program itself.
''' </summary>
Public Class User
    Public Property Culture As String = Model.DEFAULT_CULTURE

    Public Function IsAuthenticated() As Boolean
        Return False
    End Function
End Class
