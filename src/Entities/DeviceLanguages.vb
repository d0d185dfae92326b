Public Class DeviceLanguages
End Class
