''' <summary>
''' A measure of the device's offline data log, as the database describes it.
''' </summary>
Public Class MeasureOffline
    Public Property IdDispositivo As Long
    Public Property IdMisura As Long
    Public Property IdMisuraEnumeratore As Long?
    Public Property IndiceMisura As Integer
    Public Property Lunghezza As Integer
    Public Property Formato As ModbusProtocol.Constants.DATA_FORMAT
    Public Property Mask As String = String.Empty
    Public Property Scala As Double = 1
    Public Property Precisione As String
    Public Property Descrizione As String
End Class
