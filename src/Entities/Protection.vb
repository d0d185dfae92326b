''' <summary>
''' The thermal protection curves: four rows of 32 values, saved in the project as Protections.pro.
''' </summary>
Public Class Protection
    Public Property Row1 As Integer()
    Public Property Row2 As Integer()
    Public Property Row3 As Integer()
    Public Property Row4 As Integer()

    Public Sub load(fileName As String)
    End Sub

    Public Sub save(fileName As String)
    End Sub
End Class
