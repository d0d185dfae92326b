Public Class FileSelector
End Class
