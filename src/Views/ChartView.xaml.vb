''' <summary>
''' The Chart screen (ViewName "Chart").
''' </summary>
Class ChartView
End Class
