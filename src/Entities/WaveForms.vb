''' <summary>
''' The waveforms of a device read from its log memory.
''' </summary>
Public Class WaveForms
    Public Property BaseAddress As Integer
    Public Property StartComplexMeasure As ComplexMeasure
    Public Property WaveFormList As New List(Of WaveForm)

    Public Sub New(device As Device)
    End Sub

    Public Function UpdateLineSeriesFromValues(points As Byte()) As List(Of OxyPlot.DataPoint)
        Return Nothing
    End Function
End Class
