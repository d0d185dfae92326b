Imports Xunit

' ChannelClass, the link to the device, against the device stand-in.
Public Class ChannelClassTests
    <Fact>
    Public Sub ModelCheckOverTcp()
        Dim device = TestDevice.standIn()
        Dim link = TestDevice.link(device)
        Dim progress As New List(Of Integer)
        ' One event per answered message: with the two messages of a MODEL_READ, TaskPercentage
        ' goes 50 then 100, as asserted at the end.
        AddHandler link.MessageReceived, Sub(i) progress.Add(i.TaskPercentage)
        Dim item As New QueueItem(QueueItem.ITEM_TYPE.MODEL_READ)
        TestDevice.run(link, device, item)
        Assert.Equal(1001, item.Messages(0).AnswerP.Data)
        ' The model code read from the device, 1001, is the code of model id 1 in the test
        ' database.
        Assert.Equal(CType(1, Long?), Model.selectIdModelloByCodice(item.Messages(0).AnswerP.Data))
        Assert.Equal(123456.0, item.Messages(1).Value)
        Assert.NotNull(item.Measure)
        Assert.Equal({50, 100}, progress)
    End Sub

    <Fact>
    Public Sub ReadStatusOverRtuThroughHid()
        Dim device = TestDevice.standIn()
        Dim item As New QueueItem(QueueItem.ITEM_TYPE.READ_STATUS)
        TestDevice.run(TestDevice.link(device, usb:=True), device, item)
        Assert.Equal(CType(1, Byte?), item.ReadStatus)
    End Sub

    <Fact>
    Public Sub UnknownAddressGivesErrorAndNoAnswerAndKeepsTheLink()
        Dim status As New QueueItem(QueueItem.ITEM_TYPE.READ_STATUS)
        Dim model As New QueueItem(QueueItem.ITEM_TYPE.MODEL_READ)
        TestDevice.run(TestDevice.modelCodeOnly(), status, model)
        ' The refused status read leaves no answer but an error message, and ReadStatus stays null
        ' rather than taking a default.
        Assert.Null(status.Messages(0).AnswerP)
        Assert.NotNull(status.Messages(0).ErrorMessage)
        Assert.Null(status.ReadStatus)
        ' The model read after the failure still gets its answer, so an error answer does not
        ' close the link.
        Assert.Equal(1001, model.Messages(0).AnswerP.Data)
    End Sub

    <Fact>
    Public Sub CloseRaisesTheEventWithItsReason()
        Dim device = TestDevice.standIn()
        Dim reasons As New List(Of ChannelClass.CONNECTION_CLOSED_REASON)
        Dim link = TestDevice.link(device)
        AddHandler link.ConnectionClosed, Sub(r) reasons.Add(r)
        link.ConnectionClosedReason = ChannelClass.CONNECTION_CLOSED_REASON.CLOSED_AFTER_DEVICE_CHECK_CONNECTION
        ' Two closes raise the event once, with the reason set beforehand; the second call adds
        ' nothing to reasons.
        link.closeConnection(False)
        link.closeConnection(False)

        ' The device drops the link: the next request ends in the error path and closes the link.
        Dim dropped = TestDevice.link(device)
        AddHandler dropped.ConnectionClosed, Sub(r) reasons.Add(r)
        device.Stop()
        Dim item As New QueueItem(QueueItem.ITEM_TYPE.MODEL_READ)
        dropped.execute(item)

        Assert.Equal({"CLOSED_AFTER_DEVICE_CHECK_CONNECTION", "CONNECTION_ERROR"}, reasons.Select(Function(r) r.ToString()))
        Assert.False(dropped.IsOpen)
        Assert.All(item.Messages, Sub(m) Assert.Null(m.AnswerP))
        Assert.All(item.Messages, Sub(m) Assert.NotNull(m.ErrorMessage))
    End Sub
End Class
