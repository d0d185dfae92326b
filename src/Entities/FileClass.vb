Public Class FileClass
End Class
