''' <summary>
''' The main window: the menu, the screen of the view model's ViewName and the status bar.
''' </summary>
Class MainWindow
End Class
