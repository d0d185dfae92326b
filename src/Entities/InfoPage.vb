Imports System.IO

''' <summary>
''' The device's info page: eight rows of 20 characters, saved in the project as Infopage.ipg
''' (plain text, one row a line).
''' </summary>
Public Class InfoPage
    Public Property Row1 As String = String.Empty
    Public Property Row2 As String = String.Empty
    Public Property Row3 As String = String.Empty
    Public Property Row4 As String = String.Empty
    Public Property Row5 As String = String.Empty
    Public Property Row6 As String = String.Empty
    Public Property Row7 As String = String.Empty
    Public Property Row8 As String = String.Empty

    Public Sub save(path As String)
        File.WriteAllLines(path, {Row1, Row2, Row3, Row4, Row5, Row6, Row7, Row8})
    End Sub

    ''' <summary>
    ''' The page saved in path; a missing file gives eight empty rows.
    ''' </summary>
    Public Shared Function load(path As String) As InfoPage
        Dim page As New InfoPage
        If File.Exists(path) Then
            Dim lines = File.ReadAllLines(path)
            page.Row1 = lines(0)
            page.Row2 = lines(1)
            page.Row3 = lines(2)
            page.Row4 = lines(3)
            page.Row5 = lines(4)
            page.Row6 = lines(5)
            page.Row7 = lines(6)
            page.Row8 = lines(7)
        End If
        Return page
    End Function
End Class
