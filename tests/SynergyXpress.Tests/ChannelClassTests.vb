Imports System.IO
Imports System.Net.Sockets
Imports Xunit

' ChannelClass against the device stand-in (stubs/DeviceStandIn, data file device.txt), in-process
' on free loopback ports.
Public Class ChannelClassTests
    Private Shared ReadOnly _dataFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "device.txt")

    Private Shared Function tcpLink(port As Integer) As ChannelClass
        Dim socket As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        socket.Connect("127.0.0.1", port)
        Return New ChannelClass(socket, New Channel With {.Tipo = Channel.CHANNEL_TYPE.TCP, .SlaveAddress = 1})
    End Function

    <Fact>
    Public Sub ModelReadOverTcp()
        Dim standIn As New DeviceStandIn.StandIn(_dataFile)
        Dim link As ChannelClass = tcpLink(standIn.StartTcp(0))
        Dim progress As New List(Of Integer)
        AddHandler link.MessageReceived, Sub(i) progress.Add(i.TaskPercentage)
        Dim item As New QueueItem(QueueItem.ITEM_TYPE.MODEL_READ)
        Try
            link.execute(item)
        Finally
            link.closeConnection(False)
            standIn.Stop()
        End Try
        Assert.Equal(1001, item.Messages(0).AnswerP.Data)
        Assert.Equal(123456.0, item.Messages(1).Value)
        Assert.NotNull(item.Measure)
        Assert.Equal({50, 100}, progress)
    End Sub

    <Fact>
    Public Sub ReadStatusOverRtuThroughHid()
        Dim standIn As New DeviceStandIn.StandIn(_dataFile)
        Environment.SetEnvironmentVariable("HIDLIBRARY_STANDIN", $"127.0.0.1:{standIn.StartRtuOverTcp(0)}")
        Dim hid As HidLibrary.HidDevice = HidLibrary.HidDevices.Enumerate().First()
        hid.OpenDevice()
        Dim link As New ChannelClass(hid, New Channel With {.Tipo = Channel.CHANNEL_TYPE.USB, .SlaveAddress = 1})
        Dim item As New QueueItem(QueueItem.ITEM_TYPE.READ_STATUS)
        Try
            link.execute(item)
        Finally
            link.closeConnection(False)
            standIn.Stop()
        End Try
        Assert.Equal(CType(1, Byte?), item.ReadStatus)
    End Sub

    <Fact>
    Public Sub UnknownAddressGivesErrorAndNoAnswer()
        ' A device without the status register.
        Dim dataFile As String = Path.GetTempFileName()
        File.WriteAllText(dataFile, "slave 1" & vbLf & "0 1001" & vbLf)
        Dim standIn As New DeviceStandIn.StandIn(dataFile)
        Dim link As ChannelClass = tcpLink(standIn.StartTcp(0))
        Dim item As New QueueItem(QueueItem.ITEM_TYPE.READ_STATUS)
        Try
            link.execute(item)
            Assert.True(link.IsOpen)
        Finally
            link.closeConnection(False)
            standIn.Stop()
            File.Delete(dataFile)
        End Try
        Assert.Null(item.Messages(0).AnswerP)
        Assert.NotNull(item.Messages(0).ErrorMessage)
        Assert.Null(item.ReadStatus)
    End Sub

    <Fact>
    Public Sub CloseRaisesTheEventWithItsReason()
        Dim standIn As New DeviceStandIn.StandIn(_dataFile)
        Dim reasons As New List(Of ChannelClass.CONNECTION_CLOSED_REASON)
        Dim link As ChannelClass = tcpLink(standIn.StartTcp(0))
        AddHandler link.ConnectionClosed, Sub(r) reasons.Add(r)
        link.ConnectionClosedReason = ChannelClass.CONNECTION_CLOSED_REASON.CLOSED_AFTER_DEVICE_CHECK_CONNECTION
        link.closeConnection(False)
        link.closeConnection(False)

        ' The device drops the link: the next request ends in the error path and closes the link.
        Dim dropped As ChannelClass = tcpLink(standIn.StartTcp(0))
        AddHandler dropped.ConnectionClosed, Sub(r) reasons.Add(r)
        standIn.Stop()
        Dim item As New QueueItem(QueueItem.ITEM_TYPE.MODEL_READ)
        dropped.execute(item)

        Assert.Equal({"CLOSED_AFTER_DEVICE_CHECK_CONNECTION", "CONNECTION_ERROR"}, reasons.Select(Function(r) r.ToString()))
        Assert.False(dropped.IsOpen)
        Assert.All(item.Messages, Sub(m) Assert.Null(m.AnswerP))
        Assert.All(item.Messages, Sub(m) Assert.NotNull(m.ErrorMessage))
    End Sub
End Class
