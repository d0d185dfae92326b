Imports System.Collections.ObjectModel
Imports System.IO.Ports
Imports System.Reflection
Imports Common

''' <summary>
''' The Channel and Device screens: the channels and devices of the database, their save, and the
''' link buttons of the device (connect, disconnect, check model).
''' </summary>
Partial Public Class BaseViewModel
    Private _channels As ObservableCollection(Of Channel)
    Private _deviceModels As List(Of KeyValuePair(Of Long, String))
    Private _saveChannel As DelegateCommand
    Private _saveDevice As DelegateCommand
    Private _connectDevice As DelegateCommand
    Private _disconnectDevice As DelegateCommand
    Private _checkDeviceModel As DelegateCommand

    Public ReadOnly Property ChannelTypes As Array = [Enum].GetValues(GetType(Channel.CHANNEL_TYPE))
    Public ReadOnly Property Parities As Array = [Enum].GetValues(GetType(Parity))
    Public ReadOnly Property StopBitsValues As Array = [Enum].GetValues(GetType(StopBits))

    Public ReadOnly Property PortNames As String()
        Get
            Return SerialPort.GetPortNames()
        End Get
    End Property

    Public Property Channels As ObservableCollection(Of Channel)
        Get
            Return _channels
        End Get
        Set(value As ObservableCollection(Of Channel))
            _channels = value
            RaisePropertyChanged("Channels")
        End Set
    End Property

    ''' <summary>The models of the database: id and model code.</summary>
    Public Property DeviceModels As List(Of KeyValuePair(Of Long, String))
        Get
            Return _deviceModels
        End Get
        Set(value As List(Of KeyValuePair(Of Long, String)))
            _deviceModels = value
            RaisePropertyChanged("DeviceModels")
        End Set
    End Property

    Public ReadOnly Property SaveChannel As DelegateCommand
        Get
            If _saveChannel Is Nothing Then _saveChannel = New DelegateCommand(Sub(p) onSaveChannel())
            Return _saveChannel
        End Get
    End Property

    Public ReadOnly Property SaveDevice As DelegateCommand
        Get
            If _saveDevice Is Nothing Then _saveDevice = New DelegateCommand(Sub(p) onSaveDevice())
            Return _saveDevice
        End Get
    End Property

    Public ReadOnly Property ConnectDevice As DelegateCommand
        Get
            If _connectDevice Is Nothing Then _connectDevice = New DelegateCommand(Sub(p) If _device?.IsChannelOpen = False Then connect(ChannelClass.CX01_CONNECTION_SETTING.DEFAULT_CONNECTION, True))
            Return _connectDevice
        End Get
    End Property

    Public ReadOnly Property DisconnectDevice As DelegateCommand
        Get
            If _disconnectDevice Is Nothing Then _disconnectDevice = New DelegateCommand(Sub(p) disconnect(False))
            Return _disconnectDevice
        End Get
    End Property

    ''' <summary>
    ''' Reads the model on a link of its own, which manageModelRead closes after the check.
    ''' </summary>
    Public ReadOnly Property CheckDeviceModel As DelegateCommand
        Get
            If _checkDeviceModel Is Nothing Then
                _checkDeviceModel = New DelegateCommand(Sub(p)
                                                            If _device Is Nothing Then Return
                                                            If _device.IsChannelOpen Then disconnect(False)
                                                            connect(ChannelClass.CX01_CONNECTION_SETTING.DEFAULT_CONNECTION, False)
                                                        End Sub)
            End If
            Return _checkDeviceModel
        End Get
    End Property

    Private Sub openChannel(isNew As Boolean)
        Try
            _log.Info($"{Utility.whoIAm(MethodBase.GetCurrentMethod())} {isNew}")
            loadChannels(If(isNew, New Channel, _channel))
        Catch ex As Exception
            _log.Error($"{Utility.whoIAm(MethodBase.GetCurrentMethod())} {ex.Message}{vbCrLf}{ex.StackTrace}")
        End Try
    End Sub

    ''' <summary>
    ''' Loads the channels of the database with the given channel in place of its row (or added when
    ''' new), so that the list can show it selected, then makes it the Channel.
    ''' </summary>
    Private Sub loadChannels(selected As Channel)
        Channels = withSelected(Model.selectCanali(), selected, Function(c) c.IdCanale = selected.IdCanale)
        If selected IsNot Nothing Then Channel = selected
    End Sub

    ''' <summary>
    ''' The list with selected in place of its row (isRow), or added when it has none.
    ''' </summary>
    Private Shared Function withSelected(Of T)(list As ObservableCollection(Of T), selected As T, isRow As Predicate(Of T)) As ObservableCollection(Of T)
        If selected IsNot Nothing Then
            Dim index = list.ToList().FindIndex(isRow)
            If index >= 0 Then list(index) = selected Else list.Add(selected)
        End If
        Return list
    End Function

    Private Sub onSaveChannel()
        Try
            _log.Info($"{Utility.whoIAm(MethodBase.GetCurrentMethod())}")
            Model.saveCanale(_channel)
            loadChannels(_channel)
        Catch ex As Exception
            _log.Error($"{Utility.whoIAm(MethodBase.GetCurrentMethod())} {ex.Message}{vbCrLf}{ex.StackTrace}")
            Message = $"[{Date.Now.ToString}] {ex.Message}"
            MessageStyle = Application.Current.Resources("TextblockStyleError")
        End Try
    End Sub

    Private Sub openDevice(isNew As Boolean)
        Try
            _log.Info($"{Utility.whoIAm(MethodBase.GetCurrentMethod())} {isNew}")
            Channels = Model.selectCanali()
            DeviceModels = Model.selectModelli()
            loadDevices(If(isNew, New Device, _device))
        Catch ex As Exception
            _log.Error($"{Utility.whoIAm(MethodBase.GetCurrentMethod())} {ex.Message}{vbCrLf}{ex.StackTrace}")
        End Try
    End Sub

    ''' <summary>
    ''' Loads the devices of the database with the given device in place of its row (or added when
    ''' new), then makes it the Device.
    ''' </summary>
    Private Sub loadDevices(selected As Device)
        Devices = withSelected(Model.selectDispositivi(), selected, Function(d) d.IdDispositivo = selected.IdDispositivo)
        If selected IsNot Nothing Then Device = selected
    End Sub

    ''' <summary>
    ''' Saves the device, then selects it as read back from the database, so that its channel and
    ''' its model's data are those saved (an open link is closed by the Device setter).
    ''' </summary>
    Private Sub onSaveDevice()
        Try
            _log.Info($"{Utility.whoIAm(MethodBase.GetCurrentMethod())}")
            Model.saveDispositivo(_device)
            loadDevices(Model.selectDispositivoByIdDispositivo(_device.IdDispositivo))
        Catch ex As Exception
            _log.Error($"{Utility.whoIAm(MethodBase.GetCurrentMethod())} {ex.Message}{vbCrLf}{ex.StackTrace}")
            Message = $"[{Date.Now.ToString}] {ex.Message}"
            MessageStyle = Application.Current.Resources("TextblockStyleError")
        End Try
    End Sub
End Class
