''' <summary>
''' The Device screen (ViewName "Device").
''' </summary>
Class DeviceView
End Class
