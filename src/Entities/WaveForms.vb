''' <summary>
''' The waveforms of a device read from its log memory.
''' </summary>
Public Class WaveForms
    Public Property BaseAddress As Integer
    Public Property StartComplexMeasure As ComplexMeasure
    Public Property WaveFormList As New List(Of WaveForm)

    ''' <summary>
    ''' Nothing of the device is needed: the handlers set BaseAddress and fill WaveFormList.
    ''' </summary>
    Public Sub New(device As Device)
    End Sub

    ''' <summary>
    ''' One point per sample: x is the sample's index, y the sample read as a signed byte
    ''' (128 gives -128, 255 gives -1).
    ''' </summary>
    Public Function UpdateLineSeriesFromValues(points As Byte()) As List(Of OxyPlot.DataPoint)
        Dim result As New List(Of OxyPlot.DataPoint)
        For i As Integer = 0 To points.Length - 1
            result.Add(New OxyPlot.DataPoint(i, If(points(i) > 127, CInt(points(i)) - 256, CInt(points(i)))))
        Next
        Return result
    End Function
End Class
