Imports System.Collections.ObjectModel
Imports System.Reflection
Imports SynergyXpress.QueueItem

''' <summary>
''' The offline log screen. Command parameters: a setting's value (interval: s); an ACTION_TYPE
''' name; ReadWaveForms: 255 reads all, a WaveForm reads it, Nothing lists them.
''' </summary>
Partial Public Class BaseViewModel
    Public Property DateFrom As Date? = Date.Today.AddDays(-1)
    Public Property DateTo As Date? = Date.Now
    ''' <summary>
    ''' The SetType, SetStartType, DaylightSavingTime, SyncWithClock and WriteConfiguration commands
    ''' reach the Case Else in sendLog, which stores CLng of the parameter in Index1. A non-numeric
    ''' parameter therefore throws there and is only logged.
    ''' </summary>
    Public ReadOnly Property LogSetType As New DelegateCommand(Sub(p) sendLog(ITEM_TYPE.LOG_OFFLINE_SET_TYPE, p))
    Public ReadOnly Property LogSetStartType As New DelegateCommand(Sub(p) sendLog(ITEM_TYPE.LOG_OFFLINE_SET_START_TYPE, p))
    Public ReadOnly Property LogSetDaylightSavingTime As New DelegateCommand(Sub(p) sendLog(ITEM_TYPE.LOG_OFFLINE_SET_DAYLIGHT_SAVING_TIME, p))
    Public ReadOnly Property LogSetSyncWithClock As New DelegateCommand(Sub(p) sendLog(ITEM_TYPE.LOG_OFFLINE_SET_SYNC_WITH_CLOCK, p))
    ''' <summary>
    ''' The parameter is ignored, because sendLog sets the device clock from the local time when the
    ''' item is built.
    ''' </summary>
    Public ReadOnly Property LogSetClock As New DelegateCommand(Sub(p) sendLog(ITEM_TYPE.LOG_OFFLINE_SET_CLOCK, p))
    Public ReadOnly Property LogWriteConfiguration As New DelegateCommand(Sub(p) sendLog(ITEM_TYPE.LOG_OFFLINE_WRITE_CONFIGURATION, p))
    ''' <summary>
    ''' Both download commands need an ACTION_TYPE member name as their parameter, because sendLog
    ''' resolves it with Enum.Parse.
    ''' </summary>
    Public ReadOnly Property LogDownload As New DelegateCommand(Sub(p) sendLog(ITEM_TYPE.LOG_OFFLINE_SETTING_READING, p))
    Public ReadOnly Property LogDownloadBuiltInMemory As New DelegateCommand(Sub(p) sendLog(ITEM_TYPE.LOG_OFFLINE_READING_BUILT_IN_MEMORY, p))
    Public ReadOnly Property ReadWaveForms As New DelegateCommand(Sub(p) sendLog(ITEM_TYPE.LOG_OFFLINE_READ_WAVEFORM_BASE_ADDRESS, p))

    ''' <summary>
    ''' Each get builds a new dictionary that maps the four list names to their values for the
    ''' user's culture.
    ''' </summary>
    Public ReadOnly Property NamedLists As Dictionary(Of String, ObservableCollection(Of ComboboxListValue))
        Get
            Return {"LogType", "LogStartType", "Stato", "SamplingInterval"}.ToDictionary(Function(name) name, Function(name) Model.selectElencoValori(_user.Culture, name))
        End Get
    End Property

    Private Sub openLog()
        ' Passing Nothing lands in the Case Else, where CLng(Nothing) gives an Index1 of 0.
        sendLog(ITEM_TYPE.LOG_OFFLINE_READ_CONFIGURATION, Nothing)
    End Sub

    ''' <summary>
    ''' Builds one queue item of the given type and fills only the fields that type needs. It then
    ''' hands the item to sendToDevice, whose second argument says whether IsBusy is set.
    ''' </summary>
    Private Sub sendLog(type As QueueItem.ITEM_TYPE, parameter As Object)
        Try
            _log.Info($"{Common.Utility.whoIAm(MethodBase.GetCurrentMethod())} {type}")
            Dim item As New QueueItem(type)
            Select Case type
                Case ITEM_TYPE.LOG_OFFLINE_SET_CLOCK
                    item.Index1 = ModbusProtocol.Utility.toS1990(Date.Now)
                Case ITEM_TYPE.LOG_OFFLINE_SETTING_READING
                    DataLog = Nothing ' a download without records shows none
                    item.DateFrom = DateFrom
                    item.DateTo = DateTo
                    item.ActionType = [Enum].Parse(GetType(ACTION_TYPE), parameter)
                Case ITEM_TYPE.LOG_OFFLINE_READING_BUILT_IN_MEMORY
                    DataLog = Nothing
                    ' The bound MeasuresOffline is copied into a new collection, so adding the
                    ' time measure does not change the list the screen shows.
                    item.MeasuresOffline = New ObservableCollection(Of MeasureOffline)(MeasuresOffline)
                    item.MeasuresOffline.Add(Model.selectMisuraOffline(_device.IdDispositivo, 1, 0, _user.Culture)) ' list id 1: the time
                    item.ActionType = [Enum].Parse(GetType(ACTION_TYPE), parameter)
                ' A WaveForm parameter reads that wave. Any other parameter goes through CInt, so
                ' 255 gives 255 and Nothing gives 0.
                Case ITEM_TYPE.LOG_OFFLINE_READ_WAVEFORM_BASE_ADDRESS
                    Dim wave As WaveForm = TryCast(parameter, WaveForm)
                    If wave Is Nothing Then
                        item.NumWaveFormToRead = CInt(parameter)
                        item.ComplexMeasure = New ComplexMeasure With {.AnswerReadingLength = RegisterMap.WAVEFORM_POINTS}
                    Else
                        ' The item built above is replaced. The IsBusy test below still uses the
                        ' original type.
                        item = New QueueItem(ITEM_TYPE.LOG_OFFLINE_READ_WAVEFORM) With {
                            .NumWaveFormToRead = wave.NumWave, .BaseWaveFormAddress = _waveforms.BaseAddress, .ComplexMeasure = _waveforms.StartComplexMeasure}
                    End If
                Case Else
                    item.Index1 = CLng(parameter)
            End Select

            ' The handlers of SET_CLOCK to SET_SYNC_WITH_CLOCK leave IsBusy as it is.
            sendToDevice(item, type < ITEM_TYPE.LOG_OFFLINE_SET_CLOCK OrElse type > ITEM_TYPE.LOG_OFFLINE_SET_SYNC_WITH_CLOCK)
        Catch ex As Exception
            ' A failure, such as an unknown action name, queues nothing. For a setting reading,
            ' DataLog has already been cleared by then.
            _log.Error($"{Common.Utility.whoIAm(MethodBase.GetCurrentMethod())} {ex.Message}{vbCrLf}{ex.StackTrace}")
        End Try
    End Sub
End Class
