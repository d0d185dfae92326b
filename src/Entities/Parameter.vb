''' <summary>
''' A parameter of the device, as the database describes it.
''' </summary>
Public Class Parameter
    Public Property ValoreMax As Double?
End Class
