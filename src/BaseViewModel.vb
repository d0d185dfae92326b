' Holds the shared, bindable state of a WPF view model: connection targets (channel and device),
' busy and status messages, browser HTML and script content, log settings, menus, parameters and
' file-selector data, with most setters raising PropertyChanged so bindings refresh. The Channel,
' Device and Chart setters also copy the new selection into Application.InteractionLayer, and the
' Channel and Device setters can call disconnect so an open link is not left tied to a replaced
' target. Choosing an entry in the measure menu puts a PAGE_LOAD_MENU item on _requestQueue, then
' clears and hides the browser and sets IsBusy. The image URL properties look for an override file
' under Repository\Custom on each read and otherwise fall back to an embedded resource.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO.Ports
Imports System.Net.Sockets
Imports System.Threading
Imports System.Windows
Imports System.Windows.Resources
Imports System.Windows.Media.Imaging
Imports Common
Imports ModbusProtocol.Xpress
Imports HidLibrary

Partial Public Class BaseViewModel
    Implements INotifyPropertyChanged


#Region "Members"
    ''' <summary>
    ''' Logger written to by MenuMeasuresSelected whenever a page is requested, so it has to be
    ''' assigned before a non-null measure menu is selected.
    ''' </summary>
    Protected _log As log4net.ILog
    Protected _connectLabel As String
    Protected _htmlString As String
    ''' <summary>
    ''' Busy flag and progress value; setting IsBusy to False also resets _isBusyValue to 0, so the
    ''' next busy period starts from zero.
    ''' </summary>
    Protected _isBusy As Boolean
    Protected _isBusyValue As Integer
    Protected _javascriptFunctions As String
    Protected _isNew As Boolean
    Protected _message As String
    Protected _messageStyle As Style
    ''' <summary>
    ''' Nullable read result exposed only through read-only properties; ReadStatusImage treats only
    ''' the value 1 as the "1" image, and Nothing or any other byte as the "0" image.
    ''' </summary>
    Protected _readStatus As Nullable(Of Byte)
    Protected _viewName As String
    Protected _internalViewName As String
    Protected _projectFolder As String
    Protected _projectMainFolder As String
    Protected _isOperationCancelledByUser As Boolean
    Protected _alarms As ObservableCollection(Of Alarm)
    ''' <summary>
    ''' Stored as a DataTable but exposed as its DefaultView; the setter keeps a table built by
    ''' ToTable rather than the view it was given.
    ''' </summary>
    Protected _dataTableBranch As DataTable
    Protected _isButtonSendBrnEnabled As Boolean
    Protected _browserHeight As Integer
    Protected _sensorPressHtmlString As String
    Protected _sensorTempHtmlString As String
    Protected _sensorFuelHtmlString As String
    Protected _sensorAuxsHtmlString As String
    Protected _sensorAux2HtmlString As String
    Protected _thermProtectionHtmlString As String
    ''' <summary>
    ''' Set to Collapsed each time a new measure page is requested, so the previous page is hidden
    ''' while the request is pending.
    ''' </summary>
    Protected _browserVisibility As Visibility
    Protected _browserLoadCompleted As Boolean
    ''' <summary>
    ''' Current channel. The Device setter writes this field directly rather than through the
    ''' Channel property, because that property clears _device and calls disconnect.
    ''' </summary>
    Protected _channel As Channel
    Protected _chart As Chart
    Protected _commands As ObservableCollection(Of Command)
    Protected _commandSelected As Command
    Protected _dataLog As DataView
    Protected _dataLogSelectedTabIndex As Integer
    Protected _logDateMemoryFull As String
    Protected _logStopLoop As String
    Protected _logStartType As String
    Protected _logDaylightSavingTimeEnabled As Long
    Protected _logdaylightSavingTimeDesc As String
    Protected _logSyncWithClockEnabled As Long
    Protected _logsyncWithClockDesc As String
    Protected _avoidLogExecuteCommand As Boolean
    ''' <summary>
    ''' Each part of the sampling interval can be Nothing independently; the properties store and
    ''' raise changes and do not combine or range-check the three values.
    ''' </summary>
    Protected _samplingIntervalHour As Nullable(Of Integer)
    Protected _samplingIntervalMinute As Nullable(Of Integer)
    Protected _samplingIntervalSecond As Nullable(Of Integer)
    ''' <summary>
    ''' Command objects for menus, the file selector and connection actions; the matching properties
    ''' have no setter, so these fields are only assigned by the class's own code and bindings just
    ''' read them.
    ''' </summary>
    Private _menuHome As DelegateCommand
    Private _menuAlarmView As DelegateCommand
    Private _menuChannelNew As DelegateCommand
    Private _menuChannelView As DelegateCommand
    Private _menuChartNew As DelegateCommand
    Private _menuChartView As DelegateCommand
    Private _menuCommandView As DelegateCommand
    Private _menuDeviceNew As DelegateCommand
    Private _menuDeviceView As DelegateCommand
    Private _menuEventView As DelegateCommand
    Private _menuLogView As DelegateCommand
    Private _menuPageView As DelegateCommand
    Private _menuTrendView As DelegateCommand
    Private _menuParameterView As DelegateCommand
    Private _menuUtilityUser As DelegateCommand
    Private _menuUtilityDriver As DelegateCommand
    Private _menuUtilityCulture As DelegateCommand
    Private _cancel As DelegateCommand
    Private _setUserLevelPassword As DelegateCommand
    Private _reconnect As DelegateCommand
    Private _addFile As DelegateCommand
    Private _addAllFiles As DelegateCommand
    Private _removeFile As DelegateCommand
    Private _removeAllFiles As DelegateCommand
    Private _cancelFileSelector As DelegateCommand
    Private _oKFileSelector As DelegateCommand
    ''' <summary>
    ''' Currently selected device; replacing it through the Device property also recomputes _channel
    ''' from the device's IdCanale.
    ''' </summary>
    Protected _device As Device
    Protected _devices As ObservableCollection(Of Device)
    Protected _isNewDeviceSelected As Boolean
    ''' <summary>
    ''' Model id read back from the device; when it has a value and a device is selected, it is
    ''' copied into _device.IdModello.
    ''' </summary>
    Protected _deviceModelRead As Nullable(Of Long)
    Protected _CheckDeviceStatus As CHECK_DEVICE_STATUS
    Protected _errorOnIdentificationDevice As Boolean
    Protected _avoidADisconnectAfterModelRead As Boolean
    Protected _events As ObservableCollection(Of EventDevice)
    Protected _fileObjAvailableSelectedItem As FileClass
    Protected _fileObjSelectedSelectedItem As FileClass
    Protected _fileSelectorList As FileSelector
    Protected _infoPage As InfoPage
    Protected _deviceLanguage As DeviceLanguage
    Protected _deviceLanguageSelected As DeviceLanguage
    Protected _deviceLanguages As DeviceLanguages
    Protected _imageLogoSource As Media.ImageSource
    Private _image As BitmapImage
    Private _menusMeasures As ObservableCollection(Of MenuMeasure)
    ''' <summary>
    ''' Selected measure menu; each non-null assignment through the property queues a page load,
    ''' even when the same item is selected again.
    ''' </summary>
    Private _menuMeasuresSelected As MenuMeasure
    Private _isClickableMenuMeasures As Boolean
    Protected _menusParameters As ObservableCollection(Of MenuParameter)
    Protected _isMenuParametersSelected As Boolean
    Protected _menuSelected As MenuParameter
    Protected _measuresOffline As ObservableCollection(Of MeasureOffline)
    Protected _measureOfflineSelected As MeasureOffline
    ''' <summary>
    ''' Non-generic Hashtable, so values come out as Object and have to be cast by whoever reads
    ''' them.
    ''' </summary>
    Protected _parametersAll As Hashtable
    Protected _parametersAllFromDevice As List(Of Parameter)
    ''' <summary>
    ''' Keyed by Parameter instances, so lookups depend on how Parameter implements Equals and
    ''' GetHashCode.
    ''' </summary>
    Protected _comparingParametersResult As Dictionary(Of Parameter, Object)
    Protected _parameters As ObservableCollection(Of Parameter)
    Protected _parameterSelected As Parameter
    Protected _parameterEnumerator As ObservableCollection(Of ComboboxListValue)
    Protected _parameterSelectedEnumVisibility As Visibility
    Protected _parameterSelectedNumVisibility As Visibility
    Protected _parameterSelectedNumExtVisibility As Visibility
    Protected _parameterSelectedIpVisibility As Visibility
    Protected _parameterSelectedCkbVisibility As Visibility
    Protected _parameterSelectedStrVisibility As Visibility
    Protected _parameterSelectedCosVisibility As Visibility
    Protected _parameterMinValueOffCosVisibility As Visibility
    Protected _parameterMinValueVisibility As Visibility
    Protected _parameterMaxValueVisibility As Visibility
    Protected _parameterDefaultVisibility As Visibility
    Protected _parameterFormatString As String
    Protected _parameterIncrement As Double
    Protected _parameterModifyEnabled As Boolean
    Protected _sensors As Sensors
    Protected _reloadChartRequested As Boolean
#End Region

#Region "Property"
    ''' <summary>
    ''' Label Connect
    ''' </summary>
    Public Property ConnectLabel As String
        Get
            Return _connectLabel
        End Get
        Set(value As String)
            _connectLabel = value
            RaisePropertyChanged("ConnectLabel")
        End Set
    End Property


    ''' <summary>
    ''' Html string for page viewer
    ''' </summary>
    Public Property HtmlString As String
        Get
            Return _htmlString
        End Get
        Set(value As String)
            _htmlString = value
            RaisePropertyChanged("HtmlString")
        End Set
    End Property

    ''' <summary>
    ''' Indicates if the instance is busy
    ''' </summary>
    Public Property IsBusy As Boolean
        Get
            Return _isBusy
        End Get
        Set(value As Boolean)
            ' The flag is stored first, so bindings triggered by the IsBusyValue reset already see
            ' the new IsBusy value; only False resets the value, and True keeps whatever progress
            ' was already set.
            _isBusy = value
            If Not _isBusy Then
                Me.IsBusyValue = 0
            End If
            RaisePropertyChanged("IsBusy")
        End Set
    End Property

    ''' <summary>
    ''' Progress value shown while busy; it is forced back to 0 whenever IsBusy becomes False.
    ''' </summary>
    Public Property IsBusyValue As Integer
        Get
            Return _isBusyValue
        End Get
        Set(value As Integer)
            _isBusyValue = value
            RaisePropertyChanged("IsBusyValue")
        End Set
    End Property

    ''' <summary>
    ''' Javascript execution in the browser
    ''' </summary>
    Public Property JavascriptFunctions As String
        Get
            Return _javascriptFunctions
        End Get
        Set(value As String)
            _javascriptFunctions = value
            RaisePropertyChanged("JavascriptFunctions")
        End Set
    End Property

    ''' <summary>
    ''' Indicates if this ViewModel concerns a new instance or an update 
    ''' </summary>
    Public Property IsNew As Boolean
        Get
            Return _isNew
        End Get
        Set(value As Boolean)
            ' Stored without raising PropertyChanged, so bindings do not refresh when it changes;
            ' MenuMeasuresSelected also sets the field directly to True.
            _isNew = value
        End Set
    End Property

    ''' <summary>
    ''' Describe the state of the current entity
    ''' </summary>
    Public Property Message As String
        Get
            Return _message
        End Get
        Set(value As String)
            _message = value
            RaisePropertyChanged("Message")
        End Set
    End Property

    Public Property MessageStyle As Style
        Get
            Return _messageStyle
        End Get
        Set(value As Style)
            _messageStyle = value
            RaisePropertyChanged("MessageStyle")
        End Set
    End Property

    ''' <summary>
    ''' Gets the read status
    ''' </summary>
    Public ReadOnly Property ReadStatus As Nullable(Of Byte)
        Get
            Return _readStatus
        End Get
    End Property

    ''' <summary>
    ''' Gets the read status image
    ''' </summary>
    Public ReadOnly Property ReadStatusImage As String
        Get
            ' HasValue is checked before Value, so a Nothing status falls through to the "0" image
            ' instead of throwing; e.g. 1 selects Images\1.png, while 0, 2 or Nothing select
            ' Images\0.png.
            If _readStatus.HasValue AndAlso _readStatus.Value = 1 Then
                ' The path is made by appending directly to BaseDirectory with no separator, so it
                ' relies on BaseDirectory ending in a backslash.
                Return String.Format("{0}Images\1.png", AppDomain.CurrentDomain.BaseDirectory)
            End If
            Return String.Format("{0}Images\0.png", AppDomain.CurrentDomain.BaseDirectory)
        End Get
    End Property

    ''' <summary>
    ''' ViewName
    ''' </summary>
    Public Property ViewName() As String
        Get
            Return _viewName
        End Get
        Set(value As String)
            _viewName = value
            RaisePropertyChanged("ViewName")
        End Set
    End Property

    ''' <summary>
    ''' Project Folder
    ''' </summary>
    Public Property ProjectFolder() As String
        Get
            Return _projectFolder
        End Get
        Set(value As String)
            _projectFolder = value
            RaisePropertyChanged("ProjectFolder")
        End Set
    End Property

    ''' <summary>
    ''' Read/write folder setting that is also mirrored into Application.InteractionLayer; the
    ''' setter raises no PropertyChanged.
    ''' </summary>
    Public Property UserDefaultSaveFolder() As String
        Get
            Return _userDefaultSaveFolder
        End Get
        Set(value As String)
            _userDefaultSaveFolder = value
            ' Copied on every assignment, so the interaction layer always holds the value last set
            ' here.
            Application.InteractionLayer.UserDefaultSaveFolder = _userDefaultSaveFolder
        End Set
    End Property

    ''' <summary>
    ''' list of alarm
    ''' </summary>
    Public Property Alarms As ObservableCollection(Of Alarm)
        Get
            Return _alarms
        End Get
        Set(value As ObservableCollection(Of Alarm))
            _alarms = value
            RaisePropertyChanged("Alarms")
        End Set
    End Property

    ''' <summary>
    ''' DataTable of Branch
    ''' </summary>
    Public Property DataTableBranch As DataView
        Get
            ' Returns the DefaultView of the stored table, so bindings get a view over the table
            ' kept in _dataTableBranch.
            Return _dataTableBranch.DefaultView
        End Get
        Set(value As DataView)
            ' ToTable builds a new DataTable from the view's current rows and columns, so later
            ' changes to the source view are not reflected here.
            _dataTableBranch = value.ToTable()
            RaisePropertyChanged("DataTableBranch")
        End Set
    End Property

    Public Property IsButtonSendBrnEnabled As Boolean
        Get
            Return _isButtonSendBrnEnabled
        End Get
        Set(value As Boolean)
            _isButtonSendBrnEnabled = value
            RaisePropertyChanged("IsButtonSendBrnEnabled")
        End Set
    End Property

    Public Property BrowserHeight As Integer
        Get
            Return _browserHeight
        End Get
        Set(value As Integer)
            _browserHeight = value
            RaisePropertyChanged("BrowserHeight")
        End Set
    End Property

    Public Property BrowserVisibility As Visibility
        Get
            Return _browserVisibility
        End Get
        Set(value As Visibility)
            _browserVisibility = value
            RaisePropertyChanged("BrowserVisibility")
        End Set
    End Property

    Public Property SensorPressHtmlString As String
        Get
            Return _sensorPressHtmlString
        End Get
        Set(value As String)
            _sensorPressHtmlString = value
            RaisePropertyChanged("SensorPressHtmlString")
        End Set
    End Property

    Public Property SensorTempHtmlString As String
        Get
            Return _sensorTempHtmlString
        End Get
        Set(value As String)
            _sensorTempHtmlString = value
            RaisePropertyChanged("SensorTempHtmlString")
        End Set
    End Property

    Public Property SensorFuelHtmlString As String
        Get
            Return _sensorFuelHtmlString
        End Get
        Set(value As String)
            _sensorFuelHtmlString = value
            RaisePropertyChanged("SensorFuelHtmlString")
        End Set
    End Property

    Public Property SensorAuxsHtmlString As String
        Get
            Return _sensorAuxsHtmlString
        End Get
        Set(value As String)
            _sensorAuxsHtmlString = value
            RaisePropertyChanged("SensorAuxsHtmlString")
        End Set
    End Property

    Public Property SensorAux2HtmlString As String
        Get
            Return _sensorAux2HtmlString
        End Get
        Set(value As String)
            _sensorAux2HtmlString = value
            RaisePropertyChanged("SensorAux2HtmlString")
        End Set
    End Property

    Public Property ThermProtectionHtmlString As String
        Get
            Return _thermProtectionHtmlString
        End Get
        Set(value As String)
            _thermProtectionHtmlString = value
            RaisePropertyChanged("ThermProtectionHtmlString")
        End Set
    End Property

    Public Property BrowserLoadCompleted As Boolean
        Get
            Return _browserLoadCompleted
        End Get
        Set(value As Boolean)
            _browserLoadCompleted = value
            RaisePropertyChanged("BrowserLoadCompleted")
        End Set
    End Property

    Public Property Channel As Channel
        Get
            Return _channel
        End Get
        Set(value As Channel)
            ' Runs when no channel is set yet or the new value differs by Equals; when _channel is
            ' Nothing, even assigning Nothing goes through and calls disconnect.
            If _channel Is Nothing OrElse Not _channel.Equals(value) Then
                _channel = value
                ' The device is dropped together with the channel, and both are pushed to the
                ' interaction layer before disconnect runs, so disconnect sees the cleared state.
                _device = Nothing
                Application.InteractionLayer.Channel = _channel
                Application.InteractionLayer.Device = _device
                disconnect(False)
                ' Only Channel is announced here, even though _device was cleared as well.
                RaisePropertyChanged("Channel")
            End If
        End Set
    End Property

    Public Property Chart As Chart
        Get
            Return _chart
        End Get
        Set(value As Chart)
            ' Same change check as Channel, but changing the chart calls no disconnect and leaves
            ' the device and channel as they are.
            If _chart Is Nothing OrElse Not _chart.Equals(value) Then
                _chart = value
                Application.InteractionLayer.Chart = _chart
                RaisePropertyChanged("Chart")
            End If
        End Set
    End Property

    Public Property Commands As ObservableCollection(Of Command)
        Get
            Return _commands
        End Get
        Set(value As ObservableCollection(Of Command))
            _commands = value
            RaisePropertyChanged("Commands")
        End Set
    End Property

    Public Property CommandSelected As Command
        Get
            Return _commandSelected
        End Get
        Set(value As Command)
            _commandSelected = value
            ' Clearing Message on every selection stops the previous command's status text from
            ' showing against the new one.
            Message = String.Empty
            RaisePropertyChanged("CommandSelected")
        End Set
    End Property

    Public Property DataLog As DataView
        Get
            Return _dataLog
        End Get
        Set(value As DataView)
            _dataLog = value
            RaisePropertyChanged("DataLog")
        End Set
    End Property

    Public Property DataLogSelectedTabIndex As Integer
        Get
            Return _dataLogSelectedTabIndex
        End Get
        Set(value As Integer)
            _dataLogSelectedTabIndex = value
            RaisePropertyChanged("DataLogSelectedTabIndex")
        End Set
    End Property

    Public Property LogDateMemoryFull As String
        Get
            Return _logDateMemoryFull
        End Get
        Set(value As String)
            _logDateMemoryFull = value
            RaisePropertyChanged("LogDateMemoryFull")
        End Set
    End Property

    Public Property LogStopLoop As String
        Get
            Return _logStopLoop
        End Get
        Set(value As String)
            _logStopLoop = value
            RaisePropertyChanged("LogStopLoop")
        End Set
    End Property

    Public Property LogStartType As String
        Get
            Return _logStartType
        End Get
        Set(value As String)
            _logStartType = value
            RaisePropertyChanged("LogStartType")
        End Set
    End Property

    Public Property LogDaylightSavingTimeEnabled As Long
        Get
            Return _logDaylightSavingTimeEnabled
        End Get
        Set(value As Long)
            _logDaylightSavingTimeEnabled = value
            RaisePropertyChanged("LogDaylightSavingTimeEnabled")
        End Set
    End Property

    Public Property LogDaylightSavingTimeDesc As String
        Get
            Return _logdaylightSavingTimeDesc
        End Get
        Set(value As String)
            _logdaylightSavingTimeDesc = value
            RaisePropertyChanged("LogDaylightSavingTimeDesc")
        End Set
    End Property

    Public Property LogSyncWithClockEnabled As Long
        Get
            Return _logSyncWithClockEnabled
        End Get
        Set(value As Long)
            _logSyncWithClockEnabled = value
            RaisePropertyChanged("LogSyncWithClockEnabled")
        End Set
    End Property

    Public Property LogSyncWithClockDesc As String
        Get
            Return _logsyncWithClockDesc
        End Get
        Set(value As String)
            _logsyncWithClockDesc = value
            RaisePropertyChanged("LogSyncWithClockDesc")
        End Set
    End Property

    ''' <summary>
    ''' Hours part of the sampling interval; Nothing means no value has been set.
    ''' </summary>
    Public Property SamplingIntervalHour As Nullable(Of Integer)
        Get
            Return _samplingIntervalHour
        End Get
        Set(value As Nullable(Of Integer))
            _samplingIntervalHour = value
            RaisePropertyChanged("SamplingIntervalHour")
        End Set
    End Property

    Public Property SamplingIntervalMinute As Nullable(Of Integer)
        Get
            Return _samplingIntervalMinute
        End Get
        Set(value As Nullable(Of Integer))
            _samplingIntervalMinute = value
            RaisePropertyChanged("SamplingIntervalMinute")
        End Set
    End Property

    Public Property SamplingIntervalSecond As Nullable(Of Integer)
        Get
            Return _samplingIntervalSecond
        End Get
        Set(value As Nullable(Of Integer))
            _samplingIntervalSecond = value
            RaisePropertyChanged("SamplingIntervalSecond")
        End Set
    End Property

    ''' <summary>
    ''' Read-only menu commands; the view binds to these properties, and the fields behind them are
    ''' assigned elsewhere in the class.
    ''' </summary>
    Public ReadOnly Property MenuAlarmView As DelegateCommand
        Get
            Return _menuAlarmView
        End Get
    End Property

    Public ReadOnly Property MenuHome As DelegateCommand
        Get
            Return _menuHome
        End Get
    End Property

    Public ReadOnly Property MenuChannelNew As DelegateCommand
        Get
            Return _menuChannelNew
        End Get
    End Property

    Public ReadOnly Property MenuChannelView As DelegateCommand
        Get
            Return _menuChannelView
        End Get
    End Property

    Public ReadOnly Property MenuChartNew As DelegateCommand
        Get
            Return _menuChartNew
        End Get
    End Property

    Public ReadOnly Property MenuChartView As DelegateCommand
        Get
            Return _menuChartView
        End Get
    End Property

    Public ReadOnly Property MenuCommandView As DelegateCommand
        Get
            Return _menuCommandView
        End Get
    End Property

    Public ReadOnly Property MenuDeviceNew As DelegateCommand
        Get
            Return _menuDeviceNew
        End Get
    End Property

    Public ReadOnly Property MenuDeviceView As DelegateCommand
        Get
            Return _menuDeviceView
        End Get
    End Property

    Public ReadOnly Property MenuEventView As DelegateCommand
        Get
            Return _menuEventView
        End Get
    End Property

    Public ReadOnly Property MenuLogView As DelegateCommand
        Get
            Return _menuLogView
        End Get
    End Property

    Public ReadOnly Property MenuPageView As DelegateCommand
        Get
            Return _menuPageView
        End Get
    End Property

    Public ReadOnly Property MenuTrendView As DelegateCommand
        Get
            Return _menuTrendView
        End Get
    End Property

    Public ReadOnly Property MenuParameterView As DelegateCommand
        Get
            Return _menuParameterView
        End Get
    End Property

    Public ReadOnly Property MenuUtilityUser As DelegateCommand
        Get
            Return _menuUtilityUser
        End Get
    End Property

    Public ReadOnly Property MenuUtilityDriver As DelegateCommand
        Get
            Return _menuUtilityDriver
        End Get
    End Property

    Public ReadOnly Property MenuUtilityCulture As DelegateCommand
        Get
            Return _menuUtilityCulture
        End Get
    End Property

    Public ReadOnly Property Cancel As DelegateCommand
        Get
            Return _cancel
        End Get
    End Property

    Public ReadOnly Property SetUserLevelPassword As DelegateCommand
        Get
            Return _setUserLevelPassword
        End Get
    End Property

    Public ReadOnly Property Reconnect As DelegateCommand
        Get
            Return _reconnect
        End Get
    End Property

    Public Property Device As Device
        Get
            Return _device
        End Get
        Set(value As Device)
            ' Work is done only when no device is set or the new one differs by Equals;
            ' reassigning an equal device does nothing, including no notifications.
            If _device Is Nothing OrElse Not _device.Equals(value) Then
                ' Disconnect happens while _device still refers to the old device, and only when
                ' its channel is open.
                If _device IsNot Nothing AndAlso _device.IsChannelOpen Then
                    disconnect(False)
                End If
                _device = value
                Application.InteractionLayer.Device = _device
                If _device IsNot Nothing Then
                    ' The channel is looked up from the new device's IdCanale and written to the
                    ' field, bypassing the Channel setter so the device just assigned is not
                    ' cleared again.
                    _channel = Model.selectCanaleByIdCanale(_device.IdCanale)
                Else
                    _channel = Nothing
                End If
                ' Folder loading and the language reset happen only for an IdDispositivo above 0;
                ' a device with id 0 keeps its current folders and languages.
                If _device IsNot Nothing AndAlso _device.IdDispositivo > 0L Then
                    loadProjectFolder()
                    loadUserDefaultSaveFolder()
                    ' Languages are cleared on both the view model and the interaction layer so
                    ' that neither keeps the previous device's list.
                    Me.DeviceLanguages = Nothing
                    Application.InteractionLayer.DeviceLanguages = Nothing
                End If
                ' The channel is pushed to the interaction layer after the device, and both Device
                ' and Channel are raised because both may have changed.
                Application.InteractionLayer.Channel = _channel
                RaisePropertyChanged("Device")
                RaisePropertyChanged("Channel")
            End If
        End Set
    End Property

    Public Property Devices As ObservableCollection(Of Device)
        Get
            Return _devices
        End Get
        Set(value As ObservableCollection(Of Device))
            _devices = value
            RaisePropertyChanged("Devices")
        End Set
    End Property

    Public Property DeviceModelRead As Nullable(Of Long)
        Get
            Return _deviceModelRead
        End Get
        Set(value As Nullable(Of Long))
            ' The value is stored first; IdModello is only overwritten when a device exists and
            ' the value is not Nothing, so assigning Nothing leaves the device model unchanged.
            _deviceModelRead = value
            If _device IsNot Nothing AndAlso _deviceModelRead.HasValue Then
                _device.IdModello = value.Value
            End If
            RaisePropertyChanged("DeviceModelRead")
            ' Device is raised as well, so bindings that read IdModello through Device refresh.
            RaisePropertyChanged("Device")
        End Set
    End Property

    ''' <summary>
    ''' Plain flag with no notification; it is read and written only through this property and its
    ''' backing field.
    ''' </summary>
    Public Property NotShowErrorMessageOnModelRead As Boolean
        Get
            Return _NotShowErrorMessageOnModelRead
        End Get
        Set(value As Boolean)
            _NotShowErrorMessageOnModelRead = value
        End Set
    End Property

    Public Property Events As ObservableCollection(Of EventDevice)
        Get
            Return _events
        End Get
        Set(value As ObservableCollection(Of EventDevice))
            _events = value
            RaisePropertyChanged("Events")
        End Set
    End Property

    Public Property FileObjAvailableSelectedItem As FileClass
        Get
            Return _fileObjAvailableSelectedItem
        End Get
        Set(value As FileClass)
            _fileObjAvailableSelectedItem = value
            RaisePropertyChanged("FileObjAvailableSelectedItem")
        End Set
    End Property

    Public Property FileObjSelectedSelectedItem As FileClass
        Get
            Return _fileObjSelectedSelectedItem
        End Get
        Set(value As FileClass)
            _fileObjSelectedSelectedItem = value
            RaisePropertyChanged("FileObjSelectedSelectedItem")
        End Set
    End Property

    Public Property FileSelectorList As FileSelector
        Get
            Return _fileSelectorList
        End Get
        Set(value As FileSelector)
            _fileSelectorList = value
            RaisePropertyChanged("FileSelectorList")
        End Set
    End Property

    Public ReadOnly Property AddFile As DelegateCommand
        Get
            Return _addFile
        End Get
    End Property

    Public ReadOnly Property AddAllFiles As DelegateCommand
        Get
            Return _addAllFiles
        End Get
    End Property

    Public ReadOnly Property RemoveFile As DelegateCommand
        Get
            Return _removeFile
        End Get
    End Property

    Public ReadOnly Property RemoveAllFiles As DelegateCommand
        Get
            Return _removeAllFiles
        End Get
    End Property

    Public ReadOnly Property CancelFileSelector As DelegateCommand
        Get
            Return _cancelFileSelector
        End Get
    End Property

    Public ReadOnly Property OKFileSelector As DelegateCommand
        Get
            Return _oKFileSelector
        End Get
    End Property

    Public ReadOnly Property ImageLogoCompanyUrl As String
        Get
            ' Custom override path for the company logo; the file is checked on every read, so
            ' adding or removing the file changes the result without a restart.
            Dim customPath As String = String.Format("{0}Repository\Custom\Logo.png", AppDomain.CurrentDomain.BaseDirectory)
            If System.IO.File.Exists(customPath) Then
                Return String.Format("file:///{0}", customPath)
            End If
            ' Fallback is a resource path of the form "/<assembly
            ' name>;component/Images/Logo.png", which resolves to the image compiled into the
            ' running assembly.
            Return String.Format("/{0};component/Images/Logo.png", My.Application.Info.AssemblyName)
        End Get
    End Property

    Public ReadOnly Property ImageLogoAppUrl As String
        Get
            ' Same override-then-resource lookup as ImageLogoCompanyUrl, for the application logo.
            Dim customPath As String = String.Format("{0}Repository\Custom\LogoApp.png", AppDomain.CurrentDomain.BaseDirectory)
            If System.IO.File.Exists(customPath) Then
                Return String.Format("file:///{0}", customPath)
            End If
            Return String.Format("/{0};component/Images/LogoApp.png", My.Application.Info.AssemblyName)
        End Get
    End Property

    Public ReadOnly Property ImagePageUrl As String
        Get
            ' Same lookup pattern for the page button image; each Image*Url property pairs one
            ' file name under Repository\Custom with the same name under Images.
            Dim customPath As String = String.Format("{0}Repository\Custom\button_page.png", AppDomain.CurrentDomain.BaseDirectory)
            If System.IO.File.Exists(customPath) Then
                Return String.Format("file:///{0}", customPath)
            End If
            Return String.Format("/{0};component/Images/button_page.png", My.Application.Info.AssemblyName)
        End Get
    End Property

    Public ReadOnly Property ImageParameterUrl As String
        Get
            Dim customPath As String = String.Format("{0}Repository\Custom\button_parameters.png", AppDomain.CurrentDomain.BaseDirectory)
            If System.IO.File.Exists(customPath) Then
                Return String.Format("file:///{0}", customPath)
            End If
            Return String.Format("/{0};component/Images/button_parameters.png", My.Application.Info.AssemblyName)
        End Get
    End Property

    Public ReadOnly Property ImageCommandUrl As String
        Get
            Dim customPath As String = String.Format("{0}Repository\Custom\button_command.png", AppDomain.CurrentDomain.BaseDirectory)
            If System.IO.File.Exists(customPath) Then
                Return String.Format("file:///{0}", customPath)
            End If
            Return String.Format("/{0};component/Images/button_command.png", My.Application.Info.AssemblyName)
        End Get
    End Property

    Public ReadOnly Property ImageEventUrl As String
        Get
            Dim customPath As String = String.Format("{0}Repository\Custom\button_events.png", AppDomain.CurrentDomain.BaseDirectory)
            If System.IO.File.Exists(customPath) Then
                Return String.Format("file:///{0}", customPath)
            End If
            Return String.Format("/{0};component/Images/button_events.png", My.Application.Info.AssemblyName)
        End Get
    End Property

    Public ReadOnly Property ImageAlarmUrl As String
        Get
            Dim customPath As String = String.Format("{0}Repository\Custom\button_alarm.png", AppDomain.CurrentDomain.BaseDirectory)
            If System.IO.File.Exists(customPath) Then
                Return String.Format("file:///{0}", customPath)
            End If
            Return String.Format("/{0};component/Images/button_alarm.png", My.Application.Info.AssemblyName)
        End Get
    End Property

    Public ReadOnly Property ImageFaviconUrl As String
        Get
            ' The favicon follows the same pattern, with an .ico file instead of a .png.
            Dim customPath As String = String.Format("{0}Repository\Custom\favicon.ico", AppDomain.CurrentDomain.BaseDirectory)
            If System.IO.File.Exists(customPath) Then
                Return String.Format("file:///{0}", customPath)
            End If
            Return String.Format("/{0};component/Images/favicon.ico", My.Application.Info.AssemblyName)
        End Get
    End Property

    Public ReadOnly Property ImageTop As String
        Get
            Dim customPath As String = String.Format("{0}Repository\Custom\Top.png", AppDomain.CurrentDomain.BaseDirectory)
            If System.IO.File.Exists(customPath) Then
                Return String.Format("file:///{0}", customPath)
            End If
            Return String.Format("/{0};component/Images/Top.png", My.Application.Info.AssemblyName)
        End Get
    End Property

    ''' <summary>
    ''' Unlike the Image*Url properties, this has no custom override and returns a plain file path
    ''' under BaseDirectory rather than a URI.
    ''' </summary>
    Public ReadOnly Property ImageExportXls As String
        Get
            Return String.Format("{0}Images\IcoExcel.png", AppDomain.CurrentDomain.BaseDirectory)
        End Get
    End Property

    ''' <summary>
    ''' Plain file path with no override lookup, built the same way as ImageExportXls.
    ''' </summary>
    Public ReadOnly Property ImageDisconnected As String
        Get
            Return String.Format("{0}Images\disconnected.png", AppDomain.CurrentDomain.BaseDirectory)
        End Get
    End Property

    Public Property InfoPage As InfoPage
        Get
            Return _infoPage
        End Get
        Set(value As InfoPage)
            _infoPage = value
            RaisePropertyChanged("InfoPage")
        End Set
    End Property

    Public Property DeviceLanguage As DeviceLanguage
        Get
            Return _deviceLanguage
        End Get
        Set(value As DeviceLanguage)
            _deviceLanguage = value
            RaisePropertyChanged("DeviceLanguage")
        End Set
    End Property

    Public Property DeviceLanguageSelected As DeviceLanguage
        Get
            Return _deviceLanguageSelected
        End Get
        Set(value As DeviceLanguage)
            _deviceLanguageSelected = value
            RaisePropertyChanged("DeviceLanguageSelected")
        End Set
    End Property

    Public Property DeviceLanguages As DeviceLanguages
        Get
            Return _deviceLanguages
        End Get
        Set(value As DeviceLanguages)
            _deviceLanguages = value
            RaisePropertyChanged("DeviceLanguages")
        End Set
    End Property

    Public Property ImageLogoSource As Media.ImageSource
        Get
            Return _imageLogoSource
        End Get
        Set(value As Media.ImageSource)
            _imageLogoSource = value
            RaisePropertyChanged("ImageLogoSource")
        End Set
    End Property

    Public Property MenusMeasures As ObservableCollection(Of MenuMeasure)
        Get
            Return _menusMeasures
        End Get
        Set(value As ObservableCollection(Of MenuMeasure))
            _menusMeasures = value
            ' Selects the first item through the MenuMeasuresSelected property, so supplying a
            ' non-empty list also queues a page load; an empty list or Nothing leaves the current
            ' selection as it was.
            If _menusMeasures IsNot Nothing AndAlso _menusMeasures.Count > 0 Then
                MenuMeasuresSelected = _menusMeasures(0)
            End If
            ' The list notification is raised after the automatic selection, so by then the
            ' selection and its page request already exist.
            RaisePropertyChanged("MenusMeasures")
        End Set
    End Property

    Public Property MenuMeasuresSelected As MenuMeasure
        Get
            Return _menuMeasuresSelected
        End Get
        Set(value As MenuMeasure)
            ' Stored before the check, so assigning Nothing clears the selection and only raises
            ' the change, without queueing anything.
            _menuMeasuresSelected = value
            ' A page is requested only when both the selection and the menu list exist; setting a
            ' selection before MenusMeasures is assigned just stores it.
            If _menuMeasuresSelected IsNot Nothing AndAlso _menusMeasures IsNot Nothing Then
                _log.Info(String.Format("{0} Requested New Page to load with ID: {1} and PageIndicator ID: {2}", Common.Utility.whoIAm(System.Reflection.MethodBase.GetCurrentMethod()), _menuMeasuresSelected.IdMenuMeasure, _menuMeasuresSelected.IdMenuPagina))
                ' The queue item carries the menu id and page id so the queue consumer knows which
                ' page to load.
                Dim item As New QueueItem(QueueItem.ITEM_TYPE.PAGE_LOAD_MENU)
                item.IdMenuMeasure = _menuMeasuresSelected.IdMenuMeasure
                item.IdPageIndicators = _menuMeasuresSelected.IdMenuPagina
                _requestQueue.enqueue(item)
                ' Marks the coming content as new and clears the HTML and script before hiding the
                ' browser, so the old page's content is not shown or re-run while the new one
                ' loads.
                _isNew = True
                HtmlString = String.Empty
                JavascriptFunctions = String.Empty
                BrowserVisibility = Visibility.Collapsed
                ' IsBusy is set last; it stays True until some other code sets it back to False,
                ' which also resets IsBusyValue.
                IsBusy = True
            End If
            RaisePropertyChanged("MenuMeasuresSelected")
        End Set
    End Property

    Public Property IsClickableMenuMeasures As Boolean
        Get
            Return _isClickableMenuMeasures
        End Get
        Set(value As Boolean)
            _isClickableMenuMeasures = value
            RaisePropertyChanged("IsClickableMenuMeasures")
        End Set
    End Property

    Public Property MenusParameters As ObservableCollection(Of MenuParameter)
        Get
            Return _menusParameters
        End Get
        Set(value As ObservableCollection(Of MenuParameter))
            _menusParameters = value
            RaisePropertyChanged("MenusParameters")
        End Set
    End Property

    ''' <summary>
    ''' Declared WithEvents so methods with Handles clauses on this field are attached again
    ''' whenever the field is reassigned.
    ''' </summary>
    Protected WithEvents _channelClass As ChannelClass

    ''' <summary>
    ''' Worker thread together with the serial, socket and HID handles that can each carry device
    ''' traffic; none of them is created or used in the members here.
    ''' </summary>
    Protected _workerThread As Thread
    Protected _serialPort As SerialPort
    Protected _socket As Socket
    Protected _hidDevice As HidLibrary.HidDevice
    ''' <summary>
    ''' Request and answer queues declared WithEvents so their events reach Handles-clause handlers;
    ''' MenuMeasuresSelected enqueues page loads on the request queue, so it must exist before a
    ''' selection is made.
    ''' </summary>
    Protected WithEvents _requestQueue As ObservableQueue
    Protected WithEvents _answerQueue As ObservableQueue
    Protected _thermProtection As Protection
    ''' <summary>
    ''' Keyed by an Integer, each entry holding a ModbusProtocol.Message.
    ''' </summary>
    Protected _trendingMeasures As Dictionary(Of Integer, ModbusProtocol.Message)
    Protected _moreAdapterConnectedToPc As Boolean
    Protected _user As User
    ''' <summary>
    ''' Backing field for UserDefaultSaveFolder, declared here among the other connection and user
    ''' fields.
    ''' </summary>
    Protected _userDefaultSaveFolder As String
    Private _validationErrorMessage As String
    Protected _waveforms As WaveForms
    ''' <summary>
    ''' Backing field for NotShowErrorMessageOnModelRead; it defaults to False until assigned.
    ''' </summary>
    Private _NotShowErrorMessageOnModelRead As Boolean


#End Region

    ''' <summary>
    ''' Raised through RaisePropertyChanged with literal property names, so a renamed property must
    ''' have its string updated as well or WPF bindings stop refreshing.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
