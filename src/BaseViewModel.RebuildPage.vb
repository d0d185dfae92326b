' Turns a list of Modbus protocol messages into one page-definition string for the view. Each
' usable message becomes a segment that names a rebuild command, with its fields joined by "@",
' and the segments are joined by "§". The message's DefaultIndicator letter picks the command: a
' label, or a circular, half-circular, horizontal bar, central-zero or capacitive/inductive gauge.
' Gauge scales come from the full-scale value or from the unit of measure through getMax and
' getMin. Any exception discards the whole string and logs the error, so callers get either a
' complete page or an empty one.
Imports System.ComponentModel
Imports Common.Enumerators.General
Imports Common.Enumerators.Measures
Imports Common.FileAndDirectoryOperations
Imports Common.Utility
Imports OxyPlot
Imports SynergyXpress.helperClass

Partial Public Class BaseViewModel
    Implements INotifyPropertyChanged

#Region "Private"
#Region "Function"

    ''' <summary>
    ''' Returns String.Empty for a null or empty list. It skips any message whose Value is Nothing
    ''' or whose Value times ScaleFactor does not parse as a Long, so the result can hold fewer
    ''' segments than there are messages.
    ''' </summary>
    Private Function rebuildPage(ByVal messages As List(Of ModbusProtocol.Message)) As String
        ' Accumulated output. Each Case adds "§" first only when text is already here, so the
        ' first segment has no leading separator and skipped messages leave no empty segments.
        Dim pageDefinition As String = String.Empty
        Try
            If messages IsNot Nothing AndAlso messages.Count > 0 Then

                For Each msg In messages
                    ' interpreto il messaggio e rimappo con le risorse
                    Dim minScale As Long, maxScale As Long, minTh As Long, increment As Long
                    minScale = 0
                    ' An explicit FsIndicator overrides the unit-based default maximum, while
                    ' minScale is always zero.
                    maxScale = If(msg.FsIndicator IsNot Nothing, msg.FsIndicator.Value, getMax(msg.UM))
                    ' The threshold depends on both the unit and the chosen maximum, and only the
                    ' circular, half-circular and bar gauges emit it.
                    minTh = getMin(msg.UM, maxScale)
                    ' Tick step for five divisions. CLng rounds to the nearest whole number, with
                    ' halves going to even: maxScale 100 gives 20, and maxScale 12 gives 2.4,
                    ' which becomes 2.
                    increment = CLng((maxScale - minScale) / 5)

                    If msg.Value IsNot Nothing Then
                        Dim valueToAct As Long
                        ' The parse acts as a filter: the scaled value must be a whole number that
                        ' fits a Long. For example, 12.5 times 10 gives "125" and passes, while a
                        ' product with a fractional part fails and the message is dropped. Only
                        ' case "F" reads valueToAct afterwards.
                        If Long.TryParse(CStr(msg.Value * msg.ScaleFactor), valueToAct) Then
                            Select Case msg.DefaultIndicator
                                ' Enumerated measure: the raw value, rounded to a Long, is looked
                                ' up as a description through the measure's enumerator, so
                                ' IdMeasureEnumerator must have a value or the Catch empties the
                                ' whole page.
                                Case "E"
                                    pageDefinition &= IIf(pageDefinition <> String.Empty, "§", String.Empty) &
                                                      String.Format("rebuildLabel@{0}@{1}@{2}",
                                                                    msg.MeasureId.ToString,
                                                                    Application.InteractionLayer.getEnumeratorDescription(msg.IdMeasureEnumerator.Value,
                                                                                                                          CLng(msg.Value)),
                                                                    msg.UM)
                                ' Cases L, B, S and C emit the same label format as Case Else.
                                ' Commas are swapped for dots so the number text does not depend
                                ' on the current culture's decimal separator.
                                Case "L"
                                    pageDefinition &= IIf(pageDefinition <> String.Empty, "§", String.Empty) &
                                                      String.Format("rebuildLabel@{0}@{1}@{2}",
                                                                    msg.MeasureId.ToString,
                                                                    msg.Value.ToString.Replace(",", "."),
                                                                    msg.UM)
                                Case "B"
                                    pageDefinition &= IIf(pageDefinition <> String.Empty, "§", String.Empty) &
                                                      String.Format("rebuildLabel@{0}@{1}@{2}",
                                                                    msg.MeasureId.ToString, msg.Value.ToString.Replace(",", "."),
                                                                    msg.UM)
                                Case "S"
                                    pageDefinition &= IIf(pageDefinition <> String.Empty, "§", String.Empty) &
                                                      String.Format("rebuildLabel@{0}@{1}@{2}",
                                                                    msg.MeasureId.ToString, msg.Value.ToString.Replace(",", "."),
                                                                    msg.UM)
                                Case "C"
                                    pageDefinition &= IIf(pageDefinition <> String.Empty, "§", String.Empty) &
                                                      String.Format("rebuildLabel@{0}@{1}@{2}",
                                                                    msg.MeasureId.ToString, msg.Value.ToString.Replace(",", "."),
                                                                    msg.UM)
                                ' Circular gauge fields in order: measure id, value, unit, min,
                                ' max, threshold, increment.
                                Case "N"
                                    pageDefinition &= IIf(pageDefinition <> String.Empty, "§", String.Empty) &
                                                      String.Format("rebuildGaugeCircular@{0}@{1}@{2}@{3}@{4}@{5}@{6}",
                                                                    msg.MeasureId.ToString,
                                                                    msg.Value.ToString.Replace(",", "."), msg.UM,
                                                                    minScale.ToString, maxScale.ToString,
                                                                    minTh.ToString, increment.ToString)
                                Case "G"
                                    pageDefinition &= IIf(pageDefinition <> String.Empty, "§", String.Empty) &
                                                      String.Format("rebuildGaugeHalfCircular@{0}@{1}@{2}@{3}@{4}@{5}@{6}",
                                                                    msg.MeasureId.ToString,
                                                                    msg.Value.ToString.Replace(",", "."), msg.UM,
                                                                    minScale.ToString, maxScale.ToString, minTh.ToString,
                                                                    increment.ToString)
                                ' The horizontal bar takes the same fields as the circular gauge,
                                ' minus the increment.
                                Case "R"
                                    pageDefinition &= IIf(pageDefinition <> String.Empty, "§", String.Empty) &
                                                      String.Format("rebuildBarHorizontal@{0}@{1}@{2}@{3}@{4}@{5}",
                                                                    msg.MeasureId.ToString,
                                                                    msg.Value.ToString.Replace(",", "."), msg.UM,
                                                                    minScale.ToString, maxScale.ToString, minTh.ToString)
                                ' The central-zero gauge carries no minimum or threshold, and puts
                                ' the unit last, after max and increment.
                                Case "Z"
                                    pageDefinition &= IIf(pageDefinition <> String.Empty, "§", String.Empty) &
                                                      String.Format("rebuildGaugeWithCentralZero@{0}@{1}@{2}@{3}@{4}",
                                                                    msg.MeasureId.ToString,
                                                                    msg.Value.ToString.Replace(",", "."),
                                                                    maxScale.ToString, increment.ToString, msg.UM)
                                Case "F"
                                    ' Packed value: it is padded to 32 binary digits, where digit
                                    ' 0 is the sign, digit 1 is the capacitive/inductive bit and
                                    ' digits 2 to 31 hold a 30-bit magnitude. For example,
                                    ' valueToAct 1073741924 gives "01" followed by the 30-bit form
                                    ' of 100, which means sign +1, flag False and magnitude 100.
                                    Dim value_bin As String = Convert.ToString(valueToAct, 2).PadLeft(32, "0"c)

                                    Dim capacitiveInductiveFlag As Boolean
                                    ' A second bit of 0 sets capacitiveInductiveFlag, so "1" is emitted.
                                    If value_bin(1) = "0" Then
                                        capacitiveInductiveFlag = True
                                    Else
                                        capacitiveInductiveFlag = False
                                    End If

                                    ' assemblaggio del valore da visualizzare
                                    Dim valueToCalculate As Double = Convert.ToDouble(Math.Round(CDec(IIf(value_bin(0) = "0", 1, -1) *
                                                                   Convert.ToInt64(value_bin.Substring(2, 30), 2) / msg.ScaleFactor), msg.Precision.Value))

                                    ' Continuing the example with ScaleFactor 10, the value is 100
                                    ' / 10 = 10, rounded to Precision digits and emitted as "10"
                                    ' with flag 0. Precision must have a value or the Catch clears
                                    ' the page.
                                    pageDefinition &= IIf(pageDefinition <> String.Empty, "§", String.Empty) &
                                                      String.Format("rebuildGaugeCapacitiveInductive@{0}@{1}@{2}@{3}",
                                                                    msg.MeasureId.ToString, valueToCalculate.ToString.Replace(",", "."),
                                                                    IIf(capacitiveInductiveFlag, 1, 0).ToString, 5)
                                ' Any unrecognised indicator falls back to a plain label, in the
                                ' same format as cases L to C.
                                Case Else
                                    pageDefinition &= IIf(pageDefinition <> String.Empty, "§", String.Empty) &
                                                      String.Format("rebuildLabel@{0}@{1}@{2}",
                                                                    msg.MeasureId.ToString,
                                                                    msg.Value.ToString.Replace(",", "."),
                                                                    msg.UM)
                            End Select
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            ' One failing message empties the whole page rather than leaving a partial definition.
            ' The log line carries the method name from whoIAm plus the exception message and
            ' stack trace.
            pageDefinition = String.Empty
            _log.Error($"{whoIAm(Reflection.MethodBase.GetCurrentMethod())} {ex.Message}{vbCrLf}{ex.StackTrace}")
        End Try

        ' An empty string means there is nothing to show, whether because no message was usable or
        ' because an error occurred.
        Return pageDefinition
    End Function

#End Region
#End Region

End Class
