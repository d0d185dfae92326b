Public Class ComboboxListValue
End Class
