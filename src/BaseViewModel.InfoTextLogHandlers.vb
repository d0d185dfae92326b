' Handlers that turn finished request-queue items into view-model state for the info-page text and
' the offline data log. The info-page reader joins register answers into one buffer, decodes it
' into eight text rows, saves it to the project folder and publishes it. The offline-log
' configuration reader loads the measure list, log settings and a memory-full estimate. The
' settings reader only queues a LOG_OFFLINE_READING item. The reading handler then decodes the
' records, using the measures in `_measuresOffline` in that order, into a table and can export it.
' The setter handlers report success when the device echoes the request. IsBusy is cleared in
' Finally by the read handlers and by the two write handlers, but not by the setters or the
' settings reader.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Windows.Threading
Imports log4net
Imports ModbusProtocol
Imports Xceed.Wpf.Toolkit

Partial Public Class BaseViewModel
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Joins the answers into one byte array, then publishes an InfoPage only if the joined data is
    ''' exactly 320 bytes. Any other length leaves InfoPage unchanged, and no error is raised.
    ''' </summary>
    Private Sub manageInfoTextRead(queueItem As QueueItem)
        Dim buffer As Byte() = Nothing
        Dim totalByteCount = 0

        Try
            _log.Info($"{Common.Utility.whoIAm(System.Reflection.MethodInfo.GetCurrentMethod())}")

            'merge dei pacchetti
            If queueItem IsNot Nothing AndAlso queueItem.Messages IsNot Nothing AndAlso queueItem.Messages.Count > 0 Then
                ' Only function 3 and function 4 answers are joined. Any other message in the
                ' item, or one with no answer, is skipped, so it does not count toward the 320
                ' bytes.
                For Each msg As ModbusProtocol.Message In queueItem.Messages
                    If msg.AnswerP IsNot Nothing AndAlso (msg.AnswerP.ModbusFunction = ModbusProtocol.Constants.MODBUS_FUNCTION.f4_READINPUT_REGISTER Or msg.AnswerP.ModbusFunction = ModbusProtocol.Constants.MODBUS_FUNCTION.f3_READHOLD_MULTIPLE_REGISTER) Then
                        'Prima risposta
                        If buffer Is Nothing Then
                            ' The first accepted answer sets the buffer size. Each later answer
                            ' grows it with Preserve, so bytes already copied stay in order.
                            ' Example: two 160-byte answers give 160 bytes copied at offset 0,
                            ' then growth to 320 bytes with the second answer copied at offset
                            ' 160.
                            ReDim buffer(msg.AnswerP.Buffer.Length - 1)
                        Else
                            ReDim Preserve buffer(buffer.Length + msg.AnswerP.Buffer.Length - 1)
                        End If

                        Array.ConstrainedCopy(msg.AnswerP.Buffer, 0, buffer, totalByteCount, msg.AnswerP.Buffer.Length)
                        ' totalByteCount is the offset where the next answer is copied. Because it
                        ' equals the current buffer length, the answers are placed end to end with
                        ' no gaps.
                        totalByteCount = buffer.Length
                    End If
                Next
            End If

            ' 320 bytes is 160 sixteen-bit registers, and each register holds one character in its
            ' second byte.
            If buffer IsNot Nothing AndAlso buffer.Length = 320 Then
                Dim ipg As New InfoPage
                With ipg
                    ' Only odd byte indices are read, so each register gives its low byte as one
                    ' character. Every 40 bytes form one row of 20 characters. Example: i = 1, 3 …
                    ' 39 fill Row1, and i = 41 … 79 fill Row2. After the last branch, i = 281 …
                    ' 319 fill Row8.
                    For i As Integer = 1 To 319 Step 2
                        If i < 40 Then
                            .Row1 &= Chr(buffer(i))
                        ElseIf i < 80 Then
                            .Row2 &= Chr(buffer(i))
                        ElseIf i < 120 Then
                            .Row3 &= Chr(buffer(i))
                        ElseIf i < 160 Then
                            .Row4 &= Chr(buffer(i))
                        ElseIf i < 200 Then
                            .Row5 &= Chr(buffer(i))
                        ElseIf i < 240 Then
                            .Row6 &= Chr(buffer(i))
                        ElseIf i < 280 Then
                            .Row7 &= Chr(buffer(i))
                        Else
                            .Row8 &= Chr(buffer(i))
                        End If
                    Next
                End With

                ' The file is saved before the property is assigned. If the save throws, the Catch
                ' runs and InfoPage keeps its previous value.
                Call ipg.save(System.IO.Path.Combine(_projectFolder, "Infopage.ipg"))

                InfoPage = ipg
            End If
        Catch ex As Exception
            _log.Error($"{Common.Utility.whoIAm(System.Reflection.MethodInfo.GetCurrentMethod())} {ex.Message}{vbCrLf}{ex.StackTrace}")
        Finally
            ' Runs on success, on a length mismatch and on error, so the busy state never stays
            ' set after this handler.
            IsBusy = False
        End Try
    End Sub

    ''' <summary>
    ''' Only logs the call and clears the busy state. No answer data is inspected.
    ''' </summary>
    Private Sub manageInfoTextWrite()
        Try
            _log.Info($"{Common.Utility.whoIAm(System.Reflection.MethodInfo.GetCurrentMethod())}")
        Catch ex As Exception
            _log.Error($"{Common.Utility.whoIAm(System.Reflection.MethodInfo.GetCurrentMethod())} {ex.Message}{vbCrLf}{ex.StackTrace}")
        Finally
            IsBusy = False
        End Try
    End Sub

    ''' <summary>
    ''' Expects at least seven messages, in a fixed order: 0 holds the measure list ids, 1 the
    ''' factors, 2 the log type, 3 the start type, 4 daylight saving, 5 clock sync and 6 the
    ''' sampling interval. If there are fewer, the index throws and the Catch logs the error.
    ''' </summary>
    Private Sub manageLogOfflineReadConfiguration(queueItem As QueueItem)
        Try
            _log.Info($"{Common.Utility.whoIAm(System.Reflection.MethodInfo.GetCurrentMethod())}")

            If queueItem IsNot Nothing AndAlso queueItem.Messages IsNot Nothing AndAlso queueItem.Messages.Count > 0 Then
                Dim idElenco As Long
                Dim fattore As Short
                Dim offlineMisura As MeasureOffline

                Dim observableMeasuresOffline As New ObservableCollection(Of MeasureOffline)

                ' Walks message 0 one 2-byte register at a time. The factor is read at the same
                ' byte offset in message 1, so the two answers must be aligned and of at least the
                ' same length.
                For i As Integer = 0 To queueItem.Messages(0).AnswerP.Buffer.Count - 1 Step 2
                    idElenco = ModbusProtocol.Utility.convertToLong(i, queueItem.Messages(0).AnswerP.Buffer, 2)
                    fattore = ModbusProtocol.Utility.convertToInteger(i, queueItem.Messages(1).AnswerP.Buffer, 2)

                    'recupera da db offline le misure in elenco
                    'se l'id elenco offline è maggiore di 0
                    If idElenco > 0 Then
                        offlineMisura = Model.selectMisuraOffline(_device.IdDispositivo, idElenco, fattore, _user.Culture)
                        If offlineMisura IsNot Nothing Then observableMeasuresOffline.Add(offlineMisura)
                    End If
                Next

                ' The whole collection is replaced in one step, not updated item by item. The
                ' count read below therefore reflects only this reading.
                MeasuresOffline = observableMeasuresOffline

                ' Each setting is updated only when its message has a value. Otherwise the
                ' property keeps its earlier value. Codes are turned into localized text through
                ' the "LogType", "LogStartType" and "Stato" lookups.
                If queueItem.Messages(2).Value.HasValue Then LogStopLoop = Model.selectElencoDescrizione(_user.Culture, "LogType", ModbusProtocol.Utility.convertToLong(0, queueItem.Messages(2).AnswerP.Buffer, 2))
                If queueItem.Messages(3).Value.HasValue Then LogStartType = Model.selectElencoDescrizione(_user.Culture, "LogStartType", ModbusProtocol.Utility.convertToLong(0, queueItem.Messages(3).AnswerP.Buffer, 2))
                If queueItem.Messages(4).Value.HasValue Then
                    LogDaylightSavingTimeEnabled = ModbusProtocol.Utility.convertToLong(0, queueItem.Messages(4).AnswerP.Buffer, 2)
                    LogDaylightSavingTimeDesc = Model.selectElencoDescrizione(_user.Culture, "Stato", ModbusProtocol.Utility.convertToLong(0, queueItem.Messages(4).AnswerP.Buffer, 2))
                End If
                If queueItem.Messages(5).Value.HasValue Then
                    LogSyncWithClockEnabled = ModbusProtocol.Utility.convertToLong(0, queueItem.Messages(5).AnswerP.Buffer, 2)
                    LogSyncWithClockDesc = Model.selectElencoDescrizione(_user.Culture, "Stato", ModbusProtocol.Utility.convertToLong(0, queueItem.Messages(5).AnswerP.Buffer, 2))
                End If
                If queueItem.Messages(6).Value.HasValue Then
                    ' Message 6 carries three consecutive registers: hours at byte 0, minutes at
                    ' byte 2 and seconds at byte 4.
                    SamplingIntervalHour = ModbusProtocol.Utility.convertToInteger(0, queueItem.Messages(6).AnswerP.Buffer, 2)
                    SamplingIntervalMinute = ModbusProtocol.Utility.convertToInteger(2, queueItem.Messages(6).AnswerP.Buffer, 2)
                    SamplingIntervalSecond = ModbusProtocol.Utility.convertToInteger(4, queueItem.Messages(6).AnswerP.Buffer, 2)
                End If

                Dim memorySlots As Double = 2097152  '8MB/4Byte
                ' Uses the current property values. If message 6 had no value, the earlier
                ' interval is used, and an interval of zero gives a duration of zero.
                Dim secondsForSampling = SamplingIntervalHour * 3600 + SamplingIntervalMinute * 60 + SamplingIntervalSecond
                ' Each record uses one slot for its timestamp plus one per measure. This matches
                ' the record layout read in manageLogOfflineReading. Example: 3 measures at 10 s
                ' gives floor(2097152 / 4) = 524288 records × 10 = 5242880 s.
                Dim seconds As Double = Math.Floor(memorySlots / (MeasuresOffline.Count + 1)) * secondsForSampling

                ' CType rounds the Double to Integer. A duration above Int32.MaxValue throws
                ' OverflowException, which lands in the Catch and leaves LogDateMemoryFull
                ' unchanged.
                Dim totalSeconds As Integer = CType(seconds, Integer)
                ' Hours are not folded into days. The 5242880 s example splits into 1456 h, 21 min
                ' and 20 s.
                Dim hoursPart = CType(Math.Floor(totalSeconds / 3600), Integer)
                Dim minutesPart = CType(Math.Floor((totalSeconds Mod 3600) / 60), Integer)
                Dim secondsPart = (totalSeconds Mod 3600) Mod 60

                ' The number parts are joined with localized resource strings, in the order hours,
                ' minutes, seconds.
                LogDateMemoryFull = $"{Application.InteractionLayer.getResource("973")} {hoursPart.ToString} {Application.InteractionLayer.getResource("1089")} {minutesPart.ToString} {Application.InteractionLayer.getResource("1090")} {secondsPart.ToString} {Application.InteractionLayer.getResource("1091")}"
            End If
        Catch ex As Exception
            _log.Error($"{Common.Utility.whoIAm(System.Reflection.MethodInfo.GetCurrentMethod())} {ex.Message}{vbCrLf}{ex.StackTrace}")
        Finally
            IsBusy = False
            ' Cleared in Finally together with IsBusy, so the flag resets even when decoding
            ' fails.
            _avoidLogExecuteCommand = False
        End Try
    End Sub

    ''' <summary>
    ''' Builds the follow-up LOG_OFFLINE_READING request from the settings answer. Message 3
    ''' supplies the list id, message 6 supplies the offset, and the date range, action type and
    ''' measure count are copied from the incoming item. IsBusy is not cleared here.
    ''' </summary>
    Private Sub manageLogOfflineSettingReading(queueItem As QueueItem)
        Dim idElenco As Long
        Dim offset As Long
        Dim readingItem As QueueItem

        Try
            _log.Info($"{Common.Utility.whoIAm(System.Reflection.MethodInfo.GetCurrentMethod())}")

            If queueItem IsNot Nothing AndAlso queueItem.Messages IsNot Nothing AndAlso queueItem.Messages.Count > 0 Then
                ' If message 3 or message 6 has no value, the matching index stays 0.
                If queueItem.Messages(3).Value IsNot Nothing Then
                    idElenco = queueItem.Messages(3).Value
                End If

                If queueItem.Messages(6).Value IsNot Nothing Then
                    offset = queueItem.Messages(6).Value
                End If

                'creazione pacchetto
                readingItem = New QueueItem(QueueItem.ITEM_TYPE.LOG_OFFLINE_READING)
                readingItem.Index1 = idElenco
                readingItem.Index2 = offset
                readingItem.DateFrom = queueItem.DateFrom
                readingItem.DateTo = queueItem.DateTo
                readingItem.ActionType = queueItem.ActionType
                readingItem.NumMeasures = queueItem.NumMeasures

                ' The new item is only queued. Its answers come back later through
                ' manageLogOfflineReading.
                _requestQueue.enqueue(readingItem)
            End If
        Catch ex As Exception
            _log.Error($"{Common.Utility.whoIAm(System.Reflection.MethodInfo.GetCurrentMethod())} {ex.Message}{vbCrLf}{ex.StackTrace}")
        End Try
    End Sub

    ''' <summary>
    ''' Each message is one record: a 4-byte timestamp followed by 4 bytes per measure, in the order
    ''' of `_measuresOffline`. The records become rows of a DataTable, which is shown and can then
    ''' be exported.
    ''' </summary>
    Private Sub manageLogOfflineReading(queueItem As QueueItem)
        Dim filePath As String = String.Empty
        Dim buffer As Byte()
        Dim offset As Integer
        Dim data As Date
        Dim valore As Double
        Dim mask1Shift As Short
        Dim mask2Shift As Short
        Dim dlg As Microsoft.Win32.SaveFileDialog
        Dim idDispositivo As Long
        Dim logDevice As Device = Nothing
        Dim dt As DataTable
        Dim ds As DataSet

        Dim i As Integer
        Dim j As Integer

        Try
            _log.Info($"{Common.Utility.whoIAm(System.Reflection.MethodInfo.GetCurrentMethod())}")
            If queueItem IsNot Nothing AndAlso queueItem.Messages IsNot Nothing AndAlso queueItem.Messages.Count > 0 Then
                i = 0
                j = 0

                ds = New DataSet
                dt = New DataTable("DataLogTable")

                'merge dei pacchetti
                For Each msg As ModbusProtocol.Message In queueItem.Messages
                    ' Each record starts at byte 0, and its first measure value is at byte 4.
                    offset = 4
                    data = ModbusProtocol.Utility.fromS1990ToDate(msg.AnswerP.Buffer, 0, 4)

                    j = 0
                    ' Holds count + 1 cells: the timestamp followed by one value per measure.
                    Dim rowValues(0 To _measuresOffline.Count) As Object
                    'l'elemento 0 è il timestamp
                    rowValues(0) = data
                    j = 1

                    ' Columns are added only while handling the first record, i = 0. Later records
                    ' reuse them, so every record must have the same measure count.
                    If i = 0 Then dt.Columns.Add(Application.InteractionLayer.getResource("243"))
                    For Each offlineMeasure As MeasureOffline In _measuresOffline
                        idDispositivo = offlineMeasure.IdDispositivo
                        ' A new 4-byte array is taken for each measure and decoded using the
                        ' answer's protocol and the measure's Formato.
                        buffer = New Byte(3) {}
                        Array.ConstrainedCopy(msg.AnswerP.Buffer, offset, buffer, 0, 4)
                        valore = ModbusProtocol.ProtocolModbus.getData(buffer, 4, msg.AnswerP.ModbusProtocol, offlineMeasure.Formato)
                        ' Mask has the form "a,b", two shift values applied before dividing by
                        ' Scala. Without a mask, the raw value is only divided by Scala.
                        If offlineMeasure.Mask <> String.Empty Then
                            mask1Shift = Short.Parse(offlineMeasure.Mask.Split(","c)(0))
                            mask2Shift = Short.Parse(offlineMeasure.Mask.Split(","c)(1))
                            valore = ModbusProtocol.Utility.applyMask(valore, mask1Shift, mask2Shift) / offlineMeasure.Scala
                        Else
                            valore = valore / offlineMeasure.Scala
                        End If

                        'Arrotondamento
                        If offlineMeasure.Precisione IsNot Nothing Then valore = Math.Round(valore, Int32.Parse(offlineMeasure.Precisione))
                        ' Each dot in the description is replaced by the literal token, so the
                        ' column names hold no dots.
                        If i = 0 Then dt.Columns.Add(offlineMeasure.Descrizione.Replace(".", "REPLACE_WITH_DOT"))
                        rowValues(j) = valore
                        j += 1
                        offset += 4
                    Next
                    dt.Rows.Add(rowValues)
                    i += 1
                Next
                ds.Tables.Add(dt)

                ' The view of the finished table is bound, and the tab index switches the page to
                ' the data tab.
                DataLog = ds.Tables("DataLogTable").DefaultView
                DataLogSelectedTabIndex = 1

                Application.InteractionLayer.DataLog = DataLog

                'leggi il dispositivo dal database per avere la descrizione
                'necessaria per creare il nome di default del file
                logDevice = Model.selectDispositivoByIdDispositivo(idDispositivo)

                ' The three download kinds differ in file name extension, filter and export
                ' routine. PAGE_REFRESH only updates the display above.
                If queueItem.ActionType = QueueItem.ACTION_TYPE.DOWNLOAD_TXT Then
                    dlg = New Microsoft.Win32.SaveFileDialog
                    dlg.InitialDirectory = UserDefaultSaveFolder
                    ' The default name is the device description followed by the From and To
                    ' dates, each formatted as yyyyMMddHHmmss.
                    dlg.FileName = String.Format("{0}_{1}_{2}.txt", logDevice.Descrizione, String.Format("{0:yyyyMMddHHmmss}", queueItem.DateFrom), String.Format("{0:yyyyMMddHHmmss}", queueItem.DateTo))
                    dlg.DefaultExt = ".txt"
                    dlg.Filter = "Text files (*.txt)|*.txt"
                    ' If the dialog is cancelled, Exit Sub skips the export, but the Finally below
                    ' still clears IsBusy.
                    If dlg.ShowDialog Then
                        ' The chosen folder is remembered and opens first next time.
                        UserDefaultSaveFolder = Path.GetDirectoryName(dlg.FileName)
                        Call Downloader.downloadLogOfflineTxt(_measuresOffline, dt, dlg.FileName)
                    Else
                        Exit Sub
                    End If
                ElseIf queueItem.ActionType = QueueItem.ACTION_TYPE.DOWNLOAD_XLS Then
                    dlg = New Microsoft.Win32.SaveFileDialog
                    dlg.InitialDirectory = UserDefaultSaveFolder
                    dlg.FileName = String.Format("{0}_{1}_{2}.xlsx", logDevice.Descrizione, String.Format("{0:yyyyMMddHHmmss}", queueItem.DateFrom), String.Format("{0:yyyyMMddHHmmss}", queueItem.DateTo))
                    dlg.DefaultExt = ".xlsx"
                    dlg.Filter = "Excel files (*.xlsx)|*.xlsx"
                    If dlg.ShowDialog Then
                        UserDefaultSaveFolder = Path.GetDirectoryName(dlg.FileName)
                        ' The Excel export, unlike the text export, also receives the device id
                        ' and the date range.
                        Call Downloader.downloadLogOfflineXls(_device.IdDispositivo, _measuresOffline, dt, dlg.FileName, queueItem.DateFrom, queueItem.DateTo)
                    Else
                        Exit Sub
                    End If
                ElseIf queueItem.ActionType = QueueItem.ACTION_TYPE.DOWNLOAD_TXT_XLS Then
                    dlg = New Microsoft.Win32.SaveFileDialog
                    dlg.InitialDirectory = UserDefaultSaveFolder
                    ' No extension is given here, so the user's filter choice decides the format
                    ' below.
                    dlg.FileName = String.Format("{0}_{1}_{2}", logDevice.Descrizione, String.Format("{0:yyyyMMddHHmmss}", queueItem.DateFrom), String.Format("{0:yyyyMMddHHmmss}", queueItem.DateTo))
                    dlg.DefaultExt = ".xlsx"
                    dlg.Filter = "Excel files (*.xlsx,*.xls)|*.xlsx;*.xls|Text files (*.txt)|*.txt"
                    If dlg.ShowDialog Then
                        UserDefaultSaveFolder = Path.GetDirectoryName(dlg.FileName)
                        ' An extension containing "txt" picks the text export. Any other extension
                        ' goes to the Excel export.
                        If Path.GetExtension(dlg.FileName).Contains("txt") Then
                            Call Downloader.downloadLogOfflineTxt(_measuresOffline, dt, dlg.FileName)
                        Else
                            Call Downloader.downloadLogOfflineXls(_device.IdDispositivo, _measuresOffline, dt, dlg.FileName, queueItem.DateFrom, queueItem.DateTo)
                        End If
                    Else
                        Exit Sub
                    End If

                ElseIf queueItem.ActionType = QueueItem.ACTION_TYPE.PAGE_REFRESH Then
                    'Aggiornamento pagina

                End If
            End If
        Catch ex As Exception
            _log.Error($"{Common.Utility.whoIAm(System.Reflection.MethodInfo.GetCurrentMethod())} {ex.Message}{vbCrLf}{ex.StackTrace}")
        Finally
            IsBusy = False
        End Try
    End Sub

    ''' <summary>
    ''' Reports the result of setting the clock. Success, text 951, means the answer to message 0
    ''' matches its request; otherwise error text 952 is shown. IsBusy is not changed here.
    ''' </summary>
    Private Sub manageLogOfflineSetClock(queueItem As QueueItem)
        Try
            _log.Info($"{Common.Utility.whoIAm(System.Reflection.MethodInfo.GetCurrentMethod())}")
            If queueItem.Messages(0).isRequestAndAnswerEqual Then
                Message = $"[{Date.Now.ToString}] {Application.InteractionLayer.getResource("951")}"
                MessageStyle = Application.Current.Resources("TextblockStyleSuccess")
            Else
                Message = $"[{Date.Now.ToString}] {Application.InteractionLayer.getResource("952")}"
                MessageStyle = Application.Current.Resources("TextblockStyleError")
            End If
        Catch ex As Exception
            _log.Error($"{Common.Utility.whoIAm(System.Reflection.MethodInfo.GetCurrentMethod())} {ex.Message}{vbCrLf}{ex.StackTrace}")
        End Try
    End Sub

    ''' <summary>
    ''' Same echo check as the clock setter, for the log type.
    ''' </summary>
    Private Sub manageLogOfflineSetType(queueItem As QueueItem)
        Try
            _log.Info($"{Common.Utility.whoIAm(System.Reflection.MethodInfo.GetCurrentMethod())}")
            If queueItem.Messages(0).isRequestAndAnswerEqual Then
                Message = $"[{Date.Now.ToString}] {Application.InteractionLayer.getResource("951")}"
                MessageStyle = Application.Current.Resources("TextblockStyleSuccess")
            Else
                Message = $"[{Date.Now.ToString}] {Application.InteractionLayer.getResource("952")}"
                MessageStyle = Application.Current.Resources("TextblockStyleError")
            End If
        Catch ex As Exception
            _log.Error($"{Common.Utility.whoIAm(System.Reflection.MethodInfo.GetCurrentMethod())} {ex.Message}{vbCrLf}{ex.StackTrace}")
        End Try
    End Sub

    ''' <summary>
    ''' Same echo check as the clock setter, for the start type.
    ''' </summary>
    Private Sub manageLogOfflineSetStartType(queueItem As QueueItem)
        Try
            _log.Info($"{Common.Utility.whoIAm(System.Reflection.MethodInfo.GetCurrentMethod())}")
            If queueItem.Messages(0).isRequestAndAnswerEqual Then
                Message = $"[{Date.Now.ToString}] {Application.InteractionLayer.getResource("951")}"
                MessageStyle = Application.Current.Resources("TextblockStyleSuccess")
            Else
                Message = $"[{Date.Now.ToString}] {Application.InteractionLayer.getResource("952")}"
                MessageStyle = Application.Current.Resources("TextblockStyleError")
            End If
        Catch ex As Exception
            _log.Error($"{Common.Utility.whoIAm(System.Reflection.MethodInfo.GetCurrentMethod())} {ex.Message}{vbCrLf}{ex.StackTrace}")
        End Try
    End Sub

    ''' <summary>
    ''' Writing the configuration is followed only by disconnect(False). No answer data is read, and
    ''' IsBusy is cleared even if the disconnect throws.
    ''' </summary>
    Private Sub manageLogOfflineWriteConfiguration()
        Try
            Call disconnect(False)
        Catch ex As Exception
            _log.Error($"{Common.Utility.whoIAm(System.Reflection.MethodInfo.GetCurrentMethod())} {ex.Message}{vbCrLf}{ex.StackTrace}")
        Finally
            IsBusy = False
        End Try
    End Sub

    ''' <summary>
    ''' Same echo check as the clock setter, for the daylight saving setting.
    ''' </summary>
    Private Sub manageLogOfflineSetDaylightSavingTime(queueItem As QueueItem)
        Try
            _log.Info($"{Common.Utility.whoIAm(System.Reflection.MethodInfo.GetCurrentMethod())}")
            If queueItem.Messages(0).isRequestAndAnswerEqual Then
                Message = $"[{Date.Now.ToString}] {Application.InteractionLayer.getResource("951")}"
                MessageStyle = Application.Current.Resources("TextblockStyleSuccess")
            Else
                Message = $"[{Date.Now.ToString}] {Application.InteractionLayer.getResource("952")}"
                MessageStyle = Application.Current.Resources("TextblockStyleError")
            End If
        Catch ex As Exception
            _log.Error($"{Common.Utility.whoIAm(System.Reflection.MethodInfo.GetCurrentMethod())} {ex.Message}{vbCrLf}{ex.StackTrace}")
        End Try
    End Sub

    ''' <summary>
    ''' Same echo check as the clock setter, for clock synchronization.
    ''' </summary>
    Private Sub manageLogOfflineSetSyncWithClock(queueItem As QueueItem)
        Try
            _log.Info($"{Common.Utility.whoIAm(System.Reflection.MethodInfo.GetCurrentMethod())}")
            If queueItem.Messages(0).isRequestAndAnswerEqual Then
                Message = $"[{Date.Now.ToString}] {Application.InteractionLayer.getResource("951")}"
                MessageStyle = Application.Current.Resources("TextblockStyleSuccess")
            Else
                Message = $"[{Date.Now.ToString}] {Application.InteractionLayer.getResource("952")}"
                MessageStyle = Application.Current.Resources("TextblockStyleError")
            End If
        Catch ex As Exception
            _log.Error($"{Common.Utility.whoIAm(System.Reflection.MethodInfo.GetCurrentMethod())} {ex.Message}{vbCrLf}{ex.StackTrace}")
        End Try
    End Sub
End Class
