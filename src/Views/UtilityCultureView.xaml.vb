''' <summary>
''' The Culture screen (ViewName "UtilityCulture").
''' </summary>
Class UtilityCultureView
End Class
