''' <summary>
''' What all screens share: the texts of the user's culture and the current channel, device, chart
''' and data log.
''' </summary>
Public Class InteractionLayer
    ''' <summary>The user's culture name, e.g. "en-US".</summary>
    Public Property Culture As String
    Public Property UserDefaultSaveFolder As String
    Public Property Channel As Channel
    Public Property Device As Device
    Public Property Chart As Chart
    Public Property DataLog As DataView
    Public Property DeviceLanguages As DeviceLanguages

    Public Sub New(culture As String)
        Me.Culture = culture
    End Sub

    Public ReadOnly Property ApplicationTitle As String
        Get
            Return "SynergyXpress"
        End Get
    End Property

    ''' <summary>
    ''' The text of the resource id in the user's culture (else in en-US, else the id itself).
    ''' </summary>
    Public Function getResource(id As String) As String
        Return If(Model.selectResource(id, Culture), id)
    End Function

    ''' <summary>
    ''' The description of a value of an enumerator in the user's culture (else the value itself).
    ''' </summary>
    Public Function getEnumeratorDescription(idEnumerator As Long, value As Double) As String
        Return If(Model.selectEnumeratorDescription(idEnumerator, value, Culture), value.ToString())
    End Function
End Class
