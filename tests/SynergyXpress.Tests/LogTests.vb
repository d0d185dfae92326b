Imports ModbusProtocol
Imports SynergyXpress.QueueItem
Imports SynergyXpress.RegisterMap
Imports Xunit

' The offline log requests of ChannelClass against the device stand-in.
Public Class LogTests
    <Fact>
    Public Sub ConfigurationReadGivesTheSevenMessagesInTheHandlersOrder()
        ' A configuration write runs before the read, in the same run.
        Dim item As New QueueItem(ITEM_TYPE.LOG_OFFLINE_READ_CONFIGURATION)
        TestDevice.run(New QueueItem(ITEM_TYPE.LOG_OFFLINE_WRITE_CONFIGURATION) With {.Index1 = 3900}, item)
        ' Seven messages, one per configuration register, come in this address order, and the
        ' handlers read them by position.
        Assert.Equal({LOG_LIST_IDS, LOG_FACTORS, LOG_TYPE, LOG_START_TYPE, LOG_DAYLIGHT_SAVING_TIME, LOG_SYNC_WITH_CLOCK, LOG_SAMPLING_INTERVAL}, item.Messages.Select(Function(m) m.Address))
        ' The first answer is a list of 2-byte measure ids: the first three name measures in the
        ' database and the fourth names none.
        Assert.Equal({"Current L1", "Active power", "Frequency", Nothing}, Enumerable.Range(0, 4).Select(
            Function(i) Model.selectMisuraOffline(1, Utility.convertToLong(i * 2, item.Messages(0).AnswerP.Buffer, 2), 0, "en-US")?.Descrizione))
        ' The sampling interval answer holds three 2-byte words, here 1, 5 and 0.
        Assert.Equal({1, 5, 0}, {0, 2, 4}.Select(Function(o) Utility.convertToInteger(o, item.Messages(6).AnswerP.Buffer, 2)))
    End Sub

    <Fact>
    Public Sub DateRangeReadingGivesTheRecordsInRange()
        Dim setting As New QueueItem(ITEM_TYPE.LOG_OFFLINE_SETTING_READING)
        TestDevice.run(setting)
        ' Messages 3 and 6 of the setting read supply the two indexes that a reading by dates
        ' needs.
        Dim day As New QueueItem(ITEM_TYPE.LOG_OFFLINE_READING) With {.Index1 = setting.Messages(3).Value, .Index2 = setting.Messages(6).Value, .DateFrom = #3/14/2024#, .DateTo = #3/14/2024 23:59:59#}
        ' The record stamped 10:40 (out of order) is kept by its time.
        Dim hour As New QueueItem(ITEM_TYPE.LOG_OFFLINE_READING) With {.Index1 = day.Index1, .Index2 = day.Index2, .DateFrom = #3/13/2024 10:30:00 AM#, .DateTo = #3/13/2024 11:30:00 AM#}
        ' Both readings run in one call, each with its own date range.
        TestDevice.run(day, hour)
        ' There is one message per record in range, and its first 4 bytes are the time in seconds
        ' from 1990: here 8 to 11 o'clock on 14 March.
        Assert.Equal(Enumerable.Range(8, 4).Select(Function(h) #3/14/2024#.AddHours(h)), day.Messages.Select(Function(m) Utility.fromS1990ToDate(m.AnswerP.Buffer, 0, 4)))
        Assert.Equal({#3/13/2024 10:40:00 AM#, #3/13/2024 11:00:00 AM#}, hour.Messages.Select(Function(m) Utility.fromS1990ToDate(m.AnswerP.Buffer, 0, 4)))
    End Sub

    <Fact>
    Public Sub BuiltInMemoryReadingAlternatesRequestAndAnswer()
        Dim item As New QueueItem(ITEM_TYPE.LOG_OFFLINE_READING_BUILT_IN_MEMORY)
        TestDevice.run(item)
        ' The 24 messages are 12 pairs, each a write and then the record read it selects.
        Assert.Equal(24, item.Messages.Count)
        For i As Integer = 0 To item.Messages.Count - 1 Step 2
            Assert.True(item.Messages(i).isRequestAndAnswerEqual())
            ' Each write is echoed, and the read after it starts at 7100 plus 8 registers per
            ' written index.
            Assert.Equal(7100 + item.Messages(i).Values(0) * 8, item.Messages(i + 1).Address)
        Next
        ' The first record read is dated 14 March 2024 at 11:00.
        Assert.Equal(#3/14/2024 11:00:00 AM#, Utility.fromS1990ToDate(item.Messages(1).AnswerP.Buffer, 0, 4))
        ' Every measure takes 2 registers of a record, as the reading by dates decodes it.
        TestDatabase.ensure()
        Assert.All(Enumerable.Range(1, 5), Sub(id) Assert.Equal(2, Model.selectMisuraOffline(1, id, 0, "en-US").Lunghezza))
    End Sub

    <Fact>
    Public Sub WaveFormBaseAddressHeaderAndDataReads()
        Dim base As New QueueItem(ITEM_TYPE.LOG_OFFLINE_READ_WAVEFORM_BASE_ADDRESS)
        TestDevice.run(base)
        ' The base address answer is where the waveform slots start, and every later item takes
        ' it.
        Dim address As Integer = base.Messages(0).AnswerP.Data
        Dim points As New ComplexMeasure With {.AnswerReadingLength = WAVEFORM_POINTS}
        Dim headers As New QueueItem(ITEM_TYPE.LOG_OFFLINE_READ_HEADER_DATE_WAVEFORM) With {.BaseWaveFormAddress = address}
        ' 255 asks for every slot, while 2 asks for the second slot only.
        Dim all As New QueueItem(ITEM_TYPE.LOG_OFFLINE_READ_WAVEFORM) With {.BaseWaveFormAddress = address, .NumWaveFormToRead = 255, .ComplexMeasure = points}
        Dim second As New QueueItem(ITEM_TYPE.LOG_OFFLINE_READ_WAVEFORM) With {.BaseWaveFormAddress = address, .NumWaveFormToRead = 2, .ComplexMeasure = points}
        TestDevice.run(headers, all, second)
        ' After the first message there is one header per slot: two recorded dates, then two empty
        ' slots dated 1 January 1990.
        Assert.Equal({#3/12/2024 9:14:27 AM#, #3/13/2024 11:02:05 AM#, #1/1/1990#, #1/1/1990#}, headers.Messages.Skip(1).Select(Function(m) Utility.fromS1990ToDateWaveForm(m.AnswerP.Buffer, 0, 8)))
        ' One opening message plus three reads per slot.
        Assert.Equal(1 + 3 * WAVEFORM_SLOTS, all.Messages.Count)
        ' Slot 2 read alone uses the same three addresses as slot 2 in the full read, messages 4
        ' to 6.
        Assert.Equal(all.Messages.Skip(4).Take(3).Select(Function(m) m.Address), second.Messages.Skip(1).Select(Function(m) m.Address))
        ' Its first data words are 0, 55 and 80, stored big-endian in the buffer.
        Assert.Equal({0, 0, 0, 55, 0, 80}, second.Messages(1).AnswerP.Buffer.Take(6).Select(Function(b) CInt(b)))
    End Sub

    <Fact>
    Public Sub WaveFormHeadersOfEverySlotAlsoOnADeviceWithoutWaveForms()
        Dim slots = $"9010 *{WAVEFORM_SLOTS * WAVEFORM_LENGTH} 0"
        ' Reads the slot headers at base 9010 and gives their dates, skipping the first message.
        Dim headers = Function(device As DeviceStandIn.StandIn) TestDevice.run(device, New QueueItem(ITEM_TYPE.LOG_OFFLINE_READ_HEADER_DATE_WAVEFORM) With {.BaseWaveFormAddress = 9010})(0).
            Messages.Skip(1).Select(Function(m) Utility.fromS1990ToDateWaveForm(m.AnswerP.Buffer, 0, 8))
        ' With a waveform count of 0, every slot is still read and dated 1990.
        Assert.Equal(Enumerable.Repeat(#1/1/1990#, WAVEFORM_SLOTS), headers(TestDevice.withData($"{WAVEFORM_COUNT} 0", slots)))
        ' Slots 1 and 3 recorded, slot 2 empty (dated 1990): Read all reads each slot's own points.
        Dim recorded = Function() TestDevice.withData($"{WAVEFORM_COUNT} 2", slots, "9010 64 81 127 115 0 38 71", $"{9010 + 2 * WAVEFORM_LENGTH} 64 82 234 45 0 55 80")
        Assert.Equal({#3/12/2024 9:14:27 AM#, #1/1/1990#, #3/13/2024 11:02:05 AM#, #1/1/1990#}, headers(recorded()))
        Dim all = TestDevice.run(recorded(), New QueueItem(ITEM_TYPE.LOG_OFFLINE_READ_WAVEFORM) With {.BaseWaveFormAddress = 9010, .NumWaveFormToRead = 255, .ComplexMeasure = New ComplexMeasure With {.AnswerReadingLength = WAVEFORM_POINTS}})(0)
        ' Messages 1 and 7 open slots 1 and 3 (1 + 3 per slot); their low bytes give 0, 38, 71 and
        ' 0, 55, 80, so each slot gets its own points.
        Assert.Equal({0, 38, 71, 0, 55, 80}, {1, 7}.SelectMany(Function(i) all.Messages(i).AnswerP.Buffer.Where(Function(b, k) k Mod 2 = 1).Take(3)).Select(Function(b) CInt(b)))
    End Sub
End Class
