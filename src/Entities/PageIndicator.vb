''' <summary>
''' A measure shown on a page of indicators (menus with id 1000 and above).
''' </summary>
Public Class PageIndicator
End Class
