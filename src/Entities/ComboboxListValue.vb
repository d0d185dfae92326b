''' <summary>
''' A value of a list that a combo box offers, with its description.
''' </summary>
Public Class ComboboxListValue
    Public Property Value As Long
    Public Property Description As String
End Class
