''' <summary>
''' The Monitoring screen (ViewName "Monitoring").
''' </summary>
Class MonitoringView
End Class
