' Stand-in for the controller device that SynergyXpress configures and monitors over Modbus.
' It serves one memory of 16-bit registers, loaded from its data file (see device.txt), over
' Modbus TCP, Modbus RTU frames over a TCP connection, and Modbus RTU on a serial device.
' It has its own small frame code (not the program's ModbusProtocol library), so that it checks
' the program independently.
Imports System.IO
Imports System.IO.Ports
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Class StandIn
    Private Const MAX_READ As Integer = 125
    Private Const MAX_WRITE As Integer = 123

    Private ReadOnly _memory As New Dictionary(Of Integer, Integer)
    Private _slave As Integer = 1
    Private ReadOnly _listeners As New List(Of TcpListener)
    Private ReadOnly _clients As New List(Of TcpClient)
    Private ReadOnly _serialPorts As New List(Of SerialPort)

    ''' <summary>Loads the register memory and the slave address from the data file.</summary>
    Public Sub New(dataFile As String)
        Dim lineNumber As Integer = 0
        For Each line As String In File.ReadAllLines(dataFile)
            lineNumber += 1
            Try
                loadLine(line)
            Catch ex As Exception
                Throw New FormatException($"{dataFile} line {lineNumber}: {ex.Message}", ex)
            End Try
        Next
    End Sub

    Private Sub loadLine(line As String)
        Dim text As String = stripComment(line).Trim()
        If text = "" Then Return
        Dim space As Integer = text.IndexOfAny({" "c, ControlChars.Tab})
        If space < 0 Then Throw New FormatException("a value is missing")
        Dim first As String = text.Substring(0, space)
        Dim rest As String = text.Substring(space).Trim()
        If first = "slave" Then
            _slave = Integer.Parse(rest)
            Return
        End If
        Dim address As Integer = Integer.Parse(first)
        If rest.StartsWith("""") Then
            Dim closing As Integer = rest.IndexOf(""""c, 1)
            If closing < 0 Then Throw New FormatException("the closing quote is missing")
            For Each c As Char In rest.Substring(1, closing - 1)
                setRegister(address, AscW(c) And &HFF)
                address += 1
            Next
        ElseIf rest.StartsWith("*") Then
            Dim parts As String() = rest.Substring(1).Split({" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
            Dim count As Integer = Integer.Parse(parts(0))
            Dim value As Integer = Integer.Parse(parts(1))
            For i As Integer = 0 To count - 1
                setRegister(address + i, value)
            Next
        Else
            For Each value As String In rest.Split({" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
                setRegister(address, Integer.Parse(value))
                address += 1
            Next
        End If
    End Sub

    ''' <summary>The line up to a # that is not inside quotes.</summary>
    Private Shared Function stripComment(line As String) As String
        Dim inQuotes As Boolean = False
        For i As Integer = 0 To line.Length - 1
            If line(i) = """"c Then inQuotes = Not inQuotes
            If line(i) = "#"c AndAlso Not inQuotes Then Return line.Substring(0, i)
        Next
        Return line
    End Function

    ''' <summary>The value (0..65535) of a register; KeyNotFoundException for an unknown address.</summary>
    Public Function getRegister(address As Integer) As Integer
        SyncLock _memory
            Return _memory(address)
        End SyncLock
    End Function

    ''' <summary>Sets a register (the low 16 bits of value); an unknown address becomes known.</summary>
    Public Sub setRegister(address As Integer, value As Integer)
        SyncLock _memory
            _memory(address) = value And &HFFFF
        End SyncLock
    End Sub

    ''' <summary>Serves Modbus TCP on 127.0.0.1:port (0 = any free port); returns the bound port.</summary>
    Public Function StartTcp(port As Integer) As Integer
        Return listen(port, AddressOf serveTcp)
    End Function

    ''' <summary>Serves Modbus RTU frames over TCP on 127.0.0.1:port (0 = any free port); returns the bound port.</summary>
    Public Function StartRtuOverTcp(port As Integer) As Integer
        Return listen(port, AddressOf serveRtuOverTcp)
    End Function

    ''' <summary>Serves Modbus RTU on a serial device (8 data bits, no parity, 1 stop bit).</summary>
    Public Sub StartSerial(portName As String, baudRate As Integer)
        Dim serialPort As New SerialPort(portName, baudRate)
        serialPort.Open()
        SyncLock _serialPorts
            _serialPorts.Add(serialPort)
        End SyncLock
        startThread(Sub() serveRtu(serialPort.BaseStream, Function() serialPort.BytesToRead))
    End Sub

    ''' <summary>Stops every listener, connection and serial port.</summary>
    Public Sub [Stop]()
        SyncLock _listeners
            For Each listener As TcpListener In _listeners
                listener.Stop()
            Next
            _listeners.Clear()
        End SyncLock
        SyncLock _clients
            For Each client As TcpClient In _clients
                client.Close()
            Next
            _clients.Clear()
        End SyncLock
        SyncLock _serialPorts
            For Each serialPort As SerialPort In _serialPorts
                serialPort.Close()
            Next
            _serialPorts.Clear()
        End SyncLock
    End Sub

    Private Function listen(port As Integer, serve As Action(Of TcpClient)) As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        SyncLock _listeners
            _listeners.Add(listener)
        End SyncLock
        startThread(Sub()
                        Try
                            Do
                                Dim client As TcpClient = listener.AcceptTcpClient()
                                client.NoDelay = True
                                SyncLock _clients
                                    _clients.Add(client)
                                End SyncLock
                                startThread(Sub()
                                                Try
                                                    serve(client)
                                                Finally
                                                    SyncLock _clients
                                                        _clients.Remove(client)
                                                    End SyncLock
                                                    client.Close()
                                                End Try
                                            End Sub)
                            Loop
                        Catch ex As Exception
                            ' the listener was stopped
                        End Try
                    End Sub)
        Return CType(listener.LocalEndpoint, IPEndPoint).Port
    End Function

    Private Shared Sub startThread(work As ThreadStart)
        Dim thread As New Thread(work)
        thread.IsBackground = True
        thread.Start()
    End Sub

    ''' <summary>Modbus TCP: MBAP header (transaction, protocol 0, length, unit) and PDU; answers echo transaction and unit.</summary>
    Private Sub serveTcp(client As TcpClient)
        Try
            Dim stream As NetworkStream = client.GetStream()
            Do
                Dim header As Byte() = readExactly(stream, 7)
                If header Is Nothing Then Exit Do
                Dim length As Integer = header(4) * 256 + header(5)
                Dim pdu As Byte() = readExactly(stream, length - 1)
                If pdu Is Nothing Then Exit Do
                Dim answerPdu As Byte() = answer(pdu)
                Dim frame(6 + answerPdu.Length) As Byte
                frame(0) = header(0)
                frame(1) = header(1)
                frame(4) = CByte((answerPdu.Length + 1) \ 256)
                frame(5) = CByte((answerPdu.Length + 1) Mod 256)
                frame(6) = header(6)
                Array.Copy(answerPdu, 0, frame, 7, answerPdu.Length)
                stream.Write(frame, 0, frame.Length)
            Loop
        Catch ex As Exception
            ' the connection was closed
        End Try
    End Sub

    Private Sub serveRtuOverTcp(client As TcpClient)
        serveRtu(client.GetStream(), Function() client.Available)
    End Sub

    ''' <summary>Modbus RTU: address, PDU, CRC-16 (low byte first). Frames for another address or with a bad CRC get no answer.</summary>
    Private Sub serveRtu(stream As Stream, available As Func(Of Integer))
        Try
            Do
                Dim frame As Byte() = readRtuFrame(stream, available)
                If frame Is Nothing Then Exit Do
                ' Address 0 is dropped like any other foreign address. In Modbus RTU, address 0 is
                ' a broadcast whose writes every slave carries out without answering; this stub
                ' neither writes nor answers it.
                If frame.Length < 4 OrElse frame(0) <> _slave Then Continue Do
                Dim crc As Integer = crc16(frame, frame.Length - 2)
                If frame(frame.Length - 2) <> (crc And &HFF) OrElse frame(frame.Length - 1) <> (crc >> 8) Then Continue Do
                Dim pdu(frame.Length - 4) As Byte
                Array.Copy(frame, 1, pdu, 0, pdu.Length)
                Dim answerPdu As Byte() = answer(pdu)
                Dim answerFrame(answerPdu.Length + 2) As Byte
                answerFrame(0) = CByte(_slave)
                Array.Copy(answerPdu, 0, answerFrame, 1, answerPdu.Length)
                crc = crc16(answerFrame, answerFrame.Length - 2)
                answerFrame(answerFrame.Length - 2) = CByte(crc And &HFF)
                answerFrame(answerFrame.Length - 1) = CByte(crc >> 8)
                stream.Write(answerFrame, 0, answerFrame.Length)
            Loop
        Catch ex As Exception
            ' the connection or the port was closed
        End Try
    End Sub

    ''' <summary>An RTU frame: its length follows from the function; for another function, what has arrived after a short pause.</summary>
    Private Shared Function readRtuFrame(stream As Stream, available As Func(Of Integer)) As Byte()
        Dim head As Byte() = readExactly(stream, 2)
        If head Is Nothing Then Return Nothing
        Dim rest As Byte()
        ' The end of a frame comes from the function code and its byte count, not from the silence
        ' of 3.5 characters that Modbus RTU uses between frames. This stub therefore never
        ' realigns on a pause.
        Select Case head(1)
            Case 3, 4, 6
                rest = readExactly(stream, 6)
            Case 16
                Dim fields As Byte() = readExactly(stream, 5)
                If fields Is Nothing Then Return Nothing
                Dim data As Byte() = readExactly(stream, fields(4) + 2)
                If data Is Nothing Then Return Nothing
                rest = fields.Concat(data).ToArray()
            Case Else
                ' For any other function, the stub waits 50 ms and takes the bytes buffered by
                ' then as the rest of the frame. What follows depends on timing: the frame gets
                ' exception 1 if it passes the address and CRC checks, and no answer if it is
                ' short or fails them.
                Thread.Sleep(50)
                rest = readExactly(stream, available())
        End Select
        If rest Is Nothing Then Return Nothing
        Return head.Concat(rest).ToArray()
    End Function

    Private Shared Function readExactly(stream As Stream, count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim offset As Integer = 0
        While offset < count
            Dim read As Integer = stream.Read(buffer, offset, count - offset)
            If read <= 0 Then Return Nothing
            offset += read
        End While
        Return buffer
    End Function

    ''' <summary>The answer PDU to a request PDU: functions 3 and 4 read, 6 and 16 write; else an exception answer.</summary>
    Private Function answer(pdu As Byte()) As Byte()
        Dim functionCode As Byte = pdu(0)
        If functionCode <> 3 AndAlso functionCode <> 4 AndAlso functionCode <> 6 AndAlso functionCode <> 16 Then Return exceptionAnswer(functionCode, 1)
        If pdu.Length < 5 Then Return exceptionAnswer(functionCode, 3)
        Dim address As Integer = pdu(1) * 256 + pdu(2)
        Dim word As Integer = pdu(3) * 256 + pdu(4)
        SyncLock _memory
            Select Case functionCode
                Case 3, 4
                    If word = 0 OrElse word > MAX_READ Then Return exceptionAnswer(functionCode, 3)
                    If Not isKnown(address, word) Then Return exceptionAnswer(functionCode, 2)
                    Dim result(1 + word * 2) As Byte
                    result(0) = functionCode
                    result(1) = CByte(word * 2)
                    For i As Integer = 0 To word - 1
                        result(2 + i * 2) = CByte(_memory(address + i) >> 8)
                        result(3 + i * 2) = CByte(_memory(address + i) And &HFF)
                    Next
                    Return result
                Case 6
                    If Not isKnown(address, 1) Then Return exceptionAnswer(functionCode, 2)
                    _memory(address) = word
                    Return pdu.Take(5).ToArray()
                Case Else
                    If word = 0 OrElse word > MAX_WRITE OrElse pdu.Length < 6 + word * 2 OrElse pdu(5) <> word * 2 Then Return exceptionAnswer(functionCode, 3)
                    If Not isKnown(address, word) Then Return exceptionAnswer(functionCode, 2)
                    For i As Integer = 0 To word - 1
                        _memory(address + i) = pdu(6 + i * 2) * 256 + pdu(7 + i * 2)
                    Next
                    Return pdu.Take(5).ToArray()
            End Select
        End SyncLock
    End Function

    Private Function isKnown(address As Integer, count As Integer) As Boolean
        For i As Integer = 0 To count - 1
            If Not _memory.ContainsKey(address + i) Then Return False
        Next
        Return True
    End Function

    Private Shared Function exceptionAnswer(functionCode As Byte, code As Byte) As Byte()
        Return {CByte(functionCode Or &H80), code}
    End Function

    ''' <summary>Modbus CRC-16 (polynomial A001, start FFFF) of the first count bytes.</summary>
    Private Shared Function crc16(data As Byte(), count As Integer) As Integer
        Dim crc As Integer = &HFFFF
        For i As Integer = 0 To count - 1
            crc = crc Xor data(i)
            For bit As Integer = 0 To 7
                If (crc And 1) <> 0 Then
                    crc = (crc >> 1) Xor &HA001
                Else
                    crc >>= 1
                End If
            Next
        Next
        Return crc
    End Function
End Class
