''' <summary>
''' A chart (trend) of a device: its name and the device's measures, IsSelected those it plots.
''' </summary>
Public Class Chart
    Public Property IdChart As Long
    Public Property IdDispositivo As Long
    Public Property Descrizione As String
    Public Property Measures As List(Of Measure)
End Class
