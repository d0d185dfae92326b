''' <summary>
''' One Modbus request (read of registers or write of values) and, once it came, its answer.
''' </summary>
Public Class Message
    Public Property SlaveAddress As Byte
    Public Property ModbusFunction As Constants.MODBUS_FUNCTION
    ''' <summary>The first register address.</summary>
    Public Property Address As Integer
    ''' <summary>The number of registers read or written.</summary>
    Public Property Quantity As Integer
    ''' <summary>The register values to write (16-bit each); Nothing for a read.</summary>
    Public Property Values As Integer()
    ''' <summary>How the answer of a read is decoded into Value.</summary>
    Public Property Format As Constants.DATA_FORMAT
    ''' <summary>The decoded number is divided by this to give Value.</summary>
    Public Property ScaleFactor As Double = 1
    ''' <summary>The answer; Nothing while no valid answer came.</summary>
    Public Property AnswerP As MessagePacket
    ''' <summary>The decoded answer of a read divided by ScaleFactor.</summary>
    Public Property Value As Double?
    ''' <summary>Why the answer was rejected (exception answer, corrupt frame, timeout).</summary>
    Public Property ErrorMessage As String
    Public Property Tag As Object

    ' Measure metadata, copied from the database.
    Public Property MeasureId As Integer
    Public Property DescriptionShort As String
    Public Property UM As String
    Public Property IndicatorType As String
    Public Property IndicatorOrder As Integer
    Public Property IndicatorNewLine As Boolean
    Public Property FsIndicator As Long?
    Public Property DefaultIndicator As String
    Public Property IdMeasureEnumerator As Long?
    Public Property Precision As Integer?

    Public Sub New()
    End Sub

    ''' <summary>
    ''' A read of quantity registers from address (functions 3 and 4).
    ''' </summary>
    Public Sub New(slaveAddress As Byte, modbusFunction As Constants.MODBUS_FUNCTION, address As Integer, quantity As Integer)
        Me.SlaveAddress = slaveAddress
        Me.ModbusFunction = modbusFunction
        Me.Address = address
        Me.Quantity = quantity
    End Sub

    ''' <summary>
    ''' A write of values from address (function 6: one value, function 16: several).
    ''' </summary>
    Public Sub New(slaveAddress As Byte, modbusFunction As Constants.MODBUS_FUNCTION, address As Integer, values As Integer())
        Me.SlaveAddress = slaveAddress
        Me.ModbusFunction = modbusFunction
        Me.Address = address
        Me.Values = values
        If values IsNot Nothing Then Me.Quantity = values.Length
    End Sub

    ''' <summary>
    ''' True when the answer matches the request: a write echoed with the same address and value
    ''' (function 6) or the same address and quantity (function 16); a read answered by the same
    ''' function with Quantity * 2 bytes. False when there is no answer.
    ''' </summary>
    Public Function isRequestAndAnswerEqual() As Boolean
        If AnswerP Is Nothing OrElse AnswerP.Buffer Is Nothing Then Return False
        If AnswerP.ModbusFunction <> ModbusFunction Then Return False

        Select Case ModbusFunction
            Case Constants.MODBUS_FUNCTION.f6_WRITE_SINGLE_REGISTER
                If AnswerP.Buffer.Length <> 4 OrElse Values Is Nothing OrElse Values.Length < 1 Then Return False
                Return AnswerP.Buffer(0) * 256 + AnswerP.Buffer(1) = (Address And &HFFFF) AndAlso
                    AnswerP.Buffer(2) * 256 + AnswerP.Buffer(3) = (Values(0) And &HFFFF)
            Case Constants.MODBUS_FUNCTION.f16_WRITE_MULTIPLE_REGISTERS
                If AnswerP.Buffer.Length <> 4 Then Return False
                Return AnswerP.Buffer(0) * 256 + AnswerP.Buffer(1) = (Address And &HFFFF) AndAlso
                    AnswerP.Buffer(2) * 256 + AnswerP.Buffer(3) = Quantity
            Case Else
                Return AnswerP.Buffer.Length = Quantity * 2
        End Select
    End Function
End Class
