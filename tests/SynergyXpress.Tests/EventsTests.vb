Imports Xunit
Imports SynergyXpress.QueueItem

' EVENT_READ and ALARM_READ through ChannelClass against the device stand-in, turned into
' EventDevice / Alarm with the texts of the database.
Public Class EventsTests
    Private Shared Function read(type As ITEM_TYPE, device As DeviceStandIn.StandIn) As QueueItem
        Return TestDevice.run(device, New QueueItem(type))(0)
    End Function

    <Fact>
    Public Sub EventReadGivesTheRecordsWithTheirTexts()
        Dim device = TestDevice.standIn()
        Dim item = read(ITEM_TYPE.EVENT_READ, device)
        ' Builds one EventDevice per record from the answers, with texts in the culture given.
        Dim en = EventDevice.fromAnswer(item, 1, "en-US")

        Assert.Equal(device.getRegister(RegisterMap.EVENT_COUNT), en.Count)
        For i As Integer = 0 To en.Count - 1
            ' Records follow one another from EVENT_RECORDS, EVENT_RECORD_LENGTH registers each:
            ' the code first, then the high and low words of the time.
            Dim record As Integer = RegisterMap.EVENT_RECORDS + i * RegisterMap.EVENT_RECORD_LENGTH
            Assert.Equal(device.getRegister(record), en(i).Code)
            ' The time is seconds from 1 January 1990: the high word times 65536, plus the low
            ' word.
            Assert.Equal(New Date(1990, 1, 1).AddSeconds(device.getRegister(record + 1) * 65536L + device.getRegister(record + 2)), en(i).Time)
        Next
        Assert.Equal(New Date(2024, 3, 1, 7, 58, 12), en(0).Time)
        Assert.Equal({"Power on", "Alarm raised"}, en.Take(2).Select(Function(e) e.Text))
        ' Same answers in the Italian culture: only the texts change.
        Assert.Equal({"Accensione", "Allarme attivato"}, EventDevice.fromAnswer(item, 1, "it-IT").Take(2).Select(Function(e) e.Text))
    End Sub

    <Fact>
    Public Sub EventRecordsSplitOverMessagesOrNone()
        ' 50 records = 150 registers: 2 reads, record 41 spans both.
        Dim device = TestDevice.standIn()
        device.setRegister(RegisterMap.EVENT_COUNT, 50)
        For i As Integer = 0 To 49
            Dim record As Integer = RegisterMap.EVENT_RECORDS + i * RegisterMap.EVENT_RECORD_LENGTH
            device.setRegister(record, i + 100)
            device.setRegister(record + 1, 1)
            device.setRegister(record + 2, i)
        Next
        Dim item = read(ITEM_TYPE.EVENT_READ, device)
        Dim events = EventDevice.fromAnswer(item, 1, "en-US")
        ' There is one message for the count and one for each read of the records, so 3.
        Assert.Equal(3, item.Messages.Count)
        Assert.Equal(Enumerable.Range(100, 50), events.Select(Function(e) e.Code))
        ' Record 41 keeps both halves of its time across the two reads: 1 * 65536 + 41 seconds.
        Assert.Equal(New Date(1990, 1, 1).AddSeconds(65536 + 41), events(41).Time)

        Dim empty = TestDevice.standIn()
        ' With a count of 0 the records are not read at all, and fromAnswer gives an empty list.
        empty.setRegister(RegisterMap.EVENT_COUNT, 0)
        item = read(ITEM_TYPE.EVENT_READ, empty)
        Assert.Single(item.Messages)
        Assert.Empty(EventDevice.fromAnswer(item, 1, "en-US"))
    End Sub

    <Fact>
    Public Sub AlarmReadGivesTheActiveBitsWithTheirTexts()
        Dim item = read(ITEM_TYPE.ALARM_READ, TestDevice.standIn())
        Dim en = Alarm.fromAnswer(item, 1, "en-US")

        Assert.Equal({1, 3, 17}, en.Select(Function(a) a.Bit))
        Assert.Equal({"Undervoltage", "Overtemperature", "Low oil pressure"}, en.Select(Function(a) a.Text))
        Assert.Equal({"Sottotensione", "Sovratemperatura", "Bassa pressione olio"}, Alarm.fromAnswer(item, 1, "it-IT").Select(Function(a) a.Text))
    End Sub

    <Fact>
    Public Sub AlarmTopBitFallbackCultureAndNoAnswer()
        Dim device = TestDevice.standIn()
        device.setRegister(RegisterMap.ALARM_BITS, 0)
        ' Bit 15 of the second alarm register is alarm bit 31, so the second register holds bits
        ' 16 to 31.
        device.setRegister(RegisterMap.ALARM_BITS + 1, &H8000)
        Dim alarms = Alarm.fromAnswer(read(ITEM_TYPE.ALARM_READ, device), 1, "de-DE")
        Assert.Equal(31, alarms.Single().Bit)
        ' de-DE has no texts of its own here, so the English text is given instead.
        Assert.Equal("Emergency stop", alarms.Single().Text)

        ' A device without the alarm registers.
        Assert.Null(Alarm.fromAnswer(read(ITEM_TYPE.ALARM_READ, TestDevice.modelCodeOnly()), 1, "en-US"))
    End Sub
End Class
