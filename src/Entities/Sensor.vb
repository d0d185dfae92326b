''' <summary>
''' One sensor table: four rows of samples and a label per row.
''' </summary>
Public Class Sensor
    Public Property NumSamples As Integer
    Public Property Row1 As Integer()
    Public Property Row2 As Integer()
    Public Property Row3 As Integer()
    Public Property Row4 As Integer()
    Public Property RowLabel1 As String
    Public Property RowLabel2 As String
    Public Property RowLabel3 As String
    Public Property RowLabel4 As String
End Class
