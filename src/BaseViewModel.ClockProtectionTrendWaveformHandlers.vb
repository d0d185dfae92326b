' These handlers process finished Modbus queue items and move multi-step device jobs forward. Each
' one reads the answers in a QueueItem's Messages and updates view-model properties such as
' DeviceClock, ThermProtection, TrendingMeasures or Waveforms. Many of them then enqueue a
' follow-up QueueItem on _requestQueue. Project transfers follow the NextItem chain given by
' ProjectItems, and waveform reading runs from base address to header dates to sample data,
' sharing the _waveforms object built at the first step. IsBusy is generally cleared only when a
' chain has no further step, and exceptions are logged rather than rethrown.
Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Threading
Imports Common


Partial Public Class BaseViewModel
    Implements INotifyPropertyChanged

#Region "Queue management"

#Region "manageSensWrite"
    ''' <summary>
    ''' Moves a project write chain one step on. If the finished item names a following step, it
    ''' builds a QueueItem of that type, gives it the file name under _projectFolder, and enqueues
    ''' it. When NextItem is UNKNOWN the chain is over and nothing is queued.
    ''' </summary>
    Private Sub manageSensWrite(queueItem As QueueItem)
        Try
            _log.Info(String.Format("{0}", Utility.whoIAm(MethodBase.GetCurrentMethod)))
            If queueItem.NextItem <> QueueItem.ITEM_TYPE.UNKNOWN Then
                Dim item As New QueueItem(queueItem.NextItem)
                ' The new item's NextItem looks one step further ahead, so the handler that
                ' receives it can continue the chain the same way.
                item.NextItem = queueItem.ProjectItems.getNextItem(item.Type)
                item.ProjectItems = queueItem.ProjectItems
                item.FileName = queueItem.ProjectItems.getFileName(_projectFolder, item.Type)
                _requestQueue.enqueue(item)
            End If
        Catch ex As Exception
            ' Errors are only logged; the Finally block still runs, so the browser is shown again.
            _log.Error(String.Format("{0} {1}{2}{3}", Utility.whoIAm(MethodBase.GetCurrentMethod), ex.Message, vbCrLf, ex.StackTrace))
        Finally
            BrowserVisibility = Visibility.Visible
            ' IsBusy is cleared only at the end of the chain, because a queued next step keeps the
            ' view busy.
            If queueItem.NextItem = QueueItem.ITEM_TYPE.UNKNOWN Then
                IsBusy = False
            End If
        End Try
    End Sub
#End Region

#Region "manageParAuthRead"
    ''' <summary>
    ''' Checks a value read from the device against _device.ListParAuthValues before any parameter
    ''' write is queued. The value is parsed as an integer and turned back into text, so an answer
    ''' of "007" is looked up as "7". A match queues a single-menu write or a write of all
    ''' parameters; no match clears IsBusy and shows resource message 20109.
    ''' </summary>
    Private Sub manageParAuthRead(ByVal queueItem As QueueItem)
        Dim num As Integer = 0
        Dim dispatcher = Application.Current.Dispatcher
        ' The monitoring flag is taken from the incoming item before the queueItem variable is
        ' reused for the new write item.
        Dim cmdFromMonitoring As Boolean = False
        Try
            _log.Info(String.Format("{0}", Utility.whoIAm(MethodBase.GetCurrentMethod)))
            ' Only answers to function 3 or 4 reads are handled. Any other answer, an empty
            ' message list or a non-numeric value does nothing and leaves IsBusy as it was.
            If queueItem IsNot Nothing AndAlso
                queueItem.Messages IsNot Nothing AndAlso
                queueItem.Messages.Count > 0 AndAlso
                queueItem.Messages(0).AnswerP IsNot Nothing AndAlso
                (queueItem.Messages(0).AnswerP.ModbusFunction = ModbusProtocol.Constants.MODBUS_FUNCTION.f3_READHOLD_MULTIPLE_REGISTER Or
                 queueItem.Messages(0).AnswerP.ModbusFunction = ModbusProtocol.Constants.MODBUS_FUNCTION.f4_READINPUT_REGISTER) Then
                If Int32.TryParse(queueItem.Messages(0).Value.Value, num) Then
                    If _device.ListParAuthValues.Contains(num.ToString()) Then
                        IsBusy = True
                        cmdFromMonitoring = queueItem.IsCommandFromMonitoring
                        If queueItem.IsSingleMenuParameterSent Then
                            ' The password-checking write type is chosen only when passwords are
                            ' available and PswEnValue is exactly 1; any other value gives the
                            ' plain write.
                            If _device.IsPswAvailable AndAlso _device.PswEnValue = 1 Then
                                queueItem = New QueueItem(QueueItem.ITEM_TYPE.PARAMETER_WRITE_CHECK_PASSWORDS)
                            Else
                                queueItem = New QueueItem(QueueItem.ITEM_TYPE.PARAMETER_WRITE)
                            End If
                            queueItem.Parameters = Parameters
                            ' The menu code comes from _menuSelected, so a menu must be selected
                            ' before this single-menu path runs.
                            queueItem.ParameterMenuCode = _menuSelected.IdMenuParameter
                            queueItem.IsCommandFromMonitoring = cmdFromMonitoring
                            _requestQueue.enqueue(queueItem)
                        Else
                            ' Device-read parameters are dropped before the full write is queued
                            ' with the current ParametersAll.
                            _parametersAllFromDevice = Nothing
                            If _device.IsPswAvailable AndAlso _device.PswEnValue = 1 Then
                                queueItem = New QueueItem(QueueItem.ITEM_TYPE.PARAMETER_WRITE_ALL_CHECK_PASSWORDS)
                            Else
                                queueItem = New QueueItem(QueueItem.ITEM_TYPE.PARAMETER_WRITE_ALL)
                            End If
                            queueItem.ParametersAll = ParametersAll
                            _requestQueue.enqueue(queueItem)
                        End If
                    Else
                        IsBusy = False
                        ' A MessageBox must be shown on the UI thread. From another thread, the
                        ' call is posted at ApplicationIdle priority, and this method returns
                        ' without waiting for the box.
                        If (dispatcher.CheckAccess()) Then
                            MessageBox.Show(String.Format("{0}", Application.InteractionLayer.getResource("20109")), Application.InteractionLayer.ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                        Else
                            dispatcher.BeginInvoke(DispatcherPriority.ApplicationIdle, New Action(Sub()
                                                                                                      MessageBox.Show(String.Format("{0}", Application.InteractionLayer.getResource("20109")), Application.InteractionLayer.ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                                                                                                  End Sub))
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            _log.Error(String.Format("{0} {1}{2}{3}", Utility.whoIAm(MethodBase.GetCurrentMethod), ex.Message, vbCrLf, ex.StackTrace))
        End Try

    End Sub
#End Region

#Region "manageReadClockDevice"
    ''' <summary>
    ''' Decodes the first answer of a function 3 or 4 read into DeviceClock. It calls convertToDate
    ''' with start 0 and a length of 12 bytes, which is six two-byte registers. The date is turned
    ''' into text and parsed back with CDate. Missing messages or other function codes leave
    ''' DeviceClock unchanged.
    ''' </summary>
    Private Sub manageReadClockDevice(queueItem As QueueItem)
        Try
            _log.Info(String.Format("{0}", Utility.whoIAm(MethodBase.GetCurrentMethod)))
            If queueItem IsNot Nothing Then
                If queueItem.Messages IsNot Nothing AndAlso
                   queueItem.Messages.Count > 0 Then
                    If queueItem.Messages(0).AnswerP IsNot Nothing AndAlso
                        (queueItem.Messages(0).AnswerP.ModbusFunction = ModbusProtocol.Constants.MODBUS_FUNCTION.f3_READHOLD_MULTIPLE_REGISTER Or
                        queueItem.Messages(0).AnswerP.ModbusFunction = ModbusProtocol.Constants.MODBUS_FUNCTION.f4_READINPUT_REGISTER) Then
                        DeviceClock = CDate(ModbusProtocol.Utility.convertToDate(0, queueItem.Messages(0).AnswerP.Buffer, 6 * 2).ToString)
                    End If
                End If
            End If
        Catch ex As Exception
            _log.Error(String.Format("{0} {1}{2}{3}", Utility.whoIAm(MethodBase.GetCurrentMethod), ex.Message, vbCrLf, ex.StackTrace))
        End Try
    End Sub
#End Region

#Region "manageSetClockDevice"
    ''' <summary>
    ''' Confirms a clock write. If Messages(0) answer does not match its request, error message 952
    ''' is shown. On the first pass (NumAttemptsRetry = 0), Messages(2) holds a clock read-back that
    ''' is compared with DateFrom. A difference from 0 to 10 seconds shows message 951; otherwise
    ''' the same item is queued once more with NumAttemptsRetry = 1. On that retried pass, 951 is
    ''' shown without a new comparison.
    ''' </summary>
    Private Sub manageSetClockDevice(queueItem As QueueItem)
        Dim deviceTime = Date.MinValue
        Dim clockDifference As TimeSpan
        Dim dispatcher = Application.Current.Dispatcher
        Try
            _log.Info(String.Format("{0}", Utility.whoIAm(MethodBase.GetCurrentMethod)))
            ' The first-pass branch needs at least three messages; a shorter list raises an index
            ' error, which the Catch only logs.
            If queueItem.Messages(0).isRequestAndAnswerEqual() Then
                If queueItem.NumAttemptsRetry.HasValue AndAlso
                            queueItem.NumAttemptsRetry = 0 Then
                    If queueItem.Messages(2).AnswerP IsNot Nothing AndAlso
                        (queueItem.Messages(2).AnswerP.ModbusFunction = ModbusProtocol.Constants.MODBUS_FUNCTION.f3_READHOLD_MULTIPLE_REGISTER Or
                        queueItem.Messages(2).AnswerP.ModbusFunction = ModbusProtocol.Constants.MODBUS_FUNCTION.f4_READINPUT_REGISTER) Then
                        ' The read-back is decoded the same way as in manageReadClockDevice: 12
                        ' bytes from offset 0.
                        deviceTime = CDate(ModbusProtocol.Utility.convertToDate(0, queueItem.Messages(2).AnswerP.Buffer, 6 * 2).ToString)
                        ' Both times are cut to whole seconds (10,000,000 ticks = 1 s) before
                        ' subtracting. A clock set from 10:00:00.7 and read back as 10:00:04
                        ' gives clockDifference = 4 s.
                        clockDifference = deviceTime.AddTicks(-deviceTime.Ticks Mod TimeSpan.TicksPerSecond).Subtract(queueItem.DateFrom.Value.AddTicks(-queueItem.DateFrom.Value.Ticks Mod TimeSpan.TicksPerSecond))
                        ' A device clock behind DateFrom also forces a retry. For a set time of
                        ' 10:00:00, a read-back of 09:59:59 gives -1 s and a read-back of 10:00:11
                        ' gives 11 s; both are requeued.
                        If (clockDifference.TotalSeconds >= 0 AndAlso clockDifference.TotalSeconds <= 10) Then
                            If (dispatcher.CheckAccess()) Then
                                MessageBox.Show(String.Format("[{0}] {1}", Date.Now.ToString, Application.InteractionLayer.getResource("951")), Application.InteractionLayer.ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                            Else
                                dispatcher.BeginInvoke(DispatcherPriority.ApplicationIdle, New Action(Sub()
                                                                                                          MessageBox.Show(String.Format("[{0}] {1}", Date.Now.ToString, Application.InteractionLayer.getResource("951")), Application.InteractionLayer.ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                                                                                                      End Sub))
                            End If
                        Else
                            'aggiungere in coda un nuovo progetto uguale con num_attempts=1
                            queueItem.NumAttemptsRetry = 1
                            ' The same QueueItem instance, with its DateFrom, goes back on the
                            ' queue, so the next pass runs this handler again with
                            ' NumAttemptsRetry = 1.
                            _requestQueue.enqueue(queueItem)
                        End If
                    End If
                ElseIf queueItem.NumAttemptsRetry.HasValue AndAlso
                            queueItem.NumAttemptsRetry > 0 Then
                    If (dispatcher.CheckAccess()) Then
                        MessageBox.Show(String.Format("[{0}] {1}", Date.Now.ToString, Application.InteractionLayer.getResource("951")), Application.InteractionLayer.ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                    Else
                        dispatcher.BeginInvoke(DispatcherPriority.ApplicationIdle, New Action(Sub()
                                                                                                  MessageBox.Show(String.Format("[{0}] {1}", Date.Now.ToString, Application.InteractionLayer.getResource("951")), Application.InteractionLayer.ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                                                                                              End Sub))
                    End If
                End If
            Else
                If (dispatcher.CheckAccess()) Then
                    MessageBox.Show(String.Format("[{0}] {1}", Date.Now.ToString, Application.InteractionLayer.getResource("952")), Application.InteractionLayer.ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                Else
                    dispatcher.BeginInvoke(DispatcherPriority.ApplicationIdle, New Action(Sub()
                                                                                              MessageBox.Show(String.Format("[{0}] {1}", Date.Now.ToString, Application.InteractionLayer.getResource("952")), Application.InteractionLayer.ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                                                                                          End Sub))
                End If
            End If
        Catch ex As Exception
            _log.Error(String.Format("{0} {1}{2}{3}", Utility.whoIAm(MethodBase.GetCurrentMethod), ex.Message, vbCrLf, ex.StackTrace))
        End Try

    End Sub
#End Region

#Region "manageThermProtRead"
    ''' <summary>
    ''' Joins the buffers of all function 4 answers, in message order, into one byte array. It then
    ''' reads the array in 4-byte groups: value = byte1*256 + byte3, stored as 40000 / value, or 0
    ''' when value is 0. For example, the group 00 01 00 F4 gives 256+244 = 500, which becomes 80.
    ''' The / division is floating point and the result is rounded into the Integer array, so a
    ''' value of 300 gives 133. The values fill four rows of 32 in Protections.pro, which is saved
    ''' and published as ThermProtection.
    ''' </summary>
    Private Sub manageThermProtRead(queueItem As QueueItem)
        Dim buffer() As Byte = Nothing
        Dim values() As Integer = Nothing
        Dim length As Integer = 0
        Dim index As Integer = 0
        Dim value As Integer = 0
        Dim j As Integer = 0
        Dim prot As Protection
        Dim fileName As String

        Try
            _log.Info(String.Format("{0}", Utility.whoIAm(MethodBase.GetCurrentMethod)))
            If queueItem IsNot Nothing AndAlso
                queueItem.Messages IsNot Nothing AndAlso
                queueItem.Messages.Count > 0 Then
                For Each msg As ModbusProtocol.Message In queueItem.Messages
                    If msg.AnswerP IsNot Nothing AndAlso
                        msg.AnswerP.ModbusFunction = ModbusProtocol.Constants.MODBUS_FUNCTION.f4_READINPUT_REGISTER Then
                        If buffer Is Nothing Then
                            ' The first answer sizes the buffer. Later answers enlarge it with
                            ' ReDim Preserve and are copied at offset length, which is the total
                            ' size so far.
                            ReDim buffer(0 To msg.AnswerP.Buffer.Length - 1)
                        Else
                            ReDim Preserve buffer(0 To buffer.Length + msg.AnswerP.Buffer.Length - 1)
                        End If
                        Array.ConstrainedCopy(msg.AnswerP.Buffer, 0, buffer, length, msg.AnswerP.Buffer.Length)
                        length = buffer.Length
                    End If
                Next
                ' There is one value per 4-byte group, so 512 bytes give the 128 values that the
                ' four rows need.
                ReDim values(0 To (buffer.Length / 4) - 1)
                ' Starting at index 1 with step 4 visits the second byte of each group. Stopping
                ' at Length-3 keeps index+2 inside the array.
                For index = 1 To buffer.Length - 3 Step 4
                    value = buffer(index) * 256 + buffer(index + 2)
                    values(j) = IIf(value > 0, 40000 / value, 0)
                    j += 1
                Next
            End If
            If values IsNot Nothing Then
                fileName = Path.Combine(_projectFolder, "Protections.pro")
                prot = New Protection()
                ' The existing file is loaded first, so everything in it other than the four rows
                ' is kept when it is saved.
                prot.load(fileName)
                With prot
                    .Row1 = New Integer(0 To 31) {}
                    .Row2 = New Integer(0 To 31) {}
                    .Row3 = New Integer(0 To 31) {}
                    .Row4 = New Integer(0 To 31) {}
                    ' Values 0–31 go to Row1, 32–63 to Row2, 64–95 to Row3 and 96–127 to Row4.
                    ' Fewer than 128 values makes a copy throw; the error is logged, and the file
                    ' is neither saved nor published.
                    Array.ConstrainedCopy(values, 0, .Row1, 0, 32)
                    Array.ConstrainedCopy(values, 32, .Row2, 0, 32)
                    Array.ConstrainedCopy(values, 64, .Row3, 0, 32)
                    Array.ConstrainedCopy(values, 96, .Row4, 0, 32)
                End With
                prot.save(fileName)
                ThermProtection = prot
            End If
        Catch ex As Exception
            _log.Error(String.Format("{0} {1}{2}{3} {4} {5}", Utility.whoIAm(MethodBase.GetCurrentMethod), ex.Message, vbCrLf, ex.StackTrace, index.ToString, j.ToString))
        Finally
            ' These run even after a decode failure, so the view is reset and
            ' _reloadChartRequested asks for the chart to be rebuilt.
            ThermProtectionHtmlString = String.Empty
            BrowserVisibility = Visibility.Visible
            _reloadChartRequested = True
        End Try
        ' A separate Try lets the project chain continue even when the table could not be decoded.
        ' Unlike in manageSensWrite, the next item here gets no FileName.
        Try
            If queueItem.NextItem <> QueueItem.ITEM_TYPE.UNKNOWN Then
                Dim item As New QueueItem(queueItem.NextItem)
                item.NextItem = queueItem.ProjectItems.getNextItem(item.Type)
                item.ProjectItems = queueItem.ProjectItems
                _requestQueue.enqueue(item)
            End If
        Catch ex As Exception
            _log.Error(String.Format("{0} {1}{2}{3} {4} {5}", Utility.whoIAm(MethodBase.GetCurrentMethod), ex.Message, vbCrLf, ex.StackTrace, index.ToString, j.ToString))
        Finally
            ' IsBusy is cleared when there was no item at all or when the chain has ended.
            If queueItem Is Nothing OrElse
                ((queueItem IsNot Nothing) AndAlso (queueItem.NextItem = QueueItem.ITEM_TYPE.UNKNOWN)) Then
                IsBusy = False
            End If
        End Try
    End Sub
#End Region

#Region "manageThermProtWrite"
    ''' <summary>
    ''' Performs the same chain step as manageSensWrite, for a finished thermal protection write. It
    ''' queues the next project item with its file name, shows the browser, and clears IsBusy only
    ''' when NextItem is UNKNOWN.
    ''' </summary>
    Private Sub manageThermProtWrite(queueItem As QueueItem)
        Try
            _log.Info(String.Format("{0}", Utility.whoIAm(MethodBase.GetCurrentMethod)))
            If queueItem.NextItem <> QueueItem.ITEM_TYPE.UNKNOWN Then
                Dim item As New QueueItem(queueItem.NextItem)
                item.NextItem = queueItem.ProjectItems.getNextItem(item.Type)
                item.ProjectItems = queueItem.ProjectItems
                item.FileName = queueItem.ProjectItems.getFileName(_projectFolder, item.Type)
                _requestQueue.enqueue(item)
            End If
        Catch ex As Exception
            _log.Error(String.Format("{0} {1}{2}{3}", Utility.whoIAm(MethodBase.GetCurrentMethod), ex.Message, vbCrLf, ex.StackTrace))
        Finally
            BrowserVisibility = Visibility.Visible
            If queueItem.NextItem = QueueItem.ITEM_TYPE.UNKNOWN Then
                IsBusy = False
            End If
        End Try
    End Sub
#End Region

#Region "manageTrendLoadMeasures"
    ''' <summary>
    ''' Builds a new dictionary of trend messages keyed by MeasureId. A message is kept only when
    ''' the text of Value*ScaleFactor parses as a Long, so a scaled result with a fraction, such as
    ''' 1.5, is left out. Within each MeasureId, the first message that parses is stored; later ones
    ''' are only logged.
    ''' </summary>
    Private Sub manageTrendLoadMeasures(queueItem As QueueItem)
        Dim memVal As Long
        Dim dic = New Dictionary(Of Integer, ModbusProtocol.Message)
        Try
            _log.Info(String.Format("{0}", Utility.whoIAm(MethodBase.GetCurrentMethod)))
            If queueItem.Messages IsNot Nothing AndAlso
                queueItem.Messages.Count > 0 Then
                For Each msg In queueItem.Messages
                    If msg.Value IsNot Nothing Then
                        If (Long.TryParse(CStr(msg.Value * msg.ScaleFactor), memVal)) Then
                            If Not dic.ContainsKey(msg.MeasureId) Then
                                dic.Add(msg.MeasureId, msg)
                            End If
                            _log.Info(String.Format("{0} [Answer] 01 04 Id misura: {1} Valore: {2}", Utility.whoIAm(MethodBase.GetCurrentMethod), msg.MeasureId, memVal))
                        End If
                    End If
                Next
                ' TrendingMeasures is replaced on every call with a non-empty message list, even
                ' when no message parsed and the dictionary is empty.
                TrendingMeasures = dic
            End If
        Catch ex As Exception
            _log.Error(String.Format("{0} {1}{2}{3}", Utility.whoIAm(MethodBase.GetCurrentMethod), ex.Message, vbCrLf, ex.StackTrace))
        End Try


    End Sub
#End Region

#Region "manageWaveFormReadBaseAddress"
    ''' <summary>
    ''' Starts a waveform read. It replaces _waveforms with a new collection for _device, which
    ''' drops any waveforms listed before, and stores the base address from the first answer's Data.
    ''' It then queues the header-date read with the same base address, waveform count and
    ''' ComplexMeasure.
    ''' </summary>
    Private Sub manageWaveFormReadBaseAddress(queueItem As QueueItem)
        Dim item As QueueItem = Nothing
        Try
            _log.Info(String.Format("{0}", Utility.whoIAm(MethodBase.GetCurrentMethod)))
            If queueItem IsNot Nothing AndAlso
                queueItem.Messages IsNot Nothing AndAlso
                queueItem.Messages.Count > 0 AndAlso
                queueItem.Messages(0).AnswerP IsNot Nothing Then
                _waveforms = New WaveForms(_device)
                _waveforms.BaseAddress = queueItem.Messages(0).AnswerP.Data
                _waveforms.StartComplexMeasure = queueItem.ComplexMeasure
                item = New QueueItem(QueueItem.ITEM_TYPE.LOG_OFFLINE_READ_HEADER_DATE_WAVEFORM)
                item.BaseWaveFormAddress = _waveforms.BaseAddress
                item.NumWaveFormToRead = queueItem.NumWaveFormToRead
                item.ComplexMeasure = queueItem.ComplexMeasure
                _requestQueue.enqueue(item)
            End If

        Catch ex As Exception
            _log.Error(String.Format("{0} {1}{2}{3}", Utility.whoIAm(MethodBase.GetCurrentMethod), ex.Message, vbCrLf, ex.StackTrace))
        End Try

    End Sub
#End Region

#Region "manageWaveFormHeaderDate"
    ''' <summary>
    ''' Reads waveform header dates. Messages(0) is skipped, and each later answer is the header of
    ''' one waveform, numbered 1, 2, … in message order.
    ''' </summary>
    Private Sub manageWaveFormHeaderDate(queueItem As QueueItem)
        Dim nWave As Integer = 0
        Dim wave As WaveForm = Nothing
        Dim loadedWaveforms As WaveForms = Nothing
        Dim dt As New DateTime
        Dim item As QueueItem = Nothing
        Try
            _log.Info(String.Format("{0}", Utility.whoIAm(MethodBase.GetCurrentMethod)))
            dt = New DateTime(1990, 1, 1, 0, 0, 0)
            If queueItem IsNot Nothing AndAlso
                    queueItem.Messages IsNot Nothing AndAlso
                    queueItem.Messages.Count >= 2 Then
                For i As Integer = 1 To queueItem.Messages.Count - 1
                    nWave += 1
                    wave = New WaveForm(nWave)
                    ' The date comes from the first 8 bytes of the answer. DateDiff by year counts
                    ' calendar-year boundaries after 1990: a date of 1990-12-31 gives 0 and is
                    ' dropped, while 1991-01-01 gives 1 and is kept. A dropped header still uses
                    ' up its number.
                    wave.DateOnda = ModbusProtocol.Utility.fromS1990ToDateWaveForm(queueItem.Messages(i).AnswerP.Buffer, 0, 8)
                    If (DateDiff(DateInterval.Year, dt, wave.DateOnda) > 0) Then
                        _waveforms.WaveFormList.Add(wave)
                    End If
                Next
                loadedWaveforms = _waveforms
                ' Assigning Nothing first means the second assignment sets a value different from
                ' the one held, even though _waveforms is the same object.
                Waveforms = Nothing
                Waveforms = loadedWaveforms
                ' 255 asks for every waveform, so their sample data is read next. Any other count
                ' ends the chain here.
                If queueItem.NumWaveFormToRead = 255 Then
                    item = New QueueItem(QueueItem.ITEM_TYPE.LOG_OFFLINE_READ_WAVEFORM)
                    item.BaseWaveFormAddress = _waveforms.BaseAddress
                    item.NumWaveFormToRead = queueItem.NumWaveFormToRead
                    item.ComplexMeasure = queueItem.ComplexMeasure
                    _requestQueue.enqueue(item)
                Else
                    IsBusy = False
                End If
            End If
        Catch ex As Exception
            _log.Error(String.Format("{0} {1}{2}{3}", Utility.whoIAm(MethodBase.GetCurrentMethod), ex.Message, vbCrLf, ex.StackTrace))
            ' IsBusy is also cleared on error, so a failed header read does not leave the view
            ' busy.
            IsBusy = False
        End Try

    End Sub
#End Region

#Region "manageWaveFormRead"
    ''' <summary>
    ''' Loads sample data into waveforms already listed by manageWaveFormHeaderDate. After
    ''' Messages(0), the answers come in groups of three, one for each of L1, L2 and L3. When
    ''' NumWaveFormToRead is 255, the group's position gives the waveform number; otherwise every
    ''' group targets that single number. A number not found in WaveFormList is skipped.
    ''' </summary>
    Private Sub manageWaveFormRead(queueItem As QueueItem)
        Dim wave As WaveForm = Nothing
        Dim nWave As Integer = 0
        Dim waveNumber As Integer = 0
        Dim valuesByte() As Byte = Nothing
        Dim x As Integer = 0
        Dim indexValues As Integer = 0
        Dim j As Integer = 0
        Try
            _log.Info(String.Format("{0}", Utility.whoIAm(MethodBase.GetCurrentMethod)))
            If queueItem IsNot Nothing AndAlso
                    queueItem.Messages IsNot Nothing AndAlso
                    queueItem.Messages.Count >= 2 Then
                For i As Integer = 1 To queueItem.Messages.Count - 1 Step 3
                    nWave += 1
                    If queueItem.NumWaveFormToRead = 255 Then
                        waveNumber = nWave
                    Else
                        waveNumber = queueItem.NumWaveFormToRead
                    End If
                    wave = Nothing
                    wave = _waveforms.WaveFormList.FirstOrDefault(Function(w) w.NumWave = waveNumber)
                    If wave IsNot Nothing Then

                        _log.Info(String.Format("{0} Load data from waveform {1}", Utility.whoIAm(MethodBase.GetCurrentMethod), waveNumber))
                        j = 0
                        Do
                            indexValues = 0
                            ' Only the second byte of each register is kept, so a buffer of 2N
                            ' bytes gives N samples. For example, 00 12 00 34 gives 12 34.
                            ReDim valuesByte(0 To queueItem.Messages(i + j).AnswerP.Buffer.Length / 2 - 1)
                            For x = 1 To (queueItem.Messages(i + j).AnswerP.Buffer.Length) - 1 Step 2
                                valuesByte(indexValues) = queueItem.Messages(i + j).AnswerP.Buffer(x)
                                indexValues += 1
                            Next
                            j += 1
                            If valuesByte IsNot Nothing Then
                                ' j is incremented before the Select, so the first answer of a
                                ' group fills L1, the second L2 and the third L3.
                                Select Case j
                                    Case 1
                                        ' Exactly AnswerReadingLength samples are copied. The
                                        ' answer must supply at least that many, or the copy
                                        ' throws and the error is logged.
                                        ReDim wave.OndaL1Points(0 To queueItem.ComplexMeasure.AnswerReadingLength - 1)
                                        Array.ConstrainedCopy(valuesByte, 0, wave.OndaL1Points, 0, queueItem.ComplexMeasure.AnswerReadingLength)
                                    Case 2
                                        ReDim wave.OndaL2Points(0 To queueItem.ComplexMeasure.AnswerReadingLength - 1)
                                        Array.ConstrainedCopy(valuesByte, 0, wave.OndaL2Points, 0, queueItem.ComplexMeasure.AnswerReadingLength)
                                    Case 3
                                        ReDim wave.OndaL3Points(0 To queueItem.ComplexMeasure.AnswerReadingLength - 1)
                                        Array.ConstrainedCopy(valuesByte, 0, wave.OndaL3Points, 0, queueItem.ComplexMeasure.AnswerReadingLength)
                                End Select
                            End If
                        Loop While j <> 3
                        ' Each phase's raw samples are turned into chart points by the shared
                        ' _waveforms collection.
                        wave.OndaL1DataPoints = _waveforms.UpdateLineSeriesFromValues(wave.OndaL1Points)
                        wave.OndaL2DataPoints = _waveforms.UpdateLineSeriesFromValues(wave.OndaL2Points)
                        wave.OndaL3DataPoints = _waveforms.UpdateLineSeriesFromValues(wave.OndaL3Points)
                        wave.IsEmpty = False
                    End If
                Next
            End If
        Catch ex As Exception
            _log.Error(String.Format("{0} {1}{2}{3}", Utility.whoIAm(MethodBase.GetCurrentMethod), ex.Message, vbCrLf, ex.StackTrace))
        Finally
            ' This is the last step of the waveform chain, so IsBusy is cleared whether or not the
            ' data loaded.
            IsBusy = False
        End Try


    End Sub
#End Region

#End Region

End Class
