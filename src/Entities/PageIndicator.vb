''' <summary>
''' A measure shown on a page of indicators (menus with id 1000 and above).
''' </summary>
Public Class PageIndicator
    Public Property IdMisura As Long
    ''' <summary>The indicator letter, as Measures.TipoIndicatore (E, L, N, G, R, Z, F...).</summary>
    Public Property IndicatorType As String
    Public Property IndicatorOrder As Integer
    Public Property IndicatorNewLine As Boolean
End Class
