''' <summary>
''' The Trend screen (ViewName "Trend").
''' </summary>
Class TrendView
End Class
