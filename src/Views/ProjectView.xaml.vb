''' <summary>
''' The project files and the clock of the device, shown on the Device screen.
''' </summary>
Class ProjectView
End Class
