''' <summary>
''' The Commands screen (ViewName "Commands").
''' </summary>
Class CommandsView
End Class
