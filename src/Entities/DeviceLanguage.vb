Public Class DeviceLanguage
End Class
