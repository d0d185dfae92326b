' Turns queued device replies into results the view shows, one handler per kind of request, each
' taking a QueueItem whose Messages hold the exchanged Modbus frames. The offline-log handler
' decodes answer frames into a DataTable, publishes it as DataLog and can export it to a file. The
' logo handler rebuilds a 128x80 monochrome bitmap from register bytes, saves it as Logo.bmp and
' shows it. The logo and model handlers chain work by enqueueing the next QueueItem. IsBusy is
' cleared in Finally by the final step of a chain, or by a handler that does not chain.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Reflection
Imports System.Web.Script.Serialization
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports Common
Imports log4net
Imports Microsoft.Win32

Partial Public Class BaseViewModel
    Implements INotifyPropertyChanged

#Region "Manage message"
    ''' <summary>
    ''' Each answer frame becomes one table row with one column per offline measure, in IndiceMisura
    ''' order. An empty MeasuresOffline makes sortedMeasures(0) throw; the exception is only logged,
    ''' and IsBusy is still cleared.
    ''' </summary>
    Private Sub manageLogOfflineReadingBuiltInMemory(item As QueueItem)
        Dim data() As Byte
        Dim index As Integer

        Dim mask1Shift As Short
        Dim mask2Shift As Short
        Dim result As Double
        Dim logDevice As Device = Nothing

        Dim val As Double
        Dim fileDialog As SaveFileDialog
        Try
            _log.Info($"{Utility.whoIAm(MethodBase.GetCurrentMethod())}")

            Dim idDispositivo As Long

            If item IsNot Nothing AndAlso item.Messages IsNot Nothing AndAlso item.Messages.Count > 0 Then
                Dim dsTable As DataTable
                Dim myNewDataSet As New DataSet

                Dim j As Integer

                Dim rowValues() As Object
                Dim messageIndex As Integer

                Dim answerMessage As ModbusProtocol.Message = Nothing
                Dim sortedMeasures As List(Of MeasureOffline) = Nothing
                Dim column As DataColumn
                Dim timeData As DateTime = Date.MaxValue
                Dim abort As Boolean = False
                Dim warning As Boolean = False

                dsTable = New DataTable("DataLogTable")
                sortedMeasures = item.MeasuresOffline.OrderBy(Function(k) k.IndiceMisura).ToList()
                idDispositivo = sortedMeasures(0).IdDispositivo

                ' Only odd positions are read, so the frames at even positions (0, 2, ...) are
                ' skipped and each row comes from the frame after them.
                For messageIndex = 1 To item.Messages.Count - 1 Step 2
                    answerMessage = item.Messages(messageIndex)
                    index = 0

                    abort = False
                    ReDim rowValues(sortedMeasures.Count - 1)
                    With answerMessage.AnswerP
                        For j = 0 To sortedMeasures.Count - 1
                            ReDim data(sortedMeasures(j).Lunghezza * 2 - 1)
                            Array.ConstrainedCopy(.Buffer, index, data, 0, sortedMeasures(j).Lunghezza * 2)
                            result = ModbusProtocol.ProtocolModbus.getData(data, sortedMeasures(j).Lunghezza * 2, answerMessage.AnswerP.ModbusProtocol, sortedMeasures(j).Formato)

                            ' A measure with a Mask does not advance the offset, so the next
                            ' measure decodes the same bytes again. This lets several masked
                            ' fields share one register.
                            If String.IsNullOrEmpty(sortedMeasures(j).Mask) Then
                                index = index + (sortedMeasures(j).Lunghezza * 2)
                            Else
                                index = index + 0
                            End If

                            ' Mask holds two comma-separated shifts, e.g. "3,5" gives mask1Shift 3
                            ' and mask2Shift 5. Either way the value is divided by Scala, e.g. raw
                            ' 1234 with Scala 10 gives 123.4, and a Precisione of "1" then rounds
                            ' to one decimal.
                            If sortedMeasures(j).Mask <> String.Empty Then
                                mask1Shift = Short.Parse(sortedMeasures(j).Mask.Split(",")(0))
                                mask2Shift = Short.Parse(sortedMeasures(j).Mask.Split(",")(1))

                                val = ModbusProtocol.Utility.applyMask(result, mask1Shift, mask2Shift)
                                result = (val / sortedMeasures(j).Scala)
                            Else
                                val = result
                                result = (val / sortedMeasures(j).Scala)
                            End If

                            If sortedMeasures(j).Precisione IsNot Nothing Then
                                result = Math.Round(result, Integer.Parse(sortedMeasures(j).Precisione))
                            End If

                            ' Columns are built once, on the first measure of the first answer, in
                            ' the same sorted order used to fill rowValues, so each row value
                            ' lands in its matching column.
                            If messageIndex = 1 And j = 0 Then
                                For Each measureLoop In sortedMeasures
                                    column = New DataColumn
                                    column.ExtendedProperties.Add("idMisura", measureLoop.IdMisura)
                                    column.ColumnName = measureLoop.Descrizione
                                    dsTable.Columns.Add(column)
                                Next
                            End If

                            ' The measure with IndiceMisura 1 holds seconds counted from 1 January
                            ' 1990, so a raw value of 86400 becomes 2 January 1990. timeData
                            ' starts at Date.MaxValue, so the first row always passes. A later row
                            ' is dropped, and the warning set, when its time is at least one
                            ' minute after the previous kept row. Exit For then stops reading that
                            ' frame, and timeData keeps its old value.
                            If sortedMeasures(j).IndiceMisura = 1 Then
                                rowValues(j) = New DateTime(1990, 1, 1, 0, 0, 0).AddSeconds(result)
                                If DateDiff(DateInterval.Minute, CDate(rowValues(j)), timeData) < 0 Then
                                    abort = True
                                    warning = True
                                    Exit For
                                End If
                                timeData = CDate(rowValues(j))
                            Else
                                If sortedMeasures(j).IdMisuraEnumeratore IsNot Nothing Then
                                    rowValues(j) = Application.InteractionLayer.getEnumeratorDescription(sortedMeasures(j).IdMisuraEnumeratore, result)
                                Else
                                    rowValues(j) = result
                                End If
                            End If
                        Next
                    End With

                    If Not abort Then dsTable.Rows.Add(rowValues)
                Next
                ' The warning text gets the first column of the last kept row, or an empty string
                ' when no row was kept.
                If warning Then MessageBox.Show(String.Format(Application.InteractionLayer.getResource("20092"), If(dsTable.Rows.Count > 0, dsTable.Rows(dsTable.Rows.Count - 1)(0), "")), Application.InteractionLayer.ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)

                myNewDataSet.Tables.Add(dsTable)
                ' Publishing the view and switching to tab 1 happens for every action type, before
                ' any export dialog opens.
                DataLog = myNewDataSet.Tables("DataLogTable").DefaultView
                DataLogSelectedTabIndex = 1
                Application.InteractionLayer.DataLog = DataLog

                logDevice = Model.selectDispositivoByIdDispositivo(idDispositivo)

                ' Each export proposes the device description plus a 14-digit local timestamp as
                ' the file name, and remembers the chosen folder for next time. The exports pass
                ' _measuresOffline and _device rather than the values carried by item.
                If item.ActionType = QueueItem.ACTION_TYPE.DOWNLOAD_TXT Then

                    fileDialog = New SaveFileDialog
                    fileDialog.InitialDirectory = UserDefaultSaveFolder
                    fileDialog.FileName = $"{logDevice.Descrizione}_{String.Format("{0:yyyyMMddHHmmss}", DateTime.Now)}.txt"
                    fileDialog.DefaultExt = ".txt" ' Required file extension
                    fileDialog.Filter = "Text documents (*.txt)|*.txt" ' Optional file extensions
                    If fileDialog.ShowDialog() Then
                        UserDefaultSaveFolder = Path.GetDirectoryName(fileDialog.FileName)
                        Call Downloader.downloadLogOfflineTxt(_measuresOffline, dsTable, fileDialog.FileName)
                    End If
                ElseIf item.ActionType = QueueItem.ACTION_TYPE.DOWNLOAD_XLS Then
                    fileDialog = New SaveFileDialog
                    fileDialog.InitialDirectory = UserDefaultSaveFolder
                    fileDialog.FileName = $"{logDevice.Descrizione}_{String.Format("{0:yyyyMMddHHmmss}", DateTime.Now)}.xlsx"
                    fileDialog.DefaultExt = ".xlsx" ' Required file extension
                    fileDialog.Filter = "Excel files (*.xlsx)|*.xlsx" ' Optional file extensions
                    If fileDialog.ShowDialog() Then
                        UserDefaultSaveFolder = Path.GetDirectoryName(fileDialog.FileName)
                        Call Downloader.downloadLogOfflineBuiltInMemXls(_device.IdDispositivo, _measuresOffline, dsTable, fileDialog.FileName)
                    End If
                ElseIf item.ActionType = QueueItem.ACTION_TYPE.DOWNLOAD_TXT_XLS Then
                    fileDialog = New SaveFileDialog
                    fileDialog.InitialDirectory = UserDefaultSaveFolder
                    fileDialog.FileName = $"{logDevice.Descrizione}_{String.Format("{0:yyyyMMddHHmmss}", DateTime.Now)}"
                    fileDialog.DefaultExt = ".txt" ' Required file extension
                    fileDialog.Filter = "Export files (*.txt,*.xls)|*.txt;*.xls" ' Optional file extensions
                    If fileDialog.ShowDialog() Then
                        UserDefaultSaveFolder = Path.GetDirectoryName(fileDialog.FileName)
                        ' For the combined action, the chosen extension decides the writer: any
                        ' extension that contains "txt" goes to the text writer, and every other
                        ' extension goes to the spreadsheet writer.
                        If Path.GetExtension(fileDialog.FileName).Contains("txt") Then
                            Call Downloader.downloadLogOfflineTxt(_measuresOffline, dsTable, fileDialog.FileName)
                        Else
                            Call Downloader.downloadLogOfflineBuiltInMemXls(_device.IdDispositivo, _measuresOffline, dsTable, fileDialog.FileName)
                        End If
                    End If
                End If

            End If
        Catch ex As Exception
            _log.Error($"{Utility.whoIAm(MethodBase.GetCurrentMethod())} {ex.Message}{vbCrLf}{ex.StackTrace}")
        Finally
            IsBusy = False
        End Try
    End Sub
    ''' <summary>
    ''' Builds the logo from every READ_INPUT_REGISTERS answer, concatenated in queue order, and
    ''' then enqueues the next project item whether or not decoding succeeded.
    ''' </summary>
    Private Sub manageLogoRead(item As QueueItem)
        Dim elabMessage As Byte() = Nothing
        Dim elabMessageIndex As Integer = 0
        Dim messageData() As Byte = Nothing
        Dim index As Integer = 0

        Dim dataFile As String = Nothing
        Dim x As Integer = 0
        Dim binary As String = Nothing
        Dim encoder As New BmpBitmapEncoder
        Dim rect As Int32Rect = Nothing
        Dim wbmp As WriteableBitmap
        Dim bytesPerPixel As Integer
        Dim stride As Integer
        Dim pixelArray() As Byte
        Dim bandTopRow As Integer = 0
        Dim j As Integer = 0
        Dim width As Integer = 0
        Dim height As Integer = 0
        Try
            _log.Info($"{Utility.whoIAm(MethodBase.GetCurrentMethod())}")


            If item IsNot Nothing AndAlso item.Messages IsNot Nothing AndAlso item.Messages.Count > 0 Then
                For Each msg In item.Messages
                    If msg.AnswerP IsNot Nothing Then
                        If msg.AnswerP.ModbusFunction = ModbusProtocol.Constants.MODBUS_FUNCTION.READ_INPUT_REGISTERS Then
                            If elabMessage Is Nothing Then
                                elabMessageIndex = 0
                                ReDim elabMessage(msg.AnswerP.Buffer.Length - 1)
                            Else
                                elabMessageIndex = elabMessage.Length
                                ReDim Preserve elabMessage(elabMessage.Length + msg.AnswerP.Buffer.Length - 1)
                            End If
                            Array.ConstrainedCopy(msg.AnswerP.Buffer, 0, elabMessage, elabMessageIndex, msg.AnswerP.Buffer.Length)
                        End If
                    End If
                Next
                ' Only the second byte of each pair is kept, e.g. buffer 00 A5 00 3C gives A5 3C.
                ' If no answer matched, elabMessage is still Nothing here, and the exception is
                ' logged by the outer Catch.
                index = 0
                ReDim messageData(elabMessage.Length / 2 - 1)
                For j = 1 To elabMessage.Length - 1 Step 2
                    messageData(index) = elabMessage(j)
                    index = index + 1
                Next
            End If
            If messageData IsNot Nothing Then
                ' The void.bmp placeholder is shown before Logo.bmp is rewritten and loaded again.
                ImageLogoSource = loadSourceImage(Path.Combine(_projectMainFolder, "void.bmp"))

                dataFile = Path.Combine(_projectFolder, "Logo.bmp")

                width = 128
                height = 80

                wbmp = New WriteableBitmap(width, height, 96, 96, PixelFormats.BlackWhite, BitmapPalettes.BlackAndWhite)
                rect = New Int32Rect(0, 0, wbmp.Width, wbmp.Height)
                ' bytesPerPixel is (1 + 7) / 8 = 1, so stride is 128 bytes per row while a 1-bit row needs
                ' only 16. Only the first 16 bytes of each row are filled.
                bytesPerPixel = (wbmp.Format.BitsPerPixel + 7) / 8
                stride = wbmp.PixelWidth * bytesPerPixel
                ReDim pixelArray(stride * wbmp.PixelHeight - 1)

                'Image(W x H) = 128,80
                Dim pixelMatrix(height - 1, width - 1) As String
                bandTopRow = 0
                ' Each data byte is one vertical strip of 8 pixels in column j Mod 128. After 128
                ' bytes the band moves 8 rows down, so 10 bands (1280 bytes) fill the 80 rows.
                ' More bytes than that overflow pixelMatrix, and the exception is caught and
                ' logged.
                For j = 0 To messageData.Length - 1

                    x = j Mod wbmp.Width
                    binary = Convert.ToString(messageData(j), 2).PadLeft(8, "0")
                    Dim charArray = binary.ToArray()
                    ' After reversing, bit 0 (least significant) becomes the top pixel of the
                    ' band. For example 0x01 gives "10000000", which sets only the top row.
                    Array.Reverse(charArray)
                    binary = New String(charArray)

                    'Byte to bit process
                    For index = 0 To 7
                        pixelMatrix(index + bandTopRow, x) = binary(index)
                    Next

                    If x = 127 Then bandTopRow = bandTopRow + 8


                Next

                Dim elabByte As String = String.Empty
                Dim row As Integer = 0
                Dim column As Integer = 0
                index = 0
                ' Packs the matrix row by row, 8 pixels per byte with the leftmost pixel as the
                ' most significant bit. Each pixel is inverted, so a set bit becomes 0, which is
                ' black in BlackWhite. Cells never written are Nothing, which does not equal "0",
                ' so they become 0 as well.
                For j = 0 To width * height - 1
                    elabByte += If(pixelMatrix(row, column) = "0", "1", "0")

                    If elabByte.Length = 8 Then
                        ' Math.Floor(j / width) is the current row. index counts packed bytes
                        ' within that row and resets at each row end, so each row fills bytes 0 to
                        ' 15 of its stride.
                        pixelArray(Math.Floor(j / width) * stride + index) = Convert.ToInt32(elabByte, 2)
                        index += 1
                        elabByte = String.Empty
                    End If

                    If (j + 1) Mod width = 0 Then
                        row += 1
                        column = 0
                        index = 0
                    Else
                        column += 1
                    End If

                Next
                wbmp.WritePixels(rect, pixelArray, stride, 0)
                encoder.Frames.Add(BitmapFrame.Create(wbmp))

                Using fs As New FileStream(dataFile, FileMode.OpenOrCreate)
                    encoder.Save(fs)
                End Using

                ImageLogoSource = loadSourceImage(dataFile)

            End If
        Catch ex As Exception
            _log.Error($"{Utility.whoIAm(MethodBase.GetCurrentMethod())} {ex.Message}{vbCrLf}{ex.StackTrace} {j.ToString} {index.ToString}")
        End Try
        ' Chaining runs in its own Try so that a failed decode still lets the queue continue.
        ' While a next item is enqueued IsBusy stays set, and the last item in the chain clears
        ' it.
        Try
            If item.NextItem <> QueueItem.ITEM_TYPE.UNKNOWN Then
                Dim nextQueueItem = New QueueItem(item.NextItem)
                nextQueueItem.NextItem = item.ProjectItems.getNextItem(nextQueueItem.Type)
                nextQueueItem.ProjectItems = item.ProjectItems
                _requestQueue.enqueue(nextQueueItem)
            End If
        Catch ex As Exception
            _log.Error($"{Utility.whoIAm(MethodBase.GetCurrentMethod())} {ex.Message}{vbCrLf}{ex.StackTrace} {j.ToString} {index.ToString}")
        Finally
            If item Is Nothing OrElse item.NextItem = QueueItem.ITEM_TYPE.UNKNOWN Then
                IsBusy = False
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Nothing is decoded here. The handler only enqueues the next project item, giving it the file
    ''' name that ProjectItems resolves from _projectFolder for that item's type.
    ''' </summary>
    Private Sub manageLogoWrite(item As QueueItem)
        Try
            _log.Info($"{Utility.whoIAm(MethodBase.GetCurrentMethod())}")

            If item.NextItem <> QueueItem.ITEM_TYPE.UNKNOWN Then
                Dim nextQueueItem = New QueueItem(item.NextItem)
                nextQueueItem.NextItem = item.ProjectItems.getNextItem(nextQueueItem.Type)
                nextQueueItem.ProjectItems = item.ProjectItems
                nextQueueItem.FileName = item.ProjectItems.getFileName(_projectFolder, nextQueueItem.Type)
                _requestQueue.enqueue(nextQueueItem)
            End If
        Catch ex As Exception
            _log.Error($"{Utility.whoIAm(MethodBase.GetCurrentMethod())} {ex.Message}{vbCrLf}{ex.StackTrace}")
        Finally
            If item.NextItem = QueueItem.ITEM_TYPE.UNKNOWN Then
                IsBusy = False
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Progress update only: mirrors the item's TaskPercentage into IsBusyValue, and does not log
    ''' dummy items.
    ''' </summary>
    Private Sub manageMessageReceived(item As QueueItem)
        Try
            If item.ActionType <> QueueItem.ACTION_TYPE.DUMMY Then _log.Info($"{Utility.whoIAm(MethodBase.GetCurrentMethod())}")
            If item IsNot Nothing Then IsBusyValue = item.TaskPercentage
        Catch ex As Exception
            _log.Error($"{Utility.whoIAm(MethodBase.GetCurrentMethod())} {ex.Message}{vbCrLf}{ex.StackTrace}")
        End Try
    End Sub
    ''' <summary>
    ''' Marks the device recognized only when getIdModello returns a model id. DeviceModelRead is
    ''' overwritten only when a reset was requested, and that request is cleared on every call.
    ''' </summary>
    Private Sub manageModelRead(item As QueueItem)
        Dim idModel As Long? = Nothing
        Dim serialNumber As Long = 0

        Try
            _log.Info($"{Utility.whoIAm(MethodBase.GetCurrentMethod())}")
            _CheckDeviceStatus = CHECK_DEVICE_STATUS.CHECK_DEVICE_START

            Device.IsDeviceRecognized = False
            idModel = getIdModello(item.Messages)
            If idModel IsNot Nothing Then Device.IsDeviceRecognized = True


            If Device.IsResetDeviceModel Then DeviceModelRead = idModel
            Device.IsResetDeviceModel = False

            ' The serial number is the second message's Value times its ScaleFactor. If that
            ' product does not parse as a Long, TryParse leaves serialNumber at 0, and 0 is
            ' stored.
            If item.Measure IsNot Nothing AndAlso item.Messages.Count > 1 AndAlso item.Messages(1).Value IsNot Nothing Then
                Long.TryParse(item.Messages(1).Value * item.Messages(1).ScaleFactor, serialNumber)
                Device.NumeroSeriale = serialNumber
            End If

        Catch ex As Exception
            _log.Error($"{Utility.whoIAm(MethodBase.GetCurrentMethod())} {ex.Message}{vbCrLf}{ex.StackTrace}")
        Finally
            IsBusy = False
            NotShowErrorMessageOnModelRead = False
            _CheckDeviceStatus = CHECK_DEVICE_STATUS.CHECK_DEVICE_COMPLETE
            ' After a model check the channel is closed unless _avoidADisconnectAfterModelRead was
            ' set. That flag is cleared here, so it only spares the next model read.
            If Not _avoidADisconnectAfterModelRead Then
                _channelClass.ConnectionClosedReason = ChannelClass.CONNECTION_CLOSED_REASON.CLOSED_AFTER_DEVICE_CHECK_CONNECTION
                _channelClass.closeConnection(False)
            End If
            _avoidADisconnectAfterModelRead = False
        End Try
    End Sub
    ''' <summary>
    ''' Ids below 1000 are measure pages built by buildPage or rebuildPage. Higher ids are indicator
    ''' pages, always rebuilt from the device's indicator page. A response is applied only when it
    ''' matches the currently selected menu.
    ''' </summary>
    Private Sub managePageLoadMenu(item As QueueItem)
        Dim functions As String = String.Empty

        Dim start As DateTime
        Try
            _log.Info($"{Utility.whoIAm(MethodBase.GetCurrentMethod())}")

            If item.IdMenuMeasure < 1000 Then

                If _menuMeasuresSelected.IdMenuMeasure = item.IdMenuMeasure Then
                    ' A new page first reloads page.html and then polls _browserLoadCompleted
                    ' without sleeping. The loop does not set that flag itself, so something else
                    ' must set it. DateDiff counts second boundaries, so the wait ends after
                    ' roughly 2 to 3 seconds, and the page is built even if loading never
                    ' completed.
                    If _isNew Then
                        _log.Info($"{Utility.whoIAm(MethodBase.GetCurrentMethod())} New page to load with id: {item.IdMenuMeasure}")
                        _isNew = False
                        _browserLoadCompleted = False
                        HtmlString = "page.html"
                        start = Now()

                        While Not _browserLoadCompleted
                            If DateDiff(DateInterval.Second, start, Now) > 2 Then
                                _log.Error($"{Utility.whoIAm(MethodBase.GetCurrentMethod())} Browser takes more than 2 sec to loading")
                                Exit While
                            End If
                        End While
                        functions = buildPage(item.Messages)
                    Else
                        functions = rebuildPage(item.Messages)
                    End If
                End If
            Else
                If _menuMeasuresSelected.IdMenuMeasure = item.IdMenuMeasure Then
                    If _isNew Then
                        _log.Info($"{Utility.whoIAm(MethodBase.GetCurrentMethod())} New page to load with id: {item.IdMenuMeasure}")
                        _isNew = False
                        _browserLoadCompleted = False
                        HtmlString = "page.html"
                        start = Now()

                        While Not _browserLoadCompleted
                            If DateDiff(DateInterval.Second, start, Now) > 2 Then
                                _log.Error($"{Utility.whoIAm(MethodBase.GetCurrentMethod())} Browser takes more than 2 sec to loading")
                                Exit While
                            End If
                        End While
                        functions = buildPageIndicators(item.Messages, Model.selectPaginaIndicatori(_device.IdDispositivo, item.IdPageIndicators))
                    Else
                        functions = buildPageIndicators(item.Messages, Model.selectPaginaIndicatori(_device.IdDispositivo, item.IdPageIndicators))
                    End If
                End If
            End If
            ' An empty result, including a response for a menu that is no longer selected, marks
            ' the page as new and reloads page.html, so the next response rebuilds it from
            ' scratch.
            If functions = String.Empty Then
                _isNew = True
                HtmlString = "page.html"
            Else
                JavascriptFunctions = functions
            End If
        Catch ex As Exception
            _log.Error($"{Utility.whoIAm(MethodBase.GetCurrentMethod())} {ex.Message}{vbCrLf}{ex.StackTrace}")
        Finally
            ' The menu is re-enabled and the browser shown even when building the page failed.
            IsBusy = False
            IsClickableMenuMeasures = True
            BrowserVisibility = Windows.Visibility.Visible
        End Try
    End Sub
#End Region

End Class
