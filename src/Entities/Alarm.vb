Public Class Alarm
End Class
