Imports System.IO
Imports System.Reflection
Imports Common

''' <summary>
''' The start of the view model: its queues, its user and its commands. Each Menu… command shows its
''' screen (ViewName) and calls the open… partial method that the screen's own part implements.
''' </summary>
Partial Public Class BaseViewModel

    Public Sub New()
        _log = log4net.LogManager.GetLogger(GetType(BaseViewModel))
        _requestQueue = New ObservableQueue
        _answerQueue = New ObservableQueue
        _user = New User With {.Culture = Application.InteractionLayer.Culture}
        ParametersAll = New Hashtable

        _menuHome = New DelegateCommand(Sub(p)
                                            ViewName = "Home"
                                            openHome()
                                        End Sub)
        _menuChannelNew = New DelegateCommand(Sub(p)
                                                  ViewName = "Channel"
                                                  openChannel(True)
                                              End Sub)
        _menuChannelView = New DelegateCommand(Sub(p)
                                                   ViewName = "Channel"
                                                   openChannel(False)
                                               End Sub)
        _menuDeviceNew = New DelegateCommand(Sub(p)
                                                 ViewName = "Device"
                                                 openDevice(True)
                                             End Sub)
        _menuDeviceView = New DelegateCommand(Sub(p)
                                                  ViewName = "Device"
                                                  openDevice(False)
                                              End Sub)
        _menuPageView = New DelegateCommand(Sub(p)
                                                ViewName = "Monitoring"
                                                openMonitoring()
                                            End Sub)
        _menuParameterView = New DelegateCommand(Sub(p)
                                                     ViewName = "Parameters"
                                                     openParameters()
                                                 End Sub)
        _menuLogView = New DelegateCommand(Sub(p)
                                               ViewName = "Log"
                                               openLog()
                                           End Sub)
        _menuChartNew = New DelegateCommand(Sub(p)
                                                ViewName = "Chart"
                                                openChart(True)
                                            End Sub)
        _menuChartView = New DelegateCommand(Sub(p)
                                                 ViewName = "Chart"
                                                 openChart(False)
                                             End Sub)
        _menuTrendView = New DelegateCommand(Sub(p)
                                                 ViewName = "Trend"
                                                 openTrend()
                                             End Sub)
        _menuCommandView = New DelegateCommand(Sub(p)
                                                   ViewName = "Commands"
                                                   openCommands()
                                               End Sub)
        _menuEventView = New DelegateCommand(Sub(p)
                                                 ViewName = "Events"
                                                 openEvents()
                                             End Sub)
        _menuAlarmView = New DelegateCommand(Sub(p)
                                                 ViewName = "Alarms"
                                                 openAlarms()
                                             End Sub)
        _menuUtilityUser = New DelegateCommand(Sub(p)
                                                   ViewName = "UtilityUser"
                                                   openUtilityUser()
                                               End Sub)
        _menuUtilityDriver = New DelegateCommand(Sub(p)
                                                     ViewName = "UtilityDriver"
                                                     openUtilityDriver()
                                                 End Sub)
        _menuUtilityCulture = New DelegateCommand(Sub(p)
                                                      ViewName = "UtilityCulture"
                                                      openUtilityCulture()
                                                  End Sub)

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

#Region "Implemented by the parts of each screen"
    Partial Private Sub openHome()
    End Sub
    Partial Private Sub openChannel(isNew As Boolean)
    End Sub
    Partial Private Sub openDevice(isNew As Boolean)
    End Sub
    Partial Private Sub openMonitoring()
    End Sub
    Partial Private Sub openParameters()
    End Sub
    Partial Private Sub openLog()
    End Sub
    Partial Private Sub openChart(isNew As Boolean)
    End Sub
    Partial Private Sub openTrend()
    End Sub
    Partial Private Sub openCommands()
    End Sub
    Partial Private Sub openEvents()
    End Sub
    Partial Private Sub openAlarms()
    End Sub
    Partial Private Sub openUtilityUser()
    End Sub
    Partial Private Sub openUtilityDriver()
    End Sub
    Partial Private Sub openUtilityCulture()
    End Sub
    Partial Private Sub onCancel()
    End Sub
    Partial Private Sub onReconnect()
    End Sub
    Partial Private Sub onSetUserLevelPassword(parameter As Object)
    End Sub
    Partial Private Sub onAddFile()
    End Sub
    Partial Private Sub onAddAllFiles()
    End Sub
    Partial Private Sub onRemoveFile()
    End Sub
    Partial Private Sub onRemoveAllFiles()
    End Sub
    Partial Private Sub onCancelFileSelector()
    End Sub
    Partial Private Sub onOKFileSelector()
    End Sub
    ''' <summary>The link to the device (queues, worker, refresh timer).</summary>
    Partial Private Sub initLink()
    End Sub
#End Region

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
