''' <summary>
''' The Events screen (ViewName "Events").
''' </summary>
Class EventsView
End Class
