''' <summary>
''' The Home screen (ViewName "Home"): the logos and the image buttons to the other screens.
''' </summary>
Class HomeView
End Class
