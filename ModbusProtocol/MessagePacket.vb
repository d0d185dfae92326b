''' <summary>
''' The answer to a Message: the register bytes it carries and how it came.
''' </summary>
Public Class MessagePacket
    ''' <summary>The register bytes of the answer (for a write: the echoed address and value or count).</summary>
    Public Property Buffer As Byte()
    Public Property ModbusFunction As Constants.MODBUS_FUNCTION
    Public Property ModbusProtocol As Constants.PROTOCOL
    ''' <summary>The first register as an unsigned number.</summary>
    Public ReadOnly Property Data As Integer
        Get
            If Buffer Is Nothing OrElse Buffer.Length < 2 Then Return 0
            Return Buffer(0) * 256 + Buffer(1)
        End Get
    End Property
End Class
