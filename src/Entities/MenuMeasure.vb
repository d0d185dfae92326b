''' <summary>
''' A menu of the measure page; ids of 1000 and above are pages of indicators.
''' </summary>
Public Class MenuMeasure
    Public Property IdMenuMeasure As Long
    Public Property IdMenuPagina As Long
    Public Property Descrizione As String
End Class
