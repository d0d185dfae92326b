Imports System.IO
Imports System.Net.Sockets

''' <summary>
''' The device the tests talk to: the device stand-in (stubs/DeviceStandIn) on the data file
''' device.txt, linked as connect links it, on a free loopback port.
''' </summary>
Public Module TestDevice
    Public Function standIn() As DeviceStandIn.StandIn
        Return New DeviceStandIn.StandIn(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "device.txt"))
    End Function

    ''' <summary>A device that holds the model code alone: any other read gets an exception answer.</summary>
    Public Function modelCodeOnly() As DeviceStandIn.StandIn
        Return withData($"{RegisterMap.MODEL_CODE} 1001")
    End Function

    ''' <summary>A device whose data file holds these lines (slave 1).</summary>
    Public Function withData(ParamArray lines As String()) As DeviceStandIn.StandIn
        Dim dataFile As String = Path.GetTempFileName()
        Try
            File.WriteAllLines(dataFile, {"slave 1"}.Concat(lines))
            Return New DeviceStandIn.StandIn(dataFile)
        Finally
            File.Delete(dataFile)
        End Try
    End Function

    ''' <summary>An open link to the device: Modbus TCP, or RTU through the HID adapter (usb).</summary>
    Public Function link(device As DeviceStandIn.StandIn, Optional usb As Boolean = False) As ChannelClass
        If usb Then
            Environment.SetEnvironmentVariable("HIDLIBRARY_STANDIN", $"127.0.0.1:{device.StartRtuOverTcp(0)}")
            Dim hid As HidLibrary.HidDevice = HidLibrary.HidDevices.Enumerate().First()
            hid.OpenDevice()
            Return New ChannelClass(hid, New Channel With {.Tipo = Channel.CHANNEL_TYPE.USB})
        End If
        Dim socket As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        socket.Connect("127.0.0.1", device.StartTcp(0))
        Return New ChannelClass(socket, New Channel With {.Tipo = Channel.CHANNEL_TYPE.TCP})
    End Function

    ''' <summary>Executes the items in turn on the link, then closes it and stops the device.</summary>
    Public Function run(link As ChannelClass, device As DeviceStandIn.StandIn, ParamArray items As QueueItem()) As QueueItem()
        TestDatabase.ensure()
        Try
            Array.ForEach(items, AddressOf link.execute)
        Finally
            link.closeConnection(False)
            device.Stop()
        End Try
        Return items
    End Function

    Public Function run(device As DeviceStandIn.StandIn, ParamArray items As QueueItem()) As QueueItem()
        Return run(link(device), device, items)
    End Function

    Public Function run(ParamArray items As QueueItem()) As QueueItem()
        Return run(standIn(), items)
    End Function
End Module
