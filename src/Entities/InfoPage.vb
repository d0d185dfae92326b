''' <summary>
''' The device's info page: eight rows of 20 characters, saved in the project as Infopage.ipg.
''' </summary>
Public Class InfoPage
    Public Property Row1 As String
    Public Property Row2 As String
    Public Property Row3 As String
    Public Property Row4 As String
    Public Property Row5 As String
    Public Property Row6 As String
    Public Property Row7 As String
    Public Property Row8 As String

    Public Sub save(path As String)
    End Sub
End Class
