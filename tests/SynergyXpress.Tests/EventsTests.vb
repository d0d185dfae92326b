Imports System.IO
Imports System.Net.Sockets
Imports Xunit

' EVENT_READ and ALARM_READ through ChannelClass against the device stand-in, turned into
' EventDevice / Alarm with the texts of the database.
Public Class EventsTests
    Private Shared ReadOnly _dataFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "device.txt")

    Private Shared Function execute(type As QueueItem.ITEM_TYPE, standIn As DeviceStandIn.StandIn) As QueueItem
        TestDatabase.ensure()
        Dim socket As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        socket.Connect("127.0.0.1", standIn.StartTcp(0))
        Dim link As New ChannelClass(socket, New Channel With {.Tipo = Channel.CHANNEL_TYPE.TCP, .SlaveAddress = 1})
        Dim item As New QueueItem(type)
        Try
            link.execute(item)
        Finally
            link.closeConnection(False)
            standIn.Stop()
        End Try
        Return item
    End Function

    <Fact>
    Public Sub EventReadGivesTheRecordsWithTheirTexts()
        Dim standIn As New DeviceStandIn.StandIn(_dataFile)
        Dim item = execute(QueueItem.ITEM_TYPE.EVENT_READ, standIn)
        Dim en = EventDevice.fromAnswer(item, 1, "en-US")

        Assert.Equal(standIn.getRegister(RegisterMap.EVENT_COUNT), en.Count)
        For i As Integer = 0 To en.Count - 1
            Dim record As Integer = RegisterMap.EVENT_RECORDS + i * RegisterMap.EVENT_RECORD_LENGTH
            Assert.Equal(standIn.getRegister(record), en(i).Code)
            Assert.Equal(New Date(1990, 1, 1).AddSeconds(standIn.getRegister(record + 1) * 65536L + standIn.getRegister(record + 2)), en(i).Time)
        Next
        Assert.Equal(New Date(2024, 3, 1, 7, 58, 12), en(0).Time)
        Assert.Equal({"Power on", "Alarm raised"}, en.Take(2).Select(Function(e) e.Text))
        Assert.Equal({"Accensione", "Allarme attivato"}, EventDevice.fromAnswer(item, 1, "it-IT").Take(2).Select(Function(e) e.Text))
    End Sub

    <Fact>
    Public Sub EventRecordsSplitOverMessagesOrNone()
        ' 50 records = 150 registers: 2 reads, record 41 spans both.
        Dim standIn As New DeviceStandIn.StandIn(_dataFile)
        standIn.setRegister(RegisterMap.EVENT_COUNT, 50)
        For i As Integer = 0 To 49
            Dim record As Integer = RegisterMap.EVENT_RECORDS + i * RegisterMap.EVENT_RECORD_LENGTH
            standIn.setRegister(record, i + 100)
            standIn.setRegister(record + 1, 1)
            standIn.setRegister(record + 2, i)
        Next
        Dim item = execute(QueueItem.ITEM_TYPE.EVENT_READ, standIn)
        Dim events = EventDevice.fromAnswer(item, 1, "en-US")
        Assert.Equal(3, item.Messages.Count)
        Assert.Equal(Enumerable.Range(100, 50), events.Select(Function(e) e.Code))
        Assert.Equal(New Date(1990, 1, 1).AddSeconds(65536 + 41), events(41).Time)

        Dim empty As New DeviceStandIn.StandIn(_dataFile)
        empty.setRegister(RegisterMap.EVENT_COUNT, 0)
        item = execute(QueueItem.ITEM_TYPE.EVENT_READ, empty)
        Assert.Single(item.Messages)
        Assert.Empty(EventDevice.fromAnswer(item, 1, "en-US"))
    End Sub

    <Fact>
    Public Sub AlarmReadGivesTheActiveBitsWithTheirTexts()
        Dim item = execute(QueueItem.ITEM_TYPE.ALARM_READ, New DeviceStandIn.StandIn(_dataFile))
        Dim en = Alarm.fromAnswer(item, 1, "en-US")

        Assert.Equal({1, 3, 17}, en.Select(Function(a) a.Bit))
        Assert.Equal({"Undervoltage", "Overtemperature", "Low oil pressure"}, en.Select(Function(a) a.Text))
        Assert.Equal({"Sottotensione", "Sovratemperatura", "Bassa pressione olio"}, Alarm.fromAnswer(item, 1, "it-IT").Select(Function(a) a.Text))
    End Sub

    <Fact>
    Public Sub AlarmTopBitFallbackCultureAndNoAnswer()
        Dim standIn As New DeviceStandIn.StandIn(_dataFile)
        standIn.setRegister(RegisterMap.ALARM_BITS, 0)
        standIn.setRegister(RegisterMap.ALARM_BITS + 1, &H8000)
        Dim alarms = Alarm.fromAnswer(execute(QueueItem.ITEM_TYPE.ALARM_READ, standIn), 1, "de-DE")
        Assert.Equal(31, alarms.Single().Bit)
        Assert.Equal("Emergency stop", alarms.Single().Text)

        ' A device without the alarm registers.
        Dim dataFile As String = Path.GetTempFileName()
        File.WriteAllText(dataFile, "slave 1" & vbLf & "0 1001" & vbLf)
        Try
            Assert.Null(Alarm.fromAnswer(execute(QueueItem.ITEM_TYPE.ALARM_READ, New DeviceStandIn.StandIn(dataFile)), 1, "en-US"))
        Finally
            File.Delete(dataFile)
        End Try
    End Sub
End Class
