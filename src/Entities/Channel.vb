Public Class Channel
End Class
