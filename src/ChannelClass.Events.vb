Imports ModbusProtocol

Partial Public Class ChannelClass
    ''' <summary>
    ''' Messages(0): the event count; Messages(1…): the records (none when the count is 0).
    ''' </summary>
    Private Sub buildEventRead(item As QueueItem)
        send(item, readRegisters(RegisterMap.EVENT_COUNT, 1))
        Dim count As Message = item.Messages(0)
        If count.AnswerP Is Nothing OrElse count.AnswerP.Data = 0 Then Return
        send(item, readRegisters(RegisterMap.EVENT_RECORDS, count.AnswerP.Data * RegisterMap.EVENT_RECORD_LENGTH))
    End Sub

    ''' <summary>
    ''' Messages(0): the alarm bit registers.
    ''' </summary>
    Private Sub buildAlarmRead(item As QueueItem)
        send(item, readRegisters(RegisterMap.ALARM_BITS, RegisterMap.ALARM_REGISTERS))
    End Sub
End Class
