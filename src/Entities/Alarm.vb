Imports System.Collections.ObjectModel

''' <summary>
''' An active alarm of the device: its bit and the bit's text.
''' </summary>
Public Class Alarm
    Public Property Bit As Integer
    Public Property Text As String

    ''' <summary>
    ''' The active alarms (bits set) of an answered ALARM_READ with their texts of the model in the
    ''' culture; Nothing when there is no answer.
    ''' </summary>
    Public Shared Function fromAnswer(item As QueueItem, idModello As Long, culture As String) As ObservableCollection(Of Alarm)
        If item.Messages.Count = 0 OrElse item.Messages(0).AnswerP Is Nothing Then Return Nothing
        Dim buffer As Byte() = item.Messages(0).AnswerP.Buffer
        Dim alarms As New ObservableCollection(Of Alarm)
        For bit As Integer = 0 To buffer.Length * 8 - 1
            Dim register As Long = ModbusProtocol.Utility.convertToLong((bit \ 16) * 2, buffer, 2)
            If ((register >> (bit Mod 16)) And 1) = 1 Then
                alarms.Add(New Alarm With {.Bit = bit, .Text = Model.selectAlarmText(idModello, bit, culture)})
            End If
        Next
        Return alarms
    End Function
End Class
