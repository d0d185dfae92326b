Public Class ComboboxListValue
    Public Property Valore As Double
    Public Property Descrizione As String
End Class
