''' <summary>
''' The Parameters screen (ViewName "Parameters").
''' </summary>
Class ParametersView
End Class
