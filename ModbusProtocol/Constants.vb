Public Class Constants
    ''' <summary>
    ''' Modbus function codes; several names stand for the same code.
    ''' </summary>
    Public Enum MODBUS_FUNCTION As Byte
        f3_READHOLD_MULTIPLE_REGISTER = 3
        f4_READINPUT_REGISTER = 4
        READ_INPUT_REGISTERS = 4
        _04_READ_INPUT_REGISTERS = 4
        f6_WRITE_SINGLE_REGISTER = 6
        f16_WRITE_MULTIPLE_REGISTERS = 16
    End Enum

    ''' <summary>
    ''' Framing of a message: RTU (address, PDU, CRC-16) or TCP (MBAP header, PDU).
    ''' </summary>
    Public Enum PROTOCOL As Integer
        RTU = 0
        TCP = 1
    End Enum

    ''' <summary>
    ''' Number formats of the register values, as the database stores them.
    ''' </summary>
    Public Enum DATA_FORMAT As Integer
        UINT16 = 0
        INT16 = 1
        UINT32 = 2
        INT32 = 3
    End Enum
End Class
