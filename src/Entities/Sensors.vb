Imports System.IO

''' <summary>
''' The five sensor tables of a device, saved in the project as Sensors.sns: plain text, per sensor
''' its name, its four labels and its four rows (values separated by ";"), one a line.
''' </summary>
Public Class Sensors
    Public Property Press As Sensor
    Public Property Temp As Sensor
    Public Property Fuel As Sensor
    Public Property AUX As Sensor
    Public Property AUX2 As Sensor

    Public Sub New(device As Device)
        Press = newSensor(device.PressSensorTableLenCfg)
        Temp = newSensor(device.TempSensorTableLenCfg)
        Fuel = newSensor(device.FuelSensorTableLenCfg)
        AUX = newSensor(device.AuxSensorTableLenCfg)
        AUX2 = newSensor(device.Aux2SensorTableLenCfg)
    End Sub

    ''' <summary>
    ''' A sensor of tableLength zeros a row and empty labels. NumSamples is the last index of a row,
    ''' as manageSensRead uses it.
    ''' </summary>
    Private Shared Function newSensor(tableLength As Integer) As Sensor
        Dim last As Integer = tableLength - 1
        Return New Sensor With {.NumSamples = last,
            .Row1 = New Integer(last) {}, .Row2 = New Integer(last) {}, .Row3 = New Integer(last) {}, .Row4 = New Integer(last) {},
            .RowLabel1 = String.Empty, .RowLabel2 = String.Empty, .RowLabel3 = String.Empty, .RowLabel4 = String.Empty}
    End Function

    ''' <summary>
    ''' Reads the labels and rows saved in fileName; a missing file leaves the defaults.
    ''' culture is not used: the labels come from the file or from the device.
    ''' </summary>
    Public Sub load(fileName As String, culture As String)
        If Not File.Exists(fileName) Then Exit Sub
        Dim lines = File.ReadAllLines(fileName)
        Dim index As Integer = 0
        For Each sensor In {Press, Temp, Fuel, AUX, AUX2}
            ' lines(index) is the sensor's name.
            sensor.RowLabel1 = lines(index + 1)
            sensor.RowLabel2 = lines(index + 2)
            sensor.RowLabel3 = lines(index + 3)
            sensor.RowLabel4 = lines(index + 4)
            sensor.Row1 = toRow(lines(index + 5))
            sensor.Row2 = toRow(lines(index + 6))
            sensor.Row3 = toRow(lines(index + 7))
            sensor.Row4 = toRow(lines(index + 8))
            index += 9
        Next
    End Sub

    Public Sub save(fileName As String)
        Dim lines As New List(Of String)
        Dim names = {"Press", "Temp", "Fuel", "AUX", "AUX2"}
        Dim sensorList = {Press, Temp, Fuel, AUX, AUX2}
        For i As Integer = 0 To sensorList.Length - 1
            With sensorList(i)
                lines.AddRange({names(i), .RowLabel1, .RowLabel2, .RowLabel3, .RowLabel4,
                                String.Join(";", .Row1), String.Join(";", .Row2), String.Join(";", .Row3), String.Join(";", .Row4)})
            End With
        Next
        File.WriteAllLines(fileName, lines)
    End Sub

    ''' <summary>
    ''' The values of a saved row line ("1;2;3"); an empty line gives an empty row.
    ''' </summary>
    Friend Shared Function toRow(line As String) As Integer()
        Return line.Split({";"c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(v) Integer.Parse(v)).ToArray()
    End Function
End Class
