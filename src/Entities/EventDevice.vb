Imports System.Collections.ObjectModel

''' <summary>
''' An event recorded by the device: when, its code and the code's text.
''' </summary>
Public Class EventDevice
    Public Property Time As Date
    Public Property Code As Integer
    Public Property Text As String

    ''' <summary>
    ''' The events of an answered EVENT_READ with their texts of the model in the culture;
    ''' Nothing when a message has no answer.
    ''' </summary>
    Public Shared Function fromAnswer(item As QueueItem, idModello As Long, culture As String) As ObservableCollection(Of EventDevice)
        If item.Messages.Any(Function(m) m.AnswerP Is Nothing) Then Return Nothing
        ' The records may be split over several messages.
        Dim bytes As Byte() = item.Messages.Skip(1).SelectMany(Function(m) m.AnswerP.Buffer).ToArray()
        Dim events As New ObservableCollection(Of EventDevice)
        For offset As Integer = 0 To bytes.Length - 1 Step RegisterMap.EVENT_RECORD_LENGTH * 2
            Dim code As Integer = CInt(ModbusProtocol.Utility.convertToLong(offset, bytes, 2))
            events.Add(New EventDevice With {
                .Code = code,
                .Time = ModbusProtocol.Utility.fromS1990ToDate(bytes, offset + 2, 4),
                .Text = Model.selectEventText(idModello, code, culture)})
        Next
        Return events
    End Function
End Class
