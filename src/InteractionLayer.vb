''' <summary>
''' What all screens share: the texts of the user's culture and the current channel, device, chart
''' and data log.
''' </summary>
Public Class InteractionLayer
    Public Property UserDefaultSaveFolder As String
    Public Property Channel As Channel
    Public Property Device As Device
    Public Property Chart As Chart
    Public Property DataLog As DataView
    Public Property DeviceLanguages As DeviceLanguages

    Public ReadOnly Property ApplicationTitle As String
        Get
            Return "SynergyXpress"
        End Get
    End Property

    Public Function getResource(id As String) As String
        Return id
    End Function

    Public Function getEnumeratorDescription(idEnumerator As Long, value As Double) As String
        Return value.ToString()
    End Function
End Class
