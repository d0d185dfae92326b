''' <summary>
''' The Alarms screen (ViewName "Alarms").
''' </summary>
Class AlarmsView
End Class
