Imports ModbusProtocol

''' <summary>
''' The builders of the offline log and the waveforms.
''' </summary>
Partial Public Class ChannelClass
    ''' <summary>Messages 0-6: list ids, factors, type, start type, daylight saving, clock sync, interval.</summary>
    Private Sub readLogConfiguration(item As QueueItem)
        send(item, {(LOG_LIST_IDS, LOG_SLOTS), (LOG_FACTORS, LOG_SLOTS), (LOG_TYPE, 1), (LOG_START_TYPE, 1), (LOG_DAYLIGHT_SAVING_TIME, 1), (LOG_SYNC_WITH_CLOCK, 1), (LOG_SAMPLING_INTERVAL, 3)}.
            Select(Function(block) readRegisters(block.Item1, block.Item2)(0)).ToList())
    End Sub

    Private Sub writeLogSetting(item As QueueItem, address As Integer)
        send(item, writeRegisters(address, {CInt(item.Index1)}))
    End Sub

    Private Sub writeLogClock(item As QueueItem)
        send(item, writeRegisters(LOG_CLOCK, {CInt(item.Index1 >> 16), CInt(item.Index1 And &HFFFF)}))
    End Sub

    Private Sub writeLogConfiguration(item As QueueItem)
        send(item, writeRegisters(LOG_SAMPLING_INTERVAL, {CInt(item.Index1 \ 3600), CInt((item.Index1 Mod 3600) \ 60), CInt(item.Index1 Mod 60), 1}))
    End Sub

    ''' <summary>The record registers: Messages(3) the oldest record, (6) the address of record 0.</summary>
    Private Sub readLogPointers(item As QueueItem)
        send(item, Enumerable.Range(LOG_RECORD_COUNT, 7).Select(Function(address) readRegisters(address, 1)(0)).ToList())
    End Sub

    ''' <summary>One message per record whose time is in [DateFrom, DateTo], from every record read.</summary>
    Private Sub readLogRecords(item As QueueItem)
        Dim log As Integer() = logPointers()
        send(item, Enumerable.Range(0, log(0)).Select(Function(k) readRegisters(CInt(item.Index2 + ((item.Index1 + k) Mod log(0)) * log(1)), log(1))(0)).ToList())
        item.Messages.RemoveAll(Function(m) Utility.fromS1990ToDate(m.AnswerP.Buffer, 0, 4) < item.DateFrom.Value OrElse Utility.fromS1990ToDate(m.AnswerP.Buffer, 0, 4) > item.DateTo.Value)
    End Sub

    ''' <summary>Every record, newest first: a write of its index to LOG_RECORD_INDEX, then a read of it.</summary>
    Private Sub readLogBuiltInMemory(item As QueueItem)
        Dim log As Integer() = logPointers()
        Dim messages As New List(Of Message)
        For k As Integer = log(0) - 1 To 0 Step -1
            Dim index As Integer = (log(3) + k) Mod log(0)
            messages.AddRange(writeRegisters(LOG_RECORD_INDEX, {index}))
            messages.AddRange(readRegisters(log(6) + index * log(1), log(1)))
        Next
        send(item, messages)
    End Sub

    ''' <summary>Messages(0) the count, then the headers or phases L1, L2, L3 of every slot (255) or one waveform.</summary>
    Private Sub readWaveForms(item As QueueItem)
        send(item, readRegisters(WAVEFORM_COUNT, 1))
        If item.Type = QueueItem.ITEM_TYPE.LOG_OFFLINE_READ_HEADER_DATE_WAVEFORM Then
            send(item, Enumerable.Range(0, WAVEFORM_SLOTS).Select(Function(n) readRegisters(item.BaseWaveFormAddress + n * WAVEFORM_LENGTH, WAVEFORM_HEADER_LENGTH)(0)).ToList())
            Return
        End If
        Dim numbers As IEnumerable(Of Integer) = If(item.NumWaveFormToRead = 255, Enumerable.Range(1, WAVEFORM_SLOTS), {item.NumWaveFormToRead})
        send(item, numbers.SelectMany(Function(n) Enumerable.Range(0, 3).Select(Function(phase) readRegisters(item.BaseWaveFormAddress + (n - 1) * WAVEFORM_LENGTH + WAVEFORM_HEADER_LENGTH + phase * WAVEFORM_POINTS, item.ComplexMeasure.AnswerReadingLength)(0))).ToList())
    End Sub

    Private Function logPointers() As Integer()
        Dim message As Message = readRegisters(LOG_RECORD_COUNT, 7)(0)
        transmit(message)
        Return Enumerable.Range(0, 7).Select(Function(i) CInt(Utility.convertToLong(i * 2, message.AnswerP.Buffer, 2))).ToArray()
    End Function
End Class
