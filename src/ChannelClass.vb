Imports System.IO
Imports System.IO.Ports
Imports System.Net.Sockets
Imports System.Reflection
Imports HidLibrary
Imports ModbusProtocol

''' <summary>
''' The link to the device over the selected channel: it sends the Modbus messages of each request
''' and reads their answers. The link is opened by the caller: a serial port (Modbus RTU), a socket
''' (Modbus TCP) or a USB HID adapter (Modbus RTU, the frame bytes carried in HID reports of
''' HID_REPORT_LENGTH bytes: report id 0, the count of bytes, the bytes).
''' Each ITEM_TYPE has one method that builds its messages and sends them with send; the areas of
''' the program add theirs in partial files ChannelClass.&lt;Area&gt;.vb and a Case line in execute.
''' </summary>
Partial Public Class ChannelClass
    Public Enum CONNECTION_CLOSED_REASON
        UNKNOWN = 0
        CLOSED_BY_USER
        CLOSED_AFTER_DEVICE_CHECK_CONNECTION
        CONNECTION_ERROR
    End Enum

    Public Enum CX01_CONNECTION_SETTING
        DEFAULT_CONNECTION = 0
    End Enum

    ''' <summary>The most registers that one read (functions 3 and 4) may ask for.</summary>
    Private Const MAX_READ_REGISTERS As Integer = 125
    ''' <summary>The most registers that one write (function 16) may carry.</summary>
    Private Const MAX_WRITE_REGISTERS As Integer = 123
    Private Const HID_REPORT_LENGTH As Integer = 64

    ''' <summary>Raised once when the link closes, by closeConnection or on a link error.</summary>
    Public Event ConnectionClosed(reason As CONNECTION_CLOSED_REASON)
    ''' <summary>Raised after each message of a request, with item.TaskPercentage set.</summary>
    Public Event MessageReceived(item As QueueItem)

    Private ReadOnly _log As log4net.ILog = log4net.LogManager.GetLogger(GetType(ChannelClass))
    Private ReadOnly _channel As Channel
    Private ReadOnly _protocol As Constants.PROTOCOL
    Private ReadOnly _serialPort As SerialPort
    Private ReadOnly _socket As Socket
    Private ReadOnly _hidDevice As HidDevice
    Private ReadOnly _hidInput As New List(Of Byte)
    Private ReadOnly _lock As New Object
    Private _isOpen As Boolean = True
    Private _transactionId As Integer

    Public Sub New(serialPort As SerialPort, channel As Channel)
        Me.New(channel, Constants.PROTOCOL.RTU)
        _serialPort = serialPort
        _serialPort.ReadTimeout = channel.TimeoutMs
        _serialPort.WriteTimeout = channel.TimeoutMs
    End Sub

    Public Sub New(socket As Socket, channel As Channel)
        Me.New(channel, Constants.PROTOCOL.TCP)
        _socket = socket
        _socket.ReceiveTimeout = channel.TimeoutMs
        _socket.SendTimeout = channel.TimeoutMs
    End Sub

    Public Sub New(hidDevice As HidDevice, channel As Channel)
        Me.New(channel, Constants.PROTOCOL.RTU)
        _hidDevice = hidDevice
    End Sub

    Private Sub New(channel As Channel, protocol As Constants.PROTOCOL)
        _channel = channel
        _protocol = protocol
    End Sub

    ''' <summary>
    ''' The reason that the ConnectionClosed event carries; set it before closeConnection.
    ''' </summary>
    Public Property ConnectionClosedReason As CONNECTION_CLOSED_REASON

    ''' <summary>
    ''' True until the link closes.
    ''' </summary>
    Public ReadOnly Property IsOpen As Boolean
        Get
            Return _isOpen
        End Get
    End Property

    ''' <summary>
    ''' Sends the messages of the item's type and fills item.Messages with them and their answers.
    ''' A message without a valid answer keeps AnswerP Nothing and has ErrorMessage set.
    ''' </summary>
    Public Sub execute(item As QueueItem)
        Try
            _log.Info($"{Common.Utility.whoIAm(MethodBase.GetCurrentMethod())} {item.Type}")
            ' An item queued again (a retry) is sent anew.
            item.Messages.Clear()
            Select Case item.Type
                Case QueueItem.ITEM_TYPE.MODEL_READ : readModel(item)
                Case QueueItem.ITEM_TYPE.READ_STATUS, QueueItem.ITEM_TYPE.KEEP_ALIVE : readStatus(item)
                Case QueueItem.ITEM_TYPE.EVENT_READ : buildEventRead(item)
                Case QueueItem.ITEM_TYPE.ALARM_READ : buildAlarmRead(item)
                Case QueueItem.ITEM_TYPE.PAGE_LOAD_MENU : readMenuMeasures(item)
                Case QueueItem.ITEM_TYPE.TREND_LOAD_MEASURES : readChartMeasures(item)
                Case QueueItem.ITEM_TYPE.LOG_OFFLINE_READ_CONFIGURATION : readLogConfiguration(item)
                Case QueueItem.ITEM_TYPE.LOG_OFFLINE_SET_CLOCK : writeLogClock(item)
                Case QueueItem.ITEM_TYPE.LOG_OFFLINE_SET_TYPE : writeLogSetting(item, RegisterMap.LOG_TYPE)
                Case QueueItem.ITEM_TYPE.LOG_OFFLINE_SET_START_TYPE : writeLogSetting(item, RegisterMap.LOG_START_TYPE)
                Case QueueItem.ITEM_TYPE.LOG_OFFLINE_SET_DAYLIGHT_SAVING_TIME : writeLogSetting(item, RegisterMap.LOG_DAYLIGHT_SAVING_TIME)
                Case QueueItem.ITEM_TYPE.LOG_OFFLINE_SET_SYNC_WITH_CLOCK : writeLogSetting(item, RegisterMap.LOG_SYNC_WITH_CLOCK)
                Case QueueItem.ITEM_TYPE.LOG_OFFLINE_WRITE_CONFIGURATION : writeLogConfiguration(item)
                Case QueueItem.ITEM_TYPE.LOG_OFFLINE_SETTING_READING : readLogPointers(item)
                Case QueueItem.ITEM_TYPE.LOG_OFFLINE_READING : readLogRecords(item)
                Case QueueItem.ITEM_TYPE.LOG_OFFLINE_READING_BUILT_IN_MEMORY : readLogBuiltInMemory(item)
                Case QueueItem.ITEM_TYPE.LOG_OFFLINE_READ_WAVEFORM_BASE_ADDRESS : send(item, readRegisters(RegisterMap.WAVEFORM_BASE_ADDRESS, 1))
                Case QueueItem.ITEM_TYPE.LOG_OFFLINE_READ_HEADER_DATE_WAVEFORM : readWaveForms(item)
                Case QueueItem.ITEM_TYPE.LOG_OFFLINE_READ_WAVEFORM : readWaveForms(item)
                Case QueueItem.ITEM_TYPE.PARAMETER_READ, QueueItem.ITEM_TYPE.PARAMETER_READ_ALL : readParameters(item)
                Case QueueItem.ITEM_TYPE.PAR_AUTH_READ : send(item, readRegisters(RegisterMap.PAR_AUTH, 1))
                Case QueueItem.ITEM_TYPE.READ_DEVICE_PASSWORDS, QueueItem.ITEM_TYPE.READ_DEVICE_PASSWORDS_FLASHLOADER, QueueItem.ITEM_TYPE.READ_DEVICE_PASSWORDS_PROJECT,
                     QueueItem.ITEM_TYPE.PARAMETER_WRITE_CHECK_PASSWORDS, QueueItem.ITEM_TYPE.PARAMETER_WRITE_ALL_CHECK_PASSWORDS : readParameters(item, {RegisterMap.PSW_ENABLE, RegisterMap.PSW_USER, RegisterMap.PSW_ADVANCED})
                Case QueueItem.ITEM_TYPE.PARAMETER_WRITE, QueueItem.ITEM_TYPE.PARAMETER_WRITE_ALL : writeParameters(item)
                Case QueueItem.ITEM_TYPE.PARAMETER_RESET_TO_DEFAULT, QueueItem.ITEM_TYPE.COMMAND_SEND : send(item, writeRegisters(RegisterMap.COMMAND, {item.Command.Codice}))
                Case QueueItem.ITEM_TYPE.INFO_TEXT_READ : send(item, readRegisters(RegisterMap.INFO_TEXT, 160))
                Case QueueItem.ITEM_TYPE.INFO_TEXT_WRITE : writeInfoText(item)
                ' The logo in 16 reads of 80 registers.
                Case QueueItem.ITEM_TYPE.LOGO_READ : send(item, Enumerable.Range(0, 16).Select(Function(k) readRegisters(RegisterMap.LOGO + k * 80, 80)(0)).ToList())
                Case QueueItem.ITEM_TYPE.LOGO_WRITE : writeLogo(item)
                Case QueueItem.ITEM_TYPE.SENS_READ : readSensors(item)
                Case QueueItem.ITEM_TYPE.SENS_WRITE : writeSensors(item)
                Case QueueItem.ITEM_TYPE.THERM_PROT_READ : send(item, readRegisters(RegisterMap.THERMAL_PROTECTIONS, 256))
                Case QueueItem.ITEM_TYPE.THERM_PROT_WRITE : writeProtections(item)
                Case QueueItem.ITEM_TYPE.READ_CLOCK_DEVICE : send(item, readRegisters(RegisterMap.CLOCK, 6))
                Case QueueItem.ITEM_TYPE.SET_CLOCK_DEVICE : setClock(item)
                Case Else : _log.Error($"{Common.Utility.whoIAm(MethodBase.GetCurrentMethod())} No messages for {item.Type}")
            End Select
        Catch ex As Exception
            _log.Error($"{Common.Utility.whoIAm(MethodBase.GetCurrentMethod())} {ex.Message}{vbCrLf}{ex.StackTrace}")
        End Try
    End Sub

    ''' <summary>
    ''' Closes the link and raises ConnectionClosed with ConnectionClosedReason, once.
    ''' isError: the link failed (the reason becomes CONNECTION_ERROR); False keeps the reason set.
    ''' </summary>
    Public Sub closeConnection(isError As Boolean)
        SyncLock _lock
            If Not _isOpen Then Return
            _isOpen = False
        End SyncLock
        Try
            If isError Then ConnectionClosedReason = CONNECTION_CLOSED_REASON.CONNECTION_ERROR
            _log.Info($"{Common.Utility.whoIAm(MethodBase.GetCurrentMethod())} {ConnectionClosedReason}")
            If _serialPort IsNot Nothing Then _serialPort.Close()
            If _socket IsNot Nothing Then _socket.Close()
            If _hidDevice IsNot Nothing Then _hidDevice.CloseDevice()
        Catch ex As Exception
            _log.Error($"{Common.Utility.whoIAm(MethodBase.GetCurrentMethod())} {ex.Message}{vbCrLf}{ex.StackTrace}")
        End Try
        RaiseEvent ConnectionClosed(ConnectionClosedReason)
    End Sub

#Region "Builders"
    ''' <summary>
    ''' Messages(0): the model code; Messages(1): the serial number (UINT32), also item.Measure.
    ''' </summary>
    Private Sub readModel(item As QueueItem)
        Dim messages As List(Of Message) = readRegisters(RegisterMap.MODEL_CODE, 1)
        Dim serialNumber As Message = readRegisters(RegisterMap.SERIAL_NUMBER, 2)(0)
        serialNumber.Format = Constants.DATA_FORMAT.UINT32
        messages.Add(serialNumber)
        item.Measure = serialNumber
        send(item, messages)
    End Sub

    ''' <summary>
    ''' Messages(0): the status register, also item.ReadStatus.
    ''' </summary>
    Private Sub readStatus(item As QueueItem)
        send(item, readRegisters(RegisterMap.STATUS, 1))
        If item.Messages(0).AnswerP IsNot Nothing Then item.ReadStatus = CByte(item.Messages(0).AnswerP.Data)
    End Sub
#End Region

#Region "Helpers for the builders"
    ''' <summary>
    ''' The reads (function 4) of quantity registers from address, at most 125 registers each.
    ''' </summary>
    Private Function readRegisters(address As Integer, quantity As Integer) As List(Of Message)
        Dim messages As New List(Of Message)
        For offset As Integer = 0 To quantity - 1 Step MAX_READ_REGISTERS
            messages.Add(New Message(_channel.SlaveAddress, Constants.MODBUS_FUNCTION.f4_READINPUT_REGISTER, address + offset, Math.Min(MAX_READ_REGISTERS, quantity - offset)))
        Next
        Return messages
    End Function

    ''' <summary>
    ''' The writes of values from address: function 6 for one value, else function 16 with at most
    ''' 123 registers each.
    ''' </summary>
    Private Function writeRegisters(address As Integer, values As Integer()) As List(Of Message)
        Dim messages As New List(Of Message)
        If values.Length = 1 Then
            messages.Add(New Message(_channel.SlaveAddress, Constants.MODBUS_FUNCTION.f6_WRITE_SINGLE_REGISTER, address, values))
            Return messages
        End If
        For offset As Integer = 0 To values.Length - 1 Step MAX_WRITE_REGISTERS
            messages.Add(New Message(_channel.SlaveAddress, Constants.MODBUS_FUNCTION.f16_WRITE_MULTIPLE_REGISTERS, address + offset, values.Skip(offset).Take(MAX_WRITE_REGISTERS).ToArray()))
        Next
        Return messages
    End Function

    ''' <summary>
    ''' Sends each message, reads its answer, adds it to item.Messages and reports the progress.
    ''' </summary>
    Private Sub send(item As QueueItem, messages As List(Of Message))
        For i As Integer = 0 To messages.Count - 1
            transmit(messages(i))
            item.Messages.Add(messages(i))
            item.TaskPercentage = (i + 1) * 100 \ messages.Count
            RaiseEvent MessageReceived(item)
        Next
    End Sub
#End Region

#Region "Framing"
    ''' <summary>
    ''' Sends one request and reads its answer into message (AnswerP or ErrorMessage). A timeout
    ''' keeps the link; any other failure closes it.
    ''' </summary>
    Private Sub transmit(message As Message)
        If Not _isOpen Then
            message.ErrorMessage = "Link closed"
            Return
        End If
        Try
            _transactionId = (_transactionId + 1) And &HFFFF
            Dim request As Byte() = ProtocolModbus.buildRequest(message, _protocol, _transactionId)
            Dim frame As Byte()
            If _protocol = Constants.PROTOCOL.TCP Then
                _socket.Send(request)
                ' An answer to an earlier request (after its timeout) is skipped by its transaction id.
                Do
                    Dim header As Byte() = readBytes(7)
                    frame = header.Concat(readBytes(header(4) * 256 + header(5) - 1)).ToArray()
                Loop Until frame(0) * 256 + frame(1) = _transactionId
            Else
                ' What is left of an earlier answer (after its timeout) is dropped.
                If _serialPort IsNot Nothing Then _serialPort.DiscardInBuffer()
                _hidInput.Clear()
                writeRtu(request)
                Dim header As Byte() = readBytes(3)
                frame = header.Concat(readBytes(ProtocolModbus.rtuFrameLength(header) - 3)).ToArray()
            End If
            ProtocolModbus.parseAnswer(message, frame, _protocol)
        Catch ex As TimeoutException
            message.ErrorMessage = "Timeout"
        Catch ex As Exception
            message.ErrorMessage = ex.Message
            closeConnection(True)
        End Try
        If message.ErrorMessage IsNot Nothing Then _log.Error($"{Common.Utility.whoIAm(MethodBase.GetCurrentMethod())} Address {message.Address}: {message.ErrorMessage}")
    End Sub

    Private Sub writeRtu(request As Byte())
        If _serialPort IsNot Nothing Then
            _serialPort.Write(request, 0, request.Length)
            Return
        End If
        For offset As Integer = 0 To request.Length - 1 Step HID_REPORT_LENGTH - 2
            Dim report(HID_REPORT_LENGTH - 1) As Byte
            report(1) = CByte(Math.Min(HID_REPORT_LENGTH - 2, request.Length - offset))
            Array.Copy(request, offset, report, 2, report(1))
            If Not _hidDevice.Write(report) Then Throw New IOException("HID write failed")
        Next
    End Sub

    ''' <summary>
    ''' The next count bytes of the link; TimeoutException when they do not come in time.
    ''' </summary>
    Private Function readBytes(count As Integer) As Byte()
        Dim bytes(count - 1) As Byte
        Dim done As Integer = 0
        If _serialPort IsNot Nothing Then
            While done < count
                done += _serialPort.Read(bytes, done, count - done)
            End While
        ElseIf _socket IsNot Nothing Then
            Try
                While done < count
                    Dim n As Integer = _socket.Receive(bytes, done, count - done, SocketFlags.None)
                    If n = 0 Then Throw New IOException("Connection closed by the device")
                    done += n
                End While
            Catch ex As SocketException When ex.SocketErrorCode = SocketError.TimedOut OrElse ex.SocketErrorCode = SocketError.WouldBlock
                Throw New TimeoutException()
            End Try
        Else
            While _hidInput.Count < count
                Dim data As HidDeviceData = _hidDevice.Read(_channel.TimeoutMs)
                If data.Status = HidDeviceData.ReadStatus.WaitTimedOut Then Throw New TimeoutException()
                If data.Status <> HidDeviceData.ReadStatus.Success Then Throw New IOException($"HID read: {data.Status}")
                _hidInput.AddRange(data.Data.Skip(2).Take(data.Data(1)))
            End While
            _hidInput.CopyTo(0, bytes, 0, count)
            _hidInput.RemoveRange(0, count)
        End If
        Return bytes
    End Function
#End Region
End Class
