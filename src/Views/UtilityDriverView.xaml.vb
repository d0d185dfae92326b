''' <summary>
''' The Drivers screen (ViewName "UtilityDriver").
''' </summary>
Class UtilityDriverView
End Class
