' Stand-in for the controller device that SynergyXpress configures and monitors over Modbus.
' DeviceStandIn.exe [dataFile] [tcpPort] [rtuPort] [serialPort] [baudRate]
' Defaults: device.txt next to the exe, Modbus TCP on 5020, Modbus RTU over TCP on 5021, no serial
' port (baud rate 9600 when one is named). Runs until Enter is pressed (or until killed when
' standard input is closed).
Imports System.IO
Imports System.Threading

Module Program
    Sub Main(args As String())
        Dim dataFile As String = If(args.Length > 0, args(0), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "device.txt"))
        Dim tcpPort As Integer = If(args.Length > 1, Integer.Parse(args(1)), 5020)
        Dim rtuPort As Integer = If(args.Length > 2, Integer.Parse(args(2)), 5021)
        Dim standIn As New StandIn(dataFile)
        Console.WriteLine($"Device stand-in, register memory from {dataFile}")
        Console.WriteLine($"Modbus TCP on 127.0.0.1:{standIn.StartTcp(tcpPort)}")
        Console.WriteLine($"Modbus RTU over TCP on 127.0.0.1:{standIn.StartRtuOverTcp(rtuPort)}")
        If args.Length > 3 Then
            Dim baudRate As Integer = If(args.Length > 4, Integer.Parse(args(4)), 9600)
            standIn.StartSerial(args(3), baudRate)
            Console.WriteLine($"Modbus RTU on {args(3)} at {baudRate} baud")
        End If
        Console.WriteLine("Press Enter to stop.")
        If Console.ReadLine() Is Nothing Then Thread.Sleep(Timeout.Infinite)
        standIn.Stop()
    End Sub
End Module
