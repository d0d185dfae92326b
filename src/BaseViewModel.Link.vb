Imports System.IO.Ports
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Threading
Imports HidLibrary

''' <summary>
''' The link to the device: connect and disconnect, the worker thread that lets _channelClass
''' execute each request, the dispatcher of the answers to their handlers and the idle refresh.
''' </summary>
Partial Public Class BaseViewModel
    ''' <summary>How long the worker waits for a request before it checks the link again.</summary>
    Private Const WORKER_WAIT_MS As Integer = 500
    Private Const REFRESH_PERIOD_MS As Integer = 1000

    Private _refreshTimer As Timer

    ''' <summary>
    ''' Opens the selected channel's link, starts the worker and queues the model check. Unless
    ''' keepOpen is set, manageModelRead closes the link after the check.
    ''' </summary>
    Private Sub connect(setting As ChannelClass.CX01_CONNECTION_SETTING, keepOpen As Boolean)
        Try
            ' The channel is the device's, also when it was picked or changed but not saved yet.
            If _channel Is Nothing OrElse _channel.IdCanale <> _device.IdCanale Then _channel = Model.selectCanaleByIdCanale(_device.IdCanale)
            _log.Info($"{Common.Utility.whoIAm(MethodBase.GetCurrentMethod())} {_channel.Tipo}")
            Select Case _channel.Tipo
                Case Channel.CHANNEL_TYPE.SERIAL
                    _serialPort = New SerialPort(_channel.PortName, _channel.BaudRate, _channel.Parity, _channel.DataBits, _channel.StopBits)
                    _serialPort.Open()
                    _channelClass = New ChannelClass(_serialPort, _channel)
                Case Channel.CHANNEL_TYPE.TCP
                    _socket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                    _socket.Connect(_channel.IpAddress, _channel.Port)
                    _channelClass = New ChannelClass(_socket, _channel)
                Case Channel.CHANNEL_TYPE.USB
                    _hidDevice = HidDevices.GetDevice(_channel.PortName)
                    _hidDevice.OpenDevice()
                    _channelClass = New ChannelClass(_hidDevice, _channel)
            End Select

            _avoidADisconnectAfterModelRead = keepOpen
            _device.IsChannelOpen = True
            ConnectLabel = Application.InteractionLayer.getResource("Connected")

            Dim channelClass As ChannelClass = _channelClass
            _workerThread = New Thread(Sub() work(channelClass))
            _workerThread.IsBackground = True
            _workerThread.SetApartmentState(ApartmentState.STA)
            _workerThread.Start()

            IsBusy = True
            _requestQueue.enqueue(New QueueItem(QueueItem.ITEM_TYPE.MODEL_READ))
        Catch ex As Exception
            _log.Error($"{Common.Utility.whoIAm(MethodBase.GetCurrentMethod())} {ex.Message}{vbCrLf}{ex.StackTrace}")
            Message = $"[{Date.Now.ToString}] {ex.Message}"
            MessageStyle = Application.Current.Resources("TextblockStyleError")
        End Try
    End Sub

    ''' <summary>
    ''' Closes the link; the worker ends by itself once its link is closed.
    ''' </summary>
    Private Sub disconnect(isError As Boolean)
        Try
            _log.Info($"{Common.Utility.whoIAm(MethodBase.GetCurrentMethod())}")
            If _channelClass IsNot Nothing Then
                _channelClass.ConnectionClosedReason = ChannelClass.CONNECTION_CLOSED_REASON.CLOSED_BY_USER
                _channelClass.closeConnection(isError)
            End If
            _workerThread = Nothing
            If _device IsNot Nothing Then _device.IsChannelOpen = False
        Catch ex As Exception
            _log.Error($"{Common.Utility.whoIAm(MethodBase.GetCurrentMethod())} {ex.Message}{vbCrLf}{ex.StackTrace}")
        End Try
    End Sub

    ''' <summary>
    ''' Queues a request to the device, connecting first when the link is closed; nothing is queued
    ''' when the link can't be opened. busy: the request's handler clears IsBusy. A request queued
    ''' ends the user's Cancel of those before it.
    ''' </summary>
    Private Sub sendToDevice(item As QueueItem, busy As Boolean)
        If _device Is Nothing Then Return
        If Not _device.IsChannelOpen Then connect(ChannelClass.CX01_CONNECTION_SETTING.DEFAULT_CONNECTION, True)
        If Not _device.IsChannelOpen Then Return
        If busy Then IsBusy = True
        _isOperationCancelledByUser = False
        _requestQueue.enqueue(item)
    End Sub

    Private Sub onReconnect()
        disconnect(False)
        connect(ChannelClass.CX01_CONNECTION_SETTING.DEFAULT_CONNECTION, True)
    End Sub

    Private Sub onCancel()
        _isOperationCancelledByUser = True
        _requestQueue.clear()
        IsBusy = False
    End Sub

    Private Sub initLink()
        _refreshTimer = New Timer(AddressOf onRefreshTimer, Nothing, REFRESH_PERIOD_MS, REFRESH_PERIOD_MS)
    End Sub

    ''' <summary>
    ''' While the link is open and nothing waits, queues the reading of the current screen.
    ''' </summary>
    Private Sub onRefreshTimer(state As Object)
        Try
            If _device Is Nothing OrElse Not _device.IsChannelOpen OrElse _requestQueue.Count > 0 OrElse IsBusy Then Return
            Dim item As QueueItem
            Select Case ViewName
                Case "Monitoring"
                    If _menuMeasuresSelected Is Nothing Then Return
                    item = New QueueItem(QueueItem.ITEM_TYPE.PAGE_LOAD_MENU)
                    item.ActionType = QueueItem.ACTION_TYPE.PAGE_REFRESH
                    item.IdMenuMeasure = _menuMeasuresSelected.IdMenuMeasure
                    item.IdPageIndicators = _menuMeasuresSelected.IdMenuPagina
                Case "Trend"
                    If _chart Is Nothing Then Return
                    item = New QueueItem(QueueItem.ITEM_TYPE.TREND_LOAD_MEASURES) With {.Chart = _chart}
                Case Else
                    item = New QueueItem(QueueItem.ITEM_TYPE.READ_STATUS)
            End Select
            _requestQueue.enqueue(item)
        Catch ex As Exception
            _log.Error($"{Common.Utility.whoIAm(MethodBase.GetCurrentMethod())} {ex.Message}{vbCrLf}{ex.StackTrace}")
        End Try
    End Sub

    ''' <summary>
    ''' The worker (_workerThread): while its link is open, executes each request and queues it as an answer.
    ''' A request taken after the link closed goes back to the queue for the next link.
    ''' </summary>
    Private Sub work(channelClass As ChannelClass)
        While channelClass.IsOpen
            Try
                Dim item As QueueItem = _requestQueue.dequeue(WORKER_WAIT_MS)
                If item Is Nothing Then Continue While
                If Not channelClass.IsOpen Then
                    _requestQueue.enqueue(item)
                    Exit While
                End If
                item.Culture = Application.InteractionLayer.Culture
                If item.IdModello = 0 AndAlso _device IsNot Nothing Then item.IdModello = _device.IdModello
                If item.IdDispositivo = 0 AndAlso _device IsNot Nothing Then item.IdDispositivo = _device.IdDispositivo
                channelClass.execute(item)
                _answerQueue.enqueue(item)
            Catch ex As Exception
                _log.Error($"{Common.Utility.whoIAm(MethodBase.GetCurrentMethod())} {ex.Message}{vbCrLf}{ex.StackTrace}")
            End Try
        End While
    End Sub

    ''' <summary>
    ''' The dispatcher: hands each answer to the handler of its type, on the worker's thread.
    ''' </summary>
    Private Sub onAnswer(item As QueueItem) Handles _answerQueue.ItemEnqueued
        Try
            ' The answer is handled here, so it leaves the queue.
            _answerQueue.dequeue(0)
            Select Case item.Type
                Case QueueItem.ITEM_TYPE.MODEL_READ : manageModelRead(item)
                Case QueueItem.ITEM_TYPE.READ_STATUS : manageReadStatus(item)
                Case QueueItem.ITEM_TYPE.KEEP_ALIVE
                    manageReadStatus(item)
                    ' A keep-alive with a menu code (set after the password read) also reads that menu.
                    If item.ParameterMenuCode <> -1 Then _requestQueue.enqueue(New QueueItem(QueueItem.ITEM_TYPE.PARAMETER_READ) With {.ParameterMenuCode = item.ParameterMenuCode})
                Case QueueItem.ITEM_TYPE.PAGE_LOAD_MENU : managePageLoadMenu(item)
                Case QueueItem.ITEM_TYPE.TREND_LOAD_MEASURES : manageTrendLoadMeasures(item)
                Case QueueItem.ITEM_TYPE.PARAMETER_READ : manageParameterRead(item)
                Case QueueItem.ITEM_TYPE.PARAMETER_READ_ALL : manageParameterReadAll(item)
                Case QueueItem.ITEM_TYPE.PAR_AUTH_READ : manageParAuthRead(item)
                Case QueueItem.ITEM_TYPE.PARAMETER_WRITE : manageParameterWrite(item)
                Case QueueItem.ITEM_TYPE.PARAMETER_WRITE_ALL : manageParameterWriteAll(item)
                Case QueueItem.ITEM_TYPE.PARAMETER_WRITE_CHECK_PASSWORDS : manageParameterWriteCheckPasswords(item)
                Case QueueItem.ITEM_TYPE.PARAMETER_WRITE_ALL_CHECK_PASSWORDS : manageParameterWriteAllCheckPasswords(item)
                Case QueueItem.ITEM_TYPE.PARAMETER_RESET_TO_DEFAULT : manageParameterResetToDefault(item)
                Case QueueItem.ITEM_TYPE.READ_DEVICE_PASSWORDS : manageReadDevicePasswords(item)
                Case QueueItem.ITEM_TYPE.READ_DEVICE_PASSWORDS_FLASHLOADER : manageReadDevicePasswordsFlashloader(item)
                Case QueueItem.ITEM_TYPE.READ_DEVICE_PASSWORDS_PROJECT : manageReadDevicePasswordsProject(item)
                Case QueueItem.ITEM_TYPE.COMMAND_SEND : manageCommandSend(item)
                Case QueueItem.ITEM_TYPE.INFO_TEXT_READ : manageInfoTextRead(item)
                Case QueueItem.ITEM_TYPE.INFO_TEXT_WRITE : manageInfoTextWrite()
                Case QueueItem.ITEM_TYPE.LOGO_READ : manageLogoRead(item)
                Case QueueItem.ITEM_TYPE.LOGO_WRITE : manageLogoWrite(item)
                Case QueueItem.ITEM_TYPE.SENS_READ : manageSensRead(item)
                Case QueueItem.ITEM_TYPE.SENS_WRITE : manageSensWrite(item)
                Case QueueItem.ITEM_TYPE.THERM_PROT_READ : manageThermProtRead(item)
                Case QueueItem.ITEM_TYPE.THERM_PROT_WRITE : manageThermProtWrite(item)
                Case QueueItem.ITEM_TYPE.READ_CLOCK_DEVICE : manageReadClockDevice(item)
                Case QueueItem.ITEM_TYPE.SET_CLOCK_DEVICE : manageSetClockDevice(item)
                Case QueueItem.ITEM_TYPE.LOG_OFFLINE_READ_CONFIGURATION : manageLogOfflineReadConfiguration(item)
                Case QueueItem.ITEM_TYPE.LOG_OFFLINE_SET_CLOCK : manageLogOfflineSetClock(item)
                Case QueueItem.ITEM_TYPE.LOG_OFFLINE_SET_TYPE : manageLogOfflineSetType(item)
                Case QueueItem.ITEM_TYPE.LOG_OFFLINE_SET_START_TYPE : manageLogOfflineSetStartType(item)
                Case QueueItem.ITEM_TYPE.LOG_OFFLINE_SET_DAYLIGHT_SAVING_TIME : manageLogOfflineSetDaylightSavingTime(item)
                Case QueueItem.ITEM_TYPE.LOG_OFFLINE_SET_SYNC_WITH_CLOCK : manageLogOfflineSetSyncWithClock(item)
                Case QueueItem.ITEM_TYPE.LOG_OFFLINE_WRITE_CONFIGURATION : manageLogOfflineWriteConfiguration()
                Case QueueItem.ITEM_TYPE.LOG_OFFLINE_SETTING_READING : manageLogOfflineSettingReading(item)
                Case QueueItem.ITEM_TYPE.LOG_OFFLINE_READING : manageLogOfflineReading(item)
                Case QueueItem.ITEM_TYPE.LOG_OFFLINE_READING_BUILT_IN_MEMORY : manageLogOfflineReadingBuiltInMemory(item)
                Case QueueItem.ITEM_TYPE.LOG_OFFLINE_READ_WAVEFORM_BASE_ADDRESS : manageWaveFormReadBaseAddress(item)
                Case QueueItem.ITEM_TYPE.LOG_OFFLINE_READ_HEADER_DATE_WAVEFORM : manageWaveFormHeaderDate(item)
                Case QueueItem.ITEM_TYPE.LOG_OFFLINE_READ_WAVEFORM : manageWaveFormRead(item)
                Case QueueItem.ITEM_TYPE.EVENT_READ : manageEventRead(item)
                Case QueueItem.ITEM_TYPE.ALARM_READ : manageAlarmRead(item)
                Case Else : _log.Error($"{Common.Utility.whoIAm(MethodBase.GetCurrentMethod())} No handler for {item.Type}")
            End Select
        Catch ex As Exception
            _log.Error($"{Common.Utility.whoIAm(MethodBase.GetCurrentMethod())} {ex.Message}{vbCrLf}{ex.StackTrace}")
        End Try
    End Sub

    Private Sub onConnectionClosed(reason As ChannelClass.CONNECTION_CLOSED_REASON) Handles _channelClass.ConnectionClosed
        Try
            _log.Info($"{Common.Utility.whoIAm(MethodBase.GetCurrentMethod())} {reason}")
            If _device IsNot Nothing Then _device.IsChannelOpen = False
            ConnectLabel = Application.InteractionLayer.getResource("Disconnected")
        Catch ex As Exception
            _log.Error($"{Common.Utility.whoIAm(MethodBase.GetCurrentMethod())} {ex.Message}{vbCrLf}{ex.StackTrace}")
        End Try
    End Sub

    Private Sub onMessageReceived(item As QueueItem) Handles _channelClass.MessageReceived
        manageMessageReceived(item)
    End Sub

    ''' <summary>
    ''' The model id of the database for the model code answered in messages(0), or Nothing.
    ''' </summary>
    Private Function getIdModello(messages As List(Of ModbusProtocol.Message)) As Long?
        If messages.Count = 0 OrElse messages(0).AnswerP Is Nothing Then Return Nothing
        Return Model.selectIdModelloByCodice(messages(0).AnswerP.Data)
    End Function
End Class
