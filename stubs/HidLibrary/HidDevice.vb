' Stand-in for the HidLibrary package (USB HID devices; the package is not served here): only the
' members that the program calls. Its one adapter carries the bytes of its reports to the device
' stand-in's RTU-over-TCP port, whose address comes from the environment variable
' HIDLIBRARY_STANDIN ("host:port", default 127.0.0.1:5021).
' A report is: report id (0), the count of data bytes, the data bytes.
Imports System.Net.Sockets

''' <summary>
''' The HID devices attached to the computer.
''' </summary>
Public Class HidDevices
    Private Const STANDIN_PATH As String = "\\?\hid#standin"

    Public Shared Function Enumerate() As IEnumerable(Of HidDevice)
        Return New HidDevice() {New HidDevice(STANDIN_PATH)}
    End Function

    ''' <summary>
    ''' The device of a path given by Enumerate, or Nothing.
    ''' </summary>
    Public Shared Function GetDevice(devicePath As String) As HidDevice
        Return Enumerate().FirstOrDefault(Function(d) d.DevicePath = devicePath)
    End Function
End Class

''' <summary>
''' A USB HID device: open, write an output report, read an input report, close.
''' </summary>
Public Class HidDevice
    Private _socket As Socket

    Friend Sub New(devicePath As String)
        Me.DevicePath = devicePath
    End Sub

    Public ReadOnly Property DevicePath As String

    Public ReadOnly Property Description As String
        Get
            Return "HID stand-in (RTU to " & address() & ")"
        End Get
    End Property

    Public Sub OpenDevice()
        Dim parts As String() = address().Split(":"c)
        _socket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        _socket.Connect(parts(0), CInt(parts(1)))
    End Sub

    Public Sub CloseDevice()
        If _socket IsNot Nothing Then _socket.Close()
        _socket = Nothing
    End Sub

    ''' <summary>
    ''' Sends an output report (report id, count, data); False when the device is not open.
    ''' </summary>
    Public Function Write(data As Byte()) As Boolean
        Try
            _socket.Send(data, 2, data(1), SocketFlags.None)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Waits up to timeout ms for an input report (report id, count, data).
    ''' </summary>
    Public Function Read(timeout As Integer) As HidDeviceData
        Dim report(63) As Byte
        Try
            _socket.ReceiveTimeout = timeout
            Dim count As Integer = _socket.Receive(report, 2, report.Length - 2, SocketFlags.None)
            If count = 0 Then Return New HidDeviceData(HidDeviceData.ReadStatus.NotConnected)
            report(1) = CByte(count)
            Return New HidDeviceData(report, HidDeviceData.ReadStatus.Success)
        Catch ex As SocketException When ex.SocketErrorCode = SocketError.TimedOut OrElse ex.SocketErrorCode = SocketError.WouldBlock
            Return New HidDeviceData(HidDeviceData.ReadStatus.WaitTimedOut)
        Catch ex As Exception
            Return New HidDeviceData(HidDeviceData.ReadStatus.NotConnected)
        End Try
    End Function

    Private Shared Function address() As String
        Dim value As String = Environment.GetEnvironmentVariable("HIDLIBRARY_STANDIN")
        If String.IsNullOrEmpty(value) Then Return "127.0.0.1:5021"
        Return value
    End Function
End Class

''' <summary>
''' A report read from a device and how the read went.
''' </summary>
Public Class HidDeviceData
    Public Enum ReadStatus
        Success = 0
        WaitTimedOut = 1
        NotConnected = 5
    End Enum

    Public Sub New(status As ReadStatus)
        Me.New(New Byte() {}, status)
    End Sub

    Public Sub New(data As Byte(), status As ReadStatus)
        Me.Data = data
        Me.Status = status
    End Sub

    Public ReadOnly Property Data As Byte()
    Public ReadOnly Property Status As ReadStatus
End Class
