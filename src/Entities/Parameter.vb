''' <summary>A parameter of the device (Tipo: NUM, ENUM one of Valori, PSW password) and its value.</summary>
Public Class Parameter
    Public Property DescrizioneMenu As String
    Public Property Descrizione As String
    Public Property Indirizzo As Integer
    Public Property NumeroRegistri As Integer
    Public Property Formato As Integer
    Public Property Scala As Double
    Public Property UM As String
    Public Property Precisione As Integer
    Public Property Tipo As String
    Public Property ValoreMin As Double?
    Public Property ValoreMax As Double?
    Public Property LivelloPsw As Integer
    Public Property Valori As List(Of KeyValuePair(Of Double, String))
    Public Property IsEditable As Boolean

    Private _valore As Double?
    ''' <summary>An editable parameter refuses a value outside its limits.</summary>
    Public Property Valore As Double?
        Get
            Return _valore
        End Get
        Set(value As Double?)
            If IsEditable AndAlso (value < ValoreMin OrElse value > ValoreMax) Then Throw New ArgumentOutOfRangeException("Valore", $"{ValoreMin} - {ValoreMax}")
            _valore = value
        End Set
    End Property
End Class
