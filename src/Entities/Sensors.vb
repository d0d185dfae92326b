''' <summary>
''' The five sensor tables of a device, saved in the project as Sensors.sns.
''' </summary>
Public Class Sensors
    Public Property Press As New Sensor
    Public Property Temp As New Sensor
    Public Property Fuel As New Sensor
    Public Property AUX As New Sensor
    Public Property AUX2 As New Sensor

    Public Sub New(device As Device)
    End Sub

    Public Sub load(fileName As String, culture As String)
    End Sub

    Public Sub save(fileName As String)
    End Sub
End Class
