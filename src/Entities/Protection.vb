Imports System.IO

''' <summary>
''' The thermal protection curves: four rows of 32 values, saved in the project as Protections.pro
''' (plain text, one row a line, values separated by ";").
''' </summary>
Public Class Protection
    Public Property Row1 As Integer() = New Integer(0 To 31) {}
    Public Property Row2 As Integer() = New Integer(0 To 31) {}
    Public Property Row3 As Integer() = New Integer(0 To 31) {}
    Public Property Row4 As Integer() = New Integer(0 To 31) {}

    ''' <summary>
    ''' Reads the rows saved in fileName; a missing file leaves the defaults.
    ''' </summary>
    Public Sub load(fileName As String)
        If Not File.Exists(fileName) Then Exit Sub
        Dim lines = File.ReadAllLines(fileName)
        Row1 = Sensors.toRow(lines(0))
        Row2 = Sensors.toRow(lines(1))
        Row3 = Sensors.toRow(lines(2))
        Row4 = Sensors.toRow(lines(3))
    End Sub

    Public Sub save(fileName As String)
        File.WriteAllLines(fileName, {String.Join(";", Row1), String.Join(";", Row2), String.Join(";", Row3), String.Join(";", Row4)})
    End Sub
End Class
