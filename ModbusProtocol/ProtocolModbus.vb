''' <summary>
''' Builds Modbus requests and checks and decodes their answers, in RTU framing (slave address,
''' PDU, CRC-16 low byte first) or TCP framing (MBAP header, PDU).
''' </summary>
Public Class ProtocolModbus

    ''' <summary>
    ''' The request frame of a message. The transaction id is used by TCP only.
    ''' </summary>
    Public Shared Function buildRequest(message As Message, protocol As Constants.PROTOCOL, transactionId As Integer) As Byte()
        Dim pdu As New List(Of Byte)
        pdu.Add(CByte(message.ModbusFunction))
        addWord(pdu, message.Address)

        Select Case message.ModbusFunction
            Case Constants.MODBUS_FUNCTION.f6_WRITE_SINGLE_REGISTER
                addWord(pdu, message.Values(0))
            Case Constants.MODBUS_FUNCTION.f16_WRITE_MULTIPLE_REGISTERS
                addWord(pdu, message.Values.Length)
                pdu.Add(CByte(message.Values.Length * 2))
                For Each v As Integer In message.Values
                    addWord(pdu, v)
                Next
            Case Else
                addWord(pdu, message.Quantity)
        End Select

        Dim frame As New List(Of Byte)
        If protocol = Constants.PROTOCOL.TCP Then
            addWord(frame, transactionId)
            addWord(frame, 0)
            addWord(frame, pdu.Count + 1)
            frame.Add(message.SlaveAddress)
            frame.AddRange(pdu)
        Else
            frame.Add(message.SlaveAddress)
            frame.AddRange(pdu)
            Dim crc As Integer = crc16(frame.ToArray(), 0, frame.Count)
            frame.Add(CByte(crc And &HFF))
            frame.Add(CByte((crc >> 8) And &HFF))
        End If
        Return frame.ToArray()
    End Function

    ''' <summary>
    ''' The Modbus CRC-16 (init &amp;HFFFF, polynomial &amp;HA001) of length bytes from offset.
    ''' </summary>
    Public Shared Function crc16(data As Byte(), offset As Integer, length As Integer) As Integer
        Dim crc As Integer = &HFFFF
        For i As Integer = offset To offset + length - 1
            crc = crc Xor data(i)
            For b As Integer = 0 To 7
                If (crc And 1) <> 0 Then
                    crc = (crc >> 1) Xor &HA001
                Else
                    crc = crc >> 1
                End If
            Next
        Next
        Return crc
    End Function

    ''' <summary>
    ''' The total length of an RTU answer, from its first 3 bytes: 5 for an exception answer,
    ''' 3 + byte count + 2 for a read, 8 for a write echo. An unknown function gives 5, the
    ''' shortest frame, which parseAnswer then rejects.
    ''' </summary>
    Public Shared Function rtuFrameLength(header As Byte()) As Integer
        Dim fn As Integer = header(1)
        If (fn And &H80) <> 0 Then Return 5
        Select Case fn
            Case Constants.MODBUS_FUNCTION.f3_READHOLD_MULTIPLE_REGISTER, Constants.MODBUS_FUNCTION.f4_READINPUT_REGISTER
                Return 3 + header(2) + 2
            Case Constants.MODBUS_FUNCTION.f6_WRITE_SINGLE_REGISTER, Constants.MODBUS_FUNCTION.f16_WRITE_MULTIPLE_REGISTERS
                Return 8
            Case Else
                Return 5
        End Select
    End Function

    ''' <summary>
    ''' Checks an answer frame against its request and, when it is good, sets message.AnswerP
    ''' (and message.Value for a read). A corrupt frame or an exception answer sets
    ''' message.ErrorMessage and returns False.
    ''' </summary>
    Public Shared Function parseAnswer(message As Message, frame As Byte(), protocol As Constants.PROTOCOL) As Boolean
        Dim pdu As Byte()
        If frame Is Nothing Then Return fail(message, "No answer")

        If protocol = Constants.PROTOCOL.TCP Then
            If frame.Length < 9 Then Return fail(message, "Answer too short")
            If frame(2) <> 0 OrElse frame(3) <> 0 Then Return fail(message, "Wrong protocol id")
            If frame(4) * 256 + frame(5) <> frame.Length - 6 Then Return fail(message, "Wrong MBAP length")
            If frame(6) <> message.SlaveAddress Then Return fail(message, "Wrong unit id")
            ReDim pdu(frame.Length - 8)
            Array.Copy(frame, 7, pdu, 0, pdu.Length)
        Else
            If frame.Length < 5 Then Return fail(message, "Answer too short")
            Dim crc As Integer = crc16(frame, 0, frame.Length - 2)
            If frame(frame.Length - 2) <> (crc And &HFF) OrElse frame(frame.Length - 1) <> ((crc >> 8) And &HFF) Then Return fail(message, "Wrong CRC")
            If frame(0) <> message.SlaveAddress Then Return fail(message, "Wrong slave address")
            ReDim pdu(frame.Length - 4)
            Array.Copy(frame, 1, pdu, 0, pdu.Length)
        End If

        Dim fn As Integer = pdu(0)
        If fn = (message.ModbusFunction Or &H80) Then
            Return fail(message, String.Format("Modbus exception {0} to function {1}", If(pdu.Length > 1, pdu(1), 0), CInt(message.ModbusFunction)))
        End If
        If fn <> message.ModbusFunction Then Return fail(message, String.Format("Wrong function {0}", fn))

        Dim buffer As Byte()
        Select Case message.ModbusFunction
            Case Constants.MODBUS_FUNCTION.f6_WRITE_SINGLE_REGISTER, Constants.MODBUS_FUNCTION.f16_WRITE_MULTIPLE_REGISTERS
                If pdu.Length <> 5 Then Return fail(message, "Wrong answer length")
                ReDim buffer(3)
                Array.Copy(pdu, 1, buffer, 0, 4)
            Case Else
                If pdu.Length < 2 OrElse pdu.Length <> 2 + pdu(1) Then Return fail(message, "Wrong byte count")
                ReDim buffer(pdu(1) - 1)
                Array.Copy(pdu, 2, buffer, 0, buffer.Length)
        End Select

        Dim packet As New MessagePacket
        packet.Buffer = buffer
        packet.ModbusFunction = message.ModbusFunction
        packet.ModbusProtocol = protocol
        message.AnswerP = packet
        message.ErrorMessage = Nothing

        If message.ModbusFunction = Constants.MODBUS_FUNCTION.f3_READHOLD_MULTIPLE_REGISTER OrElse
                message.ModbusFunction = Constants.MODBUS_FUNCTION.f4_READINPUT_REGISTER Then
            Dim raw As Double = getData(buffer, buffer.Length, protocol, message.Format)
            If message.ScaleFactor = 0 Then
                message.Value = raw
            Else
                message.Value = raw / message.ScaleFactor
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Decodes big-endian register data (high word first, the same for RTU and TCP).
    ''' 16-bit formats read the last two bytes of length; 32-bit formats read four bytes from 0
    ''' (with fewer than four bytes they are read as the 16-bit format of the same sign).
    ''' </summary>
    Public Shared Function getData(buffer As Byte(), length As Integer, protocol As Constants.PROTOCOL, format As Constants.DATA_FORMAT) As Double
        If buffer Is Nothing OrElse length < 2 OrElse length > buffer.Length Then Return 0

        Select Case format
            Case Constants.DATA_FORMAT.UINT32
                If length >= 4 Then Return Utility.convertToLong(0, buffer, 4)
                Return Utility.convertToLong(length - 2, buffer, 2)
            Case Constants.DATA_FORMAT.INT32
                If length >= 4 Then Return Utility.convertToInteger(0, buffer, 4)
                Return Utility.convertToInteger(length - 2, buffer, 2)
            Case Constants.DATA_FORMAT.INT16
                Return Utility.convertToInteger(length - 2, buffer, 2)
            Case Else
                Return Utility.convertToLong(length - 2, buffer, 2)
        End Select
    End Function

    Private Shared Sub addWord(bytes As List(Of Byte), value As Integer)
        bytes.Add(CByte((value >> 8) And &HFF))
        bytes.Add(CByte(value And &HFF))
    End Sub

    Private Shared Function fail(message As Message, text As String) As Boolean
        message.ErrorMessage = text
        Return False
    End Function
End Class
