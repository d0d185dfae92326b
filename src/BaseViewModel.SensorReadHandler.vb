' Decodes the answers of a batch of Modbus read-input-register requests into sensor tables and
' their row labels, and writes them into the project's sensor file. Untagged answers are joined
' into one value stream and string-tagged answers into one label stream. Both streams are then cut
' into fixed per-sensor blocks for press, temp, fuel, aux and aux2. When decoding is done, the
' display state is reset for a reload, and the next request of the project chain is queued. The
' busy flag is cleared only when that chain ends.
Imports System.Linq
Imports System.Net.Sockets
Imports System.Runtime.InteropServices.WindowsRuntime
Imports Common
Imports Common.SynergyDevice
Imports log4net
Imports ModbusProtocol.Constants
Imports SynergyXpress.Flash
Imports System.IO
Imports System.IO.File
Imports com.itextpdf.awt.geom
Imports Ionic.Zip
Imports OxyPlot.Wpf
Imports System.Windows
Imports System.Windows.Threading
Imports SynergyXpress.ExternalDB
Imports System.ComponentModel

Partial Public Class BaseViewModel
    Implements INotifyPropertyChanged


    ''' <summary>
    ''' Works only on its own locals and the project's sensor file until the very end, so an
    ''' exception part way leaves both the file and Me.Sensors as they were. The display reset and
    ''' the queueing of the next request still run afterwards.
    ''' </summary>
    Private Sub manageSensRead(queueItem As QueueItem)
        Dim valuesBuffer As Byte() = Nothing
        Dim labelsBuffer As Byte() = Nothing
        Dim values As Integer() = Nothing
        Dim valuesLength As Integer = 0
        Dim labelsLength As Integer = 0
        Dim j As Integer = 0
        Dim k As Integer = 0
        Dim items As Integer = 0
        Dim line1 As String = ""
        Dim line2 As String = ""
        Dim line3 As String = ""
        Dim line4 As String = ""
        Dim iTmp As Integer = 0
        Dim bTmp As Byte() = Nothing
        Dim iTmpEnd As Integer = 0
        Dim iChars As Integer = 0
        Dim loadedSensors As Sensors
        Try
            _log.Info($"{Utility.whoIAm(Reflection.MethodBase.GetCurrentMethod)}")
            ' With no item or no messages, values stays Nothing, the save block below is skipped,
            ' and only the Finally and the chaining run.
            If (Not queueItem Is Nothing AndAlso Not queueItem.Messages Is Nothing AndAlso queueItem.Messages.Count > 0) Then
                For Each mess As ModbusProtocol.Message In queueItem.Messages
                    ' Only answers to function 04 are collected. Answers to any other function,
                    ' and messages without an answer, are ignored.
                    If (Not mess.AnswerP Is Nothing AndAlso mess.AnswerP.ModbusFunction = ModbusProtocol.Constants.MODBUS_FUNCTION._04_READ_INPUT_REGISTERS) Then
                        ' An answer goes to the value stream when it has no tag, and to the label
                        ' stream when its tag is a String. An answer with any other tag type is
                        ' dropped.
                        If (mess.Tag Is Nothing) Then
                            If (valuesBuffer Is Nothing) Then
                                ' The first answer sizes the buffer exactly to its own length.
                                ReDim valuesBuffer(mess.AnswerP.Buffer.Length - 1)
                            Else
                                ' Later answers grow the buffer while keeping earlier bytes, so
                                ' the stream follows the order of queueItem.Messages.
                                ReDim Preserve valuesBuffer(valuesBuffer.Length + mess.AnswerP.Buffer.Length - 1)
                            End If

                            ' valuesLength holds the previous length of valuesBuffer, so each answer is placed
                            ' right after the one before.
                            Array.ConstrainedCopy(mess.AnswerP.Buffer, 0, valuesBuffer, valuesLength, mess.AnswerP.Buffer.Length)

                            valuesLength = valuesBuffer.Length
                        ElseIf (TypeOf mess.Tag Is String) Then

                            ' Labels are joined in the same way, in message order, independent of
                            ' the value stream.
                            If (labelsBuffer Is Nothing) Then
                                ReDim labelsBuffer(mess.AnswerP.Buffer.Length - 1)
                            Else
                                ReDim Preserve labelsBuffer(labelsBuffer.Length + mess.AnswerP.Buffer.Length - 1)
                            End If

                            ' labelsLength plays the same role for labelsBuffer.
                            Array.ConstrainedCopy(mess.AnswerP.Buffer, 0, labelsBuffer, labelsLength, mess.AnswerP.Buffer.Length)

                            labelsLength = labelsBuffer.Length
                        End If
                    End If
                Next

                ' There is one value per 4 bytes, so 2560 bytes give values(0 To 639): 640 values,
                ' five sensors of 128. If no untagged answer arrived, valuesBuffer is still Nothing here.
                ' The exception then goes to the Catch and nothing is saved.
                ReDim values(CInt(valuesBuffer.Length / 4 - 1))
                ' Starting at 1 points j at the high byte of the first 4-byte group.
                j = 1
                ' The bound keeps j + 2 inside the buffer. A last group shorter than 4 bytes is
                ' not read.
                While j <= valuesBuffer.Length - 3
                    ' Each value takes four bytes of valuesBuffer, and only the bytes at offsets 1 and 3
                    ' are used, as high and low byte. For example, bytes 00 12 00 34 give &H12 *
                    ' 256 + &H34 = 4660.
                    values(items) = valuesBuffer(j) * 256 + valuesBuffer(j + 2)

                    items += 1
                    j += 4
                End While
            End If

            ' Both streams are needed. When values came back but no labelled answer did, nothing
            ' is loaded, changed or saved.
            If (Not values Is Nothing AndAlso Not labelsBuffer Is Nothing) Then

                ' Spacing in values between the first entries of consecutive rows of one sensor.
                Dim rowLength As Integer = 32
                Dim oneSensDataLen As Integer = 128

                Dim oneSensLabelLen As Integer = 32

                Dim numColum As Integer
                Dim sensData As Byte() = Nothing

                ' The sensor file lives in the current project folder and is both read and written
                ' back here.
                Dim fileSensors = IO.Path.Combine(_projectFolder, "Sensors.sns")

                ' The file is loaded first so that sensors whose table length is 0 are left as
                ' loaded and are saved back unchanged.
                loadedSensors = New Sensors(_device)
                loadedSensors.load(fileSensors, _user.Culture)
                ' The table length is only compared to zero here. It decides whether this sensor's
                ' labels and rows are taken from the device.
                If (_device.PressSensorTableLenCfg > 0) Then
                    Dim sensor As Sensor = loadedSensors.Press

                    ' The four line variables are shared by all five sensor blocks, so they are
                    ' emptied before each one.
                    line1 = ""
                    line2 = ""
                    line3 = ""
                    line4 = ""

                    ' The label block holds four rows of NameLenCfg two-byte words. For example, a
                    ' NameLenCfg of 8 gives 8 * 2 * 4 = 64 bytes.
                    oneSensDataLen = _device.PressSensorNameLenCfg * 2 * 4

                    ' numColum is the byte length of one label row. With NameLenCfg 8 it is 16,
                    ' giving 8 characters per row.
                    numColum = _device.PressSensorNameLenCfg * 2
                    ReDim sensData(oneSensDataLen - 1)
                    ' The press labels are the first block of labelsBuffer, at offset 0.
                    Array.ConstrainedCopy(labelsBuffer, 0, sensData, 0, oneSensDataLen)
                    ' Only odd bytes are read, the low byte of each word. With numColum 16: i from
                    ' 1 to 15 feeds line1, 17 to 31 line2, 33 to 47 line3, and 49 to 63 line4.
                    For i As Integer = 1 To oneSensDataLen - 1 Step 2
                        If (i < numColum) Then

                            ' &HFF bytes are dropped. Other bytes become characters through Chr,
                            ' which maps bytes above 127 through the current code page.
                            line1 &= If(sensData(i) = &HFF, "", Chr(sensData(i)))
                        Else
                            If (i < numColum * 2) Then
                                line2 &= If(sensData(i) = &HFF, "", Chr(sensData(i)))
                            Else
                                If (i < numColum * 3) Then
                                    line3 &= If(sensData(i) = &HFF, "", Chr(sensData(i)))
                                Else
                                    ' line4 takes every remaining odd byte up to the end of the
                                    ' block.
                                    line4 &= If(sensData(i) = &HFF, "", Chr(sensData(i)))
                                End If
                            End If
                        End If
                    Next
                    ' A label is only overwritten when its line has visible text. A line made only
                    ' of NUL bytes is not whitespace, so it passes this test and sets the label to
                    ' an empty string.
                    If (Not String.IsNullOrWhiteSpace(line1)) Then
                        ' NUL padding is removed first, so Trim can then strip the spaces around
                        ' the text.
                        sensor.RowLabel1 = line1.Replace(Chr(0), "").Trim
                    End If
                    If (Not String.IsNullOrWhiteSpace(line2)) Then
                        sensor.RowLabel2 = line2.Replace(Chr(0), "").Trim
                    End If
                    If (Not String.IsNullOrWhiteSpace(line3)) Then
                        sensor.RowLabel3 = line3.Replace(Chr(0), "").Trim
                    End If
                    If (Not String.IsNullOrWhiteSpace(line4)) Then
                        sensor.RowLabel4 = line4.Replace(Chr(0), "").Trim
                    End If

                    oneSensLabelLen = _device.PressSensorTableLenCfg

                    rowLength = 32
                    ' The rows are reallocated to NumSamples + 1 entries, using the sample count
                    ' of the loaded sensor, and lose their previous contents.
                    ReDim sensor.Row1(sensor.NumSamples)
                    ReDim sensor.Row2(sensor.NumSamples)
                    ReDim sensor.Row3(sensor.NumSamples)
                    ReDim sensor.Row4(sensor.NumSamples)
                    ' Press values start at 0 and its rows start 32 apart. The four rows stay
                    ' separate only while NumSamples is at most 31. A larger count reads into the
                    ' next row.
                    Array.ConstrainedCopy(values, 0, sensor.Row1, 0, sensor.NumSamples + 1)
                    Array.ConstrainedCopy(values, rowLength, sensor.Row2, 0, sensor.NumSamples + 1)
                    Array.ConstrainedCopy(values, rowLength * 2, sensor.Row3, 0, sensor.NumSamples + 1)
                    Array.ConstrainedCopy(values, rowLength * 3, sensor.Row4, 0, sensor.NumSamples + 1)

                    ' This only drops the local reference. The changes stay in loadedSensors.
                    sensor = Nothing
                End If
                ' The temp block repeats the press decoding with the temp configuration and
                ' offsets.
                If (_device.TempSensorTableLenCfg > 0) Then
                    Dim sensor As Sensor = loadedSensors.Temp

                    line1 = ""
                    line2 = ""
                    line3 = ""
                    line4 = ""

                    ' For example, a TempSensorNameLenCfg of 8 again gives a 64-byte label block
                    ' with 16-byte rows.
                    oneSensDataLen = _device.TempSensorNameLenCfg * 2 * 4
                    numColum = _device.TempSensorNameLenCfg * 2
                    ReDim sensData(oneSensDataLen - 1)
                    ' Label blocks lie back to back in labelsBuffer in the order press, temp, fuel, aux,
                    ' aux2, each NameLenCfg * 8 bytes long. The offset adds up every earlier block
                    ' even when that sensor's table length is 0, so it does not depend on which
                    ' sensors are enabled.
                    Array.ConstrainedCopy(labelsBuffer, _device.PressSensorNameLenCfg * 2 * 4, sensData, 0, oneSensDataLen)
                    ' Same odd-byte split into four rows as for press, driven by this sensor's
                    ' numColum.
                    For i As Integer = 1 To oneSensDataLen - 1 Step 2
                        If (i < numColum) Then
                            line1 &= If(sensData(i) = &HFF, "", Chr(sensData(i)))
                        Else
                            If (i < numColum * 2) Then
                                line2 &= If(sensData(i) = &HFF, "", Chr(sensData(i)))
                            Else
                                If (i < numColum * 3) Then
                                    line3 &= If(sensData(i) = &HFF, "", Chr(sensData(i)))
                                Else
                                    line4 &= If(sensData(i) = &HFF, "", Chr(sensData(i)))
                                End If
                            End If
                        End If
                    Next
                    If (Not String.IsNullOrWhiteSpace(line1)) Then
                        sensor.RowLabel1 = line1.Replace(Chr(0), "").Trim
                    End If
                    If (Not String.IsNullOrWhiteSpace(line2)) Then
                        sensor.RowLabel2 = line2.Replace(Chr(0), "").Trim
                    End If
                    If (Not String.IsNullOrWhiteSpace(line3)) Then
                        sensor.RowLabel3 = line3.Replace(Chr(0), "").Trim
                    End If
                    If (Not String.IsNullOrWhiteSpace(line4)) Then
                        sensor.RowLabel4 = line4.Replace(Chr(0), "").Trim
                    End If

                    ' oneSensDataLen is reused here as this sensor's start index in values. Each
                    ' sensor owns 128 values (4 rows of 32), so press starts at 0, temp at 128,
                    ' fuel at 256, aux at 384 and aux2 at 512.
                    oneSensDataLen = 128
                    oneSensLabelLen = _device.TempSensorTableLenCfg

                    rowLength = 32
                    ' Each row again holds NumSamples + 1 entries, sized by the temp sensor's own
                    ' NumSamples.
                    ReDim sensor.Row1(sensor.NumSamples)
                    ReDim sensor.Row2(sensor.NumSamples)
                    ReDim sensor.Row3(sensor.NumSamples)
                    ReDim sensor.Row4(sensor.NumSamples)
                    ' With base 128, the four temp rows start at 128, 160, 192 and 224.
                    Array.ConstrainedCopy(values, oneSensDataLen, sensor.Row1, 0, sensor.NumSamples + 1)
                    Array.ConstrainedCopy(values, oneSensDataLen + rowLength, sensor.Row2, 0, sensor.NumSamples + 1)
                    Array.ConstrainedCopy(values, oneSensDataLen + rowLength * 2, sensor.Row3, 0, sensor.NumSamples + 1)
                    Array.ConstrainedCopy(values, oneSensDataLen + rowLength * 3, sensor.Row4, 0, sensor.NumSamples + 1)

                    sensor = Nothing
                End If
                ' The fuel block, decoded like the two before it.
                If (_device.FuelSensorTableLenCfg > 0) Then
                    Dim sensor As Sensor = loadedSensors.Fuel

                    line1 = ""
                    line2 = ""
                    line3 = ""
                    line4 = ""
                    oneSensDataLen = _device.FuelSensorNameLenCfg * 2 * 4
                    numColum = _device.FuelSensorNameLenCfg * 2
                    ReDim sensData(oneSensDataLen - 1)
                    ' The fuel labels follow the press and temp blocks. When every NameLenCfg is
                    ' 8, this offset is 64 + 64 = 128.
                    Array.ConstrainedCopy(labelsBuffer, _device.PressSensorNameLenCfg * 2 * 4 + _device.TempSensorNameLenCfg * 2 * 4, sensData, 0, oneSensDataLen)
                    For i As Integer = 1 To oneSensDataLen - 1 Step 2
                        If (i < numColum) Then
                            line1 &= If(sensData(i) = &HFF, "", Chr(sensData(i)))
                        Else
                            If (i < numColum * 2) Then
                                line2 &= If(sensData(i) = &HFF, "", Chr(sensData(i)))
                            Else
                                If (i < numColum * 3) Then
                                    line3 &= If(sensData(i) = &HFF, "", Chr(sensData(i)))
                                Else
                                    line4 &= If(sensData(i) = &HFF, "", Chr(sensData(i)))
                                End If
                            End If
                        End If
                    Next
                    If (Not String.IsNullOrWhiteSpace(line1)) Then
                        sensor.RowLabel1 = line1.Replace(Chr(0), "").Trim
                    End If
                    If (Not String.IsNullOrWhiteSpace(line2)) Then
                        sensor.RowLabel2 = line2.Replace(Chr(0), "").Trim
                    End If
                    If (Not String.IsNullOrWhiteSpace(line3)) Then
                        sensor.RowLabel3 = line3.Replace(Chr(0), "").Trim
                    End If
                    If (Not String.IsNullOrWhiteSpace(line4)) Then
                        sensor.RowLabel4 = line4.Replace(Chr(0), "").Trim
                    End If

                    ' The fuel values begin at 256, so its rows start at 256, 288, 320 and 352.
                    oneSensDataLen = 256
                    oneSensLabelLen = _device.FuelSensorTableLenCfg

                    rowLength = 32
                    ReDim sensor.Row1(sensor.NumSamples)
                    ReDim sensor.Row2(sensor.NumSamples)
                    ReDim sensor.Row3(sensor.NumSamples)
                    ReDim sensor.Row4(sensor.NumSamples)
                    Array.ConstrainedCopy(values, oneSensDataLen, sensor.Row1, 0, sensor.NumSamples + 1)
                    Array.ConstrainedCopy(values, oneSensDataLen + rowLength, sensor.Row2, 0, sensor.NumSamples + 1)
                    Array.ConstrainedCopy(values, oneSensDataLen + rowLength * 2, sensor.Row3, 0, sensor.NumSamples + 1)
                    Array.ConstrainedCopy(values, oneSensDataLen + rowLength * 3, sensor.Row4, 0, sensor.NumSamples + 1)

                    sensor = Nothing
                End If
                ' The aux block, decoded like the others.
                If (_device.AuxSensorTableLenCfg > 0) Then
                    Dim sensor As Sensor = loadedSensors.AUX

                    line1 = ""
                    line2 = ""
                    line3 = ""
                    line4 = ""
                    oneSensDataLen = _device.AuxSensorNameLenCfg * 2 * 4
                    numColum = _device.AuxSensorNameLenCfg * 2
                    ReDim sensData(oneSensDataLen - 1)
                    ' The aux labels follow three blocks. With all NameLenCfg at 8, this offset is
                    ' 192.
                    Array.ConstrainedCopy(labelsBuffer, _device.PressSensorNameLenCfg * 2 * 4 + _device.TempSensorNameLenCfg * 2 * 4 + _device.FuelSensorNameLenCfg * 2 * 4, sensData, 0, oneSensDataLen)
                    For i As Integer = 1 To oneSensDataLen - 1 Step 2
                        If (i < numColum) Then
                            line1 &= If(sensData(i) = &HFF, "", Chr(sensData(i)))
                        Else
                            If (i < numColum * 2) Then
                                line2 &= If(sensData(i) = &HFF, "", Chr(sensData(i)))
                            Else
                                If (i < numColum * 3) Then
                                    line3 &= If(sensData(i) = &HFF, "", Chr(sensData(i)))
                                Else
                                    line4 &= If(sensData(i) = &HFF, "", Chr(sensData(i)))
                                End If
                            End If
                        End If
                    Next
                    If (Not String.IsNullOrWhiteSpace(line1)) Then
                        sensor.RowLabel1 = line1.Replace(Chr(0), "").Trim
                    End If
                    If (Not String.IsNullOrWhiteSpace(line2)) Then
                        sensor.RowLabel2 = line2.Replace(Chr(0), "").Trim
                    End If
                    If (Not String.IsNullOrWhiteSpace(line3)) Then
                        sensor.RowLabel3 = line3.Replace(Chr(0), "").Trim
                    End If
                    If (Not String.IsNullOrWhiteSpace(line4)) Then
                        sensor.RowLabel4 = line4.Replace(Chr(0), "").Trim
                    End If

                    ' The aux rows start at 384, 416, 448 and 480.
                    oneSensDataLen = 384
                    oneSensLabelLen = _device.AuxSensorTableLenCfg

                    rowLength = 32
                    ReDim sensor.Row1(sensor.NumSamples)
                    ReDim sensor.Row2(sensor.NumSamples)
                    ReDim sensor.Row3(sensor.NumSamples)
                    ReDim sensor.Row4(sensor.NumSamples)
                    Array.ConstrainedCopy(values, oneSensDataLen, sensor.Row1, 0, sensor.NumSamples + 1)
                    Array.ConstrainedCopy(values, oneSensDataLen + rowLength, sensor.Row2, 0, sensor.NumSamples + 1)
                    Array.ConstrainedCopy(values, oneSensDataLen + rowLength * 2, sensor.Row3, 0, sensor.NumSamples + 1)
                    Array.ConstrainedCopy(values, oneSensDataLen + rowLength * 3, sensor.Row4, 0, sensor.NumSamples + 1)

                    sensor = Nothing
                End If 'AUX2
                ' The aux2 block is the last block in both streams.
                If (_device.Aux2SensorTableLenCfg > 0) Then
                    Dim sensor As Sensor = loadedSensors.AUX2

                    line1 = ""
                    line2 = ""
                    line3 = ""
                    line4 = ""
                    oneSensDataLen = _device.Aux2SensorNameLenCfg * 2 * 4
                    numColum = _device.Aux2SensorNameLenCfg * 2
                    ReDim sensData(oneSensDataLen - 1)
                    ' The aux2 labels follow four blocks. With all NameLenCfg at 8, this offset is
                    ' 256, so labelsBuffer needs at least 320 bytes.
                    Array.ConstrainedCopy(labelsBuffer, _device.PressSensorNameLenCfg * 2 * 4 + _device.TempSensorNameLenCfg * 2 * 4 + _device.FuelSensorNameLenCfg * 2 * 4 + _device.AuxSensorNameLenCfg * 2 * 4, sensData, 0, oneSensDataLen)
                    For i As Integer = 1 To oneSensDataLen - 1 Step 2
                        If (i < numColum) Then
                            line1 &= If(sensData(i) = &HFF, "", Chr(sensData(i)))
                        Else
                            If (i < numColum * 2) Then
                                line2 &= If(sensData(i) = &HFF, "", Chr(sensData(i)))
                            Else
                                If (i < numColum * 3) Then
                                    line3 &= If(sensData(i) = &HFF, "", Chr(sensData(i)))
                                Else
                                    line4 &= If(sensData(i) = &HFF, "", Chr(sensData(i)))
                                End If
                            End If
                        End If
                    Next
                    If (Not String.IsNullOrWhiteSpace(line1)) Then
                        sensor.RowLabel1 = line1.Replace(Chr(0), "").Trim
                    End If
                    If (Not String.IsNullOrWhiteSpace(line2)) Then
                        sensor.RowLabel2 = line2.Replace(Chr(0), "").Trim
                    End If
                    If (Not String.IsNullOrWhiteSpace(line3)) Then
                        sensor.RowLabel3 = line3.Replace(Chr(0), "").Trim
                    End If
                    If (Not String.IsNullOrWhiteSpace(line4)) Then
                        sensor.RowLabel4 = line4.Replace(Chr(0), "").Trim
                    End If

                    ' The last aux2 row reads up to index 512 + 96 + NumSamples. With NumSamples
                    ' 31 that is 639, the last of 640 values. A shorter value stream makes
                    ' ConstrainedCopy throw, and the Catch then skips the save.
                    oneSensDataLen = 512
                    oneSensLabelLen = _device.Aux2SensorTableLenCfg

                    rowLength = 32
                    ReDim sensor.Row1(sensor.NumSamples)
                    ReDim sensor.Row2(sensor.NumSamples)
                    ReDim sensor.Row3(sensor.NumSamples)
                    ReDim sensor.Row4(sensor.NumSamples)
                    Array.ConstrainedCopy(values, oneSensDataLen, sensor.Row1, 0, sensor.NumSamples + 1)
                    Array.ConstrainedCopy(values, oneSensDataLen + rowLength, sensor.Row2, 0, sensor.NumSamples + 1)
                    Array.ConstrainedCopy(values, oneSensDataLen + rowLength * 2, sensor.Row3, 0, sensor.NumSamples + 1)
                    Array.ConstrainedCopy(values, oneSensDataLen + rowLength * 3, sensor.Row4, 0, sensor.NumSamples + 1)

                    sensor = Nothing
                End If

                ' The save runs only after all enabled sensors decoded without error, so the file
                ' never holds a partly updated set.
                loadedSensors.save(fileSensors)
                ' The decoded set replaces the view model's sensors only after it has been saved.
                Me.Sensors = loadedSensors
            End If

        Catch ex As Exception
            ' j and items are logged to show how far the value decoding got before the failure.
            _log.Error($"{Utility.whoIAm(Reflection.MethodBase.GetCurrentMethod)} {ex.Message}{vbCrLf}{ex.StackTrace} {j.ToString} {items.ToString}")
        Finally
            ' This runs on success and on failure alike. It empties the generated HTML views and
            ' makes the browser visible again.
            SensorPressHtmlString = String.Empty
            SensorTempHtmlString = String.Empty
            SensorFuelHtmlString = String.Empty
            SensorAuxsHtmlString = String.Empty
            SensorAux2HtmlString = String.Empty
            ThermProtectionHtmlString = String.Empty
            BrowserVisibility = Visibility.Visible
            ' Flags that the charts must be rebuilt from the current sensor data.
            _reloadChartRequested = True
        End Try
        Try
            ' Requests are chained. Each handled item names the type of the one after it, and
            ' UNKNOWN ends the chain. A Nothing queueItem throws here and is caught below.
            If (Not queueItem.NextItem = QueueItem.ITEM_TYPE.UNKNOWN) Then
                Dim qItem As New QueueItem(queueItem.NextItem)
                ' The new item learns its own successor now, so the chain keeps going after it has
                ' been handled.
                qItem.NextItem = queueItem.ProjectItems.getNextItem(qItem.Type())
                ' The same ProjectItems object is passed down the chain, so every later item looks
                ' up its successor in it.
                qItem.ProjectItems = queueItem.ProjectItems
                ' Only one follow-up item is queued per call, so the requests run one after
                ' another.
                _requestQueue.enqueue(qItem)
            End If
        Catch ex As Exception
            _log.Error($"{Utility.whoIAm(Reflection.MethodBase.GetCurrentMethod)} {ex.Message}{vbCrLf}{ex.StackTrace} {j.ToString} {items.ToString}")
        Finally
            ' IsBusy is cleared only when the chain has ended or there was no item at all. While a
            ' next item is queued, the busy state carries over to it.
            If (queueItem Is Nothing OrElse queueItem.NextItem = QueueItem.ITEM_TYPE.UNKNOWN) Then
                IsBusy = False
            End If
        End Try
    End Sub


End Class
