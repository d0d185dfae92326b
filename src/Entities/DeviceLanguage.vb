''' <summary>
''' A culture the texts are kept in: its name (e.g. "it-IT") and description.
''' </summary>
Public Class DeviceLanguage
    Public Property CultureName As String
    Public Property Description As String
End Class
