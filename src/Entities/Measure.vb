''' <summary>
''' A measure of a model with its texts, its order and new line where listed, IsSelected in a chart.
''' </summary>
Public Class Measure
    Public Property IdMisura As Long
    Public Property Indirizzo As Integer
    Public Property NumeroRegistri As Integer
    Public Property Formato As ModbusProtocol.Constants.DATA_FORMAT
    Public Property Scala As Double
    Public Property UM As String
    Public Property Precisione As Integer
    Public Property TipoIndicatore As String
    Public Property FondoScala As Long?
    Public Property IndicatoreDefault As String
    Public Property IdEnumeratore As Long?
    Public Property Descrizione As String
    Public Property DescrizioneBreve As String
    Public Property Ordine As Integer
    Public Property NuovaRiga As Boolean
    Public Property IsSelected As Boolean
End Class
