Public Class Chart
End Class
