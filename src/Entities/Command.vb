''' <summary>
''' A command of the device model.
''' </summary>
Public Class Command
    Public Property Codice As Integer
    Public Property Descrizione As String
    Public Property RebootRequest As Boolean
End Class
