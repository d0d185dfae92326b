''' <summary>
''' A command of the device model.
''' </summary>
Public Class Command
    Public Property RebootRequest As Boolean
End Class
