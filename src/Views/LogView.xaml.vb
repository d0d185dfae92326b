''' <summary>
''' The Offline log screen (ViewName "Log").
''' </summary>
Class LogView
End Class
