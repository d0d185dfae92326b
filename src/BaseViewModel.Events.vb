Imports System.ComponentModel
Imports System.IO.Ports
Imports System.Reflection
Imports Common
Imports HidLibrary

''' <summary>
''' The Events and Alarms screens and the utility screens Drivers and Culture.
''' </summary>
Partial Public Class BaseViewModel
    ''' <summary>
    ''' Filled by openUtilityDriver each time the Drivers screen opens, so the lists reflect the
    ''' computer at that moment, not at start-up.
    ''' </summary>
    Private _serialPorts As String()
    Private _usbAdapters As List(Of HidDevice)

    ''' <summary>The serial ports found on the computer.</summary>
    Public Property SerialPorts As String()
        Get
            Return _serialPorts
        End Get
        Set(value As String())
            _serialPorts = value
            RaisePropertyChanged("SerialPorts")
        End Set
    End Property

    ''' <summary>The USB adapters (HID devices) found on the computer.</summary>
    Public Property UsbAdapters As List(Of HidDevice)
        Get
            Return _usbAdapters
        End Get
        Set(value As List(Of HidDevice))
            _usbAdapters = value
            RaisePropertyChanged("UsbAdapters")
        End Set
    End Property

    ''' <summary>
    ''' True when openUtilityDriver finds more than one HID device, e.g. 2 gives True and 1 or 0
    ''' gives False.
    ''' </summary>
    Public Property MoreAdapterConnectedToPc As Boolean
        Get
            Return _moreAdapterConnectedToPc
        End Get
        Set(value As Boolean)
            _moreAdapterConnectedToPc = value
            RaisePropertyChanged("MoreAdapterConnectedToPc")
        End Set
    End Property

    Private Sub openEvents()
        ' Only queues the read; Events is filled later from the answer, not here.
        sendToDevice(New QueueItem(QueueItem.ITEM_TYPE.EVENT_READ), True)
    End Sub

    Private Sub openAlarms()
        sendToDevice(New QueueItem(QueueItem.ITEM_TYPE.ALARM_READ), True)
    End Sub

    Private Sub manageEventRead(queueItem As QueueItem)
        Try
            _log.Info($"{Utility.whoIAm(MethodBase.GetCurrentMethod())}")
            ' Fails into the Catch when no device is selected, since _device.IdModello is read;
            ' Events then keeps its previous value.
            Events = EventDevice.fromAnswer(queueItem, _device.IdModello, _user.Culture)
        Catch ex As Exception
            _log.Error($"{Utility.whoIAm(MethodBase.GetCurrentMethod())} {ex.Message}{vbCrLf}{ex.StackTrace}")
        Finally
            ' Cleared in Finally so a bad answer still releases the busy state.
            IsBusy = False
        End Try
    End Sub

    Private Sub manageAlarmRead(queueItem As QueueItem)
        Try
            _log.Info($"{Utility.whoIAm(MethodBase.GetCurrentMethod())}")
            Alarms = Alarm.fromAnswer(queueItem, _device.IdModello, _user.Culture)
        Catch ex As Exception
            _log.Error($"{Utility.whoIAm(MethodBase.GetCurrentMethod())} {ex.Message}{vbCrLf}{ex.StackTrace}")
        Finally
            IsBusy = False
        End Try
    End Sub

    Private Sub openUtilityDriver()
        Try
            _log.Info($"{Utility.whoIAm(MethodBase.GetCurrentMethod())}")
            SerialPorts = SerialPort.GetPortNames()
            ' Enumerate with no filter lists every HID device on the computer, not only adapters.
            UsbAdapters = HidDevices.Enumerate().ToList()
            MoreAdapterConnectedToPc = UsbAdapters.Count > 1
        Catch ex As Exception
            _log.Error($"{Utility.whoIAm(MethodBase.GetCurrentMethod())} {ex.Message}{vbCrLf}{ex.StackTrace}")
        End Try
    End Sub

    ''' <summary>
    ''' The cultures of the database (loaded again after a device change), the user's one selected.
    ''' </summary>
    Private Sub openUtilityCulture()
        Try
            _log.Info($"{Utility.whoIAm(MethodBase.GetCurrentMethod())}")
            ' Cultures are read once and shared with the InteractionLayer; later opens reuse them
            ' until DeviceLanguages is cleared.
            If DeviceLanguages Is Nothing Then
                DeviceLanguages = Model.selectCultures()
                Application.InteractionLayer.DeviceLanguages = DeviceLanguages
            End If
            ' The handler is detached while the user's culture is selected, so this selection does
            ' not write the culture back or rebuild the label; removing before adding also keeps
            ' repeated opens from subscribing it twice.
            RemoveHandler PropertyChanged, AddressOf onDeviceLanguageSelectedChanged
            ' Gives Nothing when no culture matches the user's, which the handler ignores.
            DeviceLanguageSelected = DeviceLanguages.FirstOrDefault(Function(l) l.CultureName = _user.Culture)
            AddHandler PropertyChanged, AddressOf onDeviceLanguageSelectedChanged
        Catch ex As Exception
            _log.Error($"{Utility.whoIAm(MethodBase.GetCurrentMethod())} {ex.Message}{vbCrLf}{ex.StackTrace}")
        End Try
    End Sub

    ''' <summary>
    ''' The chosen culture becomes the user's: texts read from now on are in it.
    ''' </summary>
    Private Sub onDeviceLanguageSelectedChanged(sender As Object, e As PropertyChangedEventArgs)
        ' Reacts only to this one property; a cleared selection leaves the user's culture as it
        ' was.
        If e.PropertyName <> "DeviceLanguageSelected" OrElse _deviceLanguageSelected Is Nothing Then Return
        _log.Info($"{Utility.whoIAm(MethodBase.GetCurrentMethod())} {_deviceLanguageSelected.CultureName}")
        _user.Culture = _deviceLanguageSelected.CultureName
        Application.InteractionLayer.Culture = _deviceLanguageSelected.CultureName
        ' Reloads the link label so its text follows the new culture, keeping the same connected
        ' or disconnected state.
        If _device IsNot Nothing Then ConnectLabel = Application.InteractionLayer.getResource(If(_device.IsChannelOpen, "Connected", "Disconnected"))
    End Sub
End Class
