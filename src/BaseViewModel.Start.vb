Imports System.IO
Imports System.Reflection
Imports Common

''' <summary>
''' The start of the view model: its queues, its user and its commands. Each Menu… command shows its
''' screen (ViewName) and calls the open… method of the screen's own part.
''' </summary>
Partial Public Class BaseViewModel

    Public Sub New()
        _log = log4net.LogManager.GetLogger(GetType(BaseViewModel))
        _requestQueue = New ObservableQueue
        _answerQueue = New ObservableQueue
        _user = New User With {.Culture = Application.InteractionLayer.Culture}
        ParametersAll = New Hashtable

        _menuHome = showCommand("Home", Nothing)
        _menuChannelNew = showCommand("Channel", Sub() openChannel(True))
        _menuChannelView = showCommand("Channel", Sub() openChannel(False))
        _menuDeviceNew = showCommand("Device", Sub() openDevice(True))
        _menuDeviceView = showCommand("Device", Sub() openDevice(False))
        _menuPageView = showCommand("Monitoring", AddressOf openMonitoring)
        _menuParameterView = showCommand("Parameters", AddressOf openParameters)
        _menuLogView = showCommand("Log", AddressOf openLog)
        _menuChartNew = showCommand("Chart", Sub() openChart(True))
        _menuChartView = showCommand("Chart", Sub() openChart(False))
        _menuTrendView = showCommand("Trend", AddressOf openTrend)
        _menuCommandView = showCommand("Commands", AddressOf openCommands)
        _menuEventView = showCommand("Events", AddressOf openEvents)
        _menuAlarmView = showCommand("Alarms", AddressOf openAlarms)
        _menuUtilityUser = showCommand("UtilityUser", AddressOf openUtilityUser)
        _menuUtilityDriver = showCommand("UtilityDriver", AddressOf openUtilityDriver)
        _menuUtilityCulture = showCommand("UtilityCulture", AddressOf openUtilityCulture)

        _cancel = New DelegateCommand(Sub(p) onCancel())
        _reconnect = New DelegateCommand(Sub(p) onReconnect())
        _setUserLevelPassword = New DelegateCommand(Sub(p) onSetUserLevelPassword(p))
        _addFile = New DelegateCommand(Sub(p) onAddFile())
        _addAllFiles = New DelegateCommand(Sub(p) onAddAllFiles())
        _removeFile = New DelegateCommand(Sub(p) onRemoveFile())
        _removeAllFiles = New DelegateCommand(Sub(p) onRemoveAllFiles())
        _cancelFileSelector = New DelegateCommand(Sub(p) onCancelFileSelector())
        _oKFileSelector = New DelegateCommand(Sub(p) onOKFileSelector())

        initLink()
    End Sub

    ''' <summary>
    ''' A Menu… command: shows the screen viewName, then lets its part load it.
    ''' </summary>
    Private Function showCommand(viewName As String, open As Action) As DelegateCommand
        Return New DelegateCommand(Sub(p)
                                       Me.ViewName = viewName
                                       If open IsNot Nothing Then open()
                                   End Sub)
    End Function

    ''' <summary>
    ''' The project folders: Repository (holding void.bmp) and Repository\&lt;device id&gt; for the device's files.
    ''' </summary>
    Private Sub loadProjectFolder()
        Try
            _log.Info($"{Utility.whoIAm(MethodBase.GetCurrentMethod())}")
            _projectMainFolder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Repository")
            Dim folder = Path.Combine(_projectMainFolder, _device.IdDispositivo.ToString())
            Directory.CreateDirectory(folder)
            ProjectFolder = folder
        Catch ex As Exception
            _log.Error($"{Utility.whoIAm(MethodBase.GetCurrentMethod())} {ex.Message}{vbCrLf}{ex.StackTrace}")
        End Try
    End Sub

    ''' <summary>
    ''' The folder offered by the save dialogs: the user's Documents until a folder is chosen.
    ''' </summary>
    Private Sub loadUserDefaultSaveFolder()
        If String.IsNullOrEmpty(_userDefaultSaveFolder) Then
            UserDefaultSaveFolder = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
        End If
    End Sub
End Class
