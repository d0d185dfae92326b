Public Class EventDevice
End Class
