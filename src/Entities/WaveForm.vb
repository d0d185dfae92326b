''' <summary>
''' One waveform recorded by the device: its date and three phases.
''' </summary>
Public Class WaveForm
    Public Property NumWave As Integer
    Public Property DateOnda As Date
    Public Property OndaL1Points As Byte()
    Public Property OndaL2Points As Byte()
    Public Property OndaL3Points As Byte()
    Public Property OndaL1DataPoints As List(Of OxyPlot.DataPoint)
    Public Property OndaL2DataPoints As List(Of OxyPlot.DataPoint)
    Public Property OndaL3DataPoints As List(Of OxyPlot.DataPoint)
    Public Property IsEmpty As Boolean = True

    Public Sub New(numWave As Integer)
        Me.NumWave = numWave
    End Sub
End Class
