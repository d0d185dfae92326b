''' <summary>
''' A link to devices: a serial port (Modbus RTU), a TCP address (Modbus TCP) or a USB HID adapter
''' (Modbus RTU frames in HID reports).
''' </summary>
Public Class Channel
    Public Enum CHANNEL_TYPE
        SERIAL = 0
        TCP = 1
        USB = 2
    End Enum

    Public Property IdCanale As Long
    Public Property Descrizione As String
    Public Property Tipo As CHANNEL_TYPE
    Public Property PortName As String
    Public Property BaudRate As Integer = 19200
    Public Property Parity As System.IO.Ports.Parity = System.IO.Ports.Parity.None
    Public Property DataBits As Integer = 8
    Public Property StopBits As System.IO.Ports.StopBits = System.IO.Ports.StopBits.One
    Public Property IpAddress As String
    Public Property Port As Integer = 502
    Public Property SlaveAddress As Byte = 1
    Public Property TimeoutMs As Integer = 1000
End Class
