' Turns a list of Modbus measurement messages into one text command string that names a display
' widget for each measure. buildPage sorts the messages by IndicatorOrder and works out a full
' scale, a minimum threshold and a tick interval for each. It then picks a label, gauge or bar
' command from IndicatorType and joins the entries with "§". Errors are logged rather than thrown.
Imports Common.Structures
Imports System.Data.SqlClient
Imports Common
Imports System.ComponentModel
Imports System.Drawing.Printing
Imports ModbusProtocol
Imports OxyPlot
Imports System.Runtime.InteropServices
Imports SynergyXpress.Models
Imports System.Data.SQLite

Partial Public Class BaseViewModel
    Implements INotifyPropertyChanged
#Region "Views"


#End Region 'Views
#Region "Reports"
    ''' <summary>
    ''' Returns entries like "buildLabel@container@id@desc@value@um@newLine", with fields split by
    ''' "@" and entries split by "§"; returns an empty string when no message yields an entry.
    ''' </summary>
    Private Function buildPage(ByVal messages As List(Of ModbusProtocol.Message)) As String
        Dim result As String = String.Empty
        Dim minScale As Long = 0
        Dim fsScale As Long
        Dim interval As Long
        Dim minTh As Long
        Dim iVal As Int64
        Dim progressValue As Double
        Dim bitV As String
        Dim bitValue As Boolean
        ' Passed as the last field of every entry: "1" when the message asks for a new line,
        ' otherwise "0".
        Dim newLine = "0"
        Try
            messages = messages.OrderBy(Function(x) x.IndicatorOrder).ToList()
            If messages IsNot Nothing AndAlso messages.Count > 0 Then
                For Each msg In messages
                    ' minScale stays 0 here, so gauges start from zero and the interval covers
                    ' the full scale.
                    minScale = 0
                    ' Full scale comes from FsIndicator when it is set, otherwise from getMax
                    ' using the unit of measure.
                    fsScale = If(msg.FsIndicator Is Nothing, getMax(msg.UM), msg.FsIndicator.Value)
                    minTh = getMin(msg.UM, fsScale)
                    ' CLng rounds to the nearest whole number, with ties going to the even number:
                    ' fsScale 100 gives 20, fsScale 13 gives 2.6, which becomes 3.
                    interval = CLng((fsScale - minScale) / 5)
                    newLine = If(msg.IndicatorNewLine, "1", "0")
                    If msg.Value IsNot Nothing Then
                        ' A message is skipped when Value is null or when Value*ScaleFactor does
                        ' not parse as a whole Long, for example "12.5"; iVal is used only by the
                        ' "F" case.
                        If Long.TryParse(CStr((msg.Value * msg.ScaleFactor).Value), iVal) Then
                            Select Case msg.IndicatorType
                                Case "E"
                                    ' The shared IIf adds the "§" separator only once result
                                    ' already holds an entry, so the string never starts with one.
                                    result += IIf(result <> String.Empty, "§", String.Empty) + String.Format("buildLabel@container@{0}@{1}@{2}@{3}@{4}", msg.MeasureId.ToString, msg.DescriptionShort, Application.InteractionLayer.getEnumeratorDescription(msg.IdMeasureEnumerator.Value, msg.Value.Value), msg.UM, newLine)
                                Case "L"
                                    ' The comma is replaced with a dot so the value always uses a
                                    ' dot as its decimal mark, whatever the culture formatting.
                                    result += IIf(result <> String.Empty, "§", String.Empty) + String.Format("buildLabel@container@{0}@{1}@{2}@{3}@{4}", msg.MeasureId.ToString, msg.DescriptionShort, msg.Value.ToString.Replace(",", "."), msg.UM, newLine)
                                Case "B"
                                    result += IIf(result <> String.Empty, "§", String.Empty) + String.Format("buildLabel@container@{0}@{1}@{2}@{3}@{4}", msg.MeasureId.ToString, msg.DescriptionShort, msg.Value.ToString.Replace(",", "."), msg.UM, newLine)
                                Case "S"
                                    result += IIf(result <> String.Empty, "§", String.Empty) + String.Format("buildLabel@container@{0}@{1}@{2}@{3}@{4}", msg.MeasureId.ToString, msg.DescriptionShort, msg.Value.ToString.Replace(",", "."), msg.UM, newLine)
                                Case "C"
                                    result += IIf(result <> String.Empty, "§", String.Empty) + String.Format("buildLabel@container@{0}@{1}@{2}@{3}@{4}", msg.MeasureId.ToString, msg.DescriptionShort, msg.Value.ToString.Replace(",", "."), msg.UM, newLine)
                                Case "N"
                                    result += IIf(result <> String.Empty, "§", String.Empty) + String.Format("buildGaugeCircular@container@{0}@{1}@{2}@{3}@{4}@{5}@{6}@{7}@{8}", msg.MeasureId.ToString, msg.DescriptionShort, msg.Value.ToString.Replace(",", "."), msg.UM, minScale.ToString, fsScale.ToString, minTh.ToString, interval.ToString, newLine)
                                Case "G"
                                    result += IIf(result <> String.Empty, "§", String.Empty) + String.Format("buildGaugeHalfCircular@container@{0}@{1}@{2}@{3}@{4}@{5}@{6}@{7}@{8}", msg.MeasureId.ToString, msg.DescriptionShort, msg.Value.ToString.Replace(",", "."), msg.UM, minScale.ToString, fsScale.ToString, minTh.ToString, interval.ToString, newLine)
                                Case "R"
                                    ' Unlike the round gauges, the horizontal bar receives no
                                    ' interval field.
                                    result += IIf(result <> String.Empty, "§", String.Empty) + String.Format("buildBarHorizontal@container@{0}@{1}@{2}@{3}@{4}@{5}@{6}@{7}", msg.MeasureId.ToString, msg.DescriptionShort, msg.Value.ToString.Replace(",", "."), msg.UM, minScale.ToString, fsScale.ToString, minTh.ToString, newLine)
                                Case "Z"
                                    ' Field order differs from the other gauges: value, fsScale,
                                    ' interval, then UM, with no minScale or minTh.
                                    result += IIf(result <> String.Empty, "§", String.Empty) + String.Format("buildGaugeWithCentralZero@container@{0}@{1}@{2}@{3}@{4}@{5}@{6}", msg.MeasureId.ToString, msg.DescriptionShort, msg.Value.ToString.Replace(",", "."), fsScale.ToString, interval.ToString, msg.UM, newLine)
                                Case "F"
                                    ' The raw value is written as 32 binary digits; index 0 is the
                                    ' highest bit. For iVal = 5 this is thirty zeros followed by
                                    ' "101" padded to 32.
                                    bitV = Convert.ToString(iVal, 2).PadLeft(32, "0"c)
                                    bitValue = If(bitV(1) = "0", True, False)
                                    ' Bit 0 sets the sign, and the low 30 bits are the magnitude,
                                    ' divided by ScaleFactor and rounded to Precision. For iVal =
                                    ' 5 and ScaleFactor 10, this gives +0.5.
                                    progressValue = Convert.ToDouble(Math.Round(CDec((IIf(bitV(0) = "0", 1, -1) * Convert.ToInt64(bitV.Substring(2, 30), 2)) / msg.ScaleFactor), msg.Precision.Value))
                                    ' The flag field is 1 when bit 1 is "0"; for example
                                    ' 0x40000003 gives flag 0 and magnitude 3. The constant 5 is
                                    ' always passed before newLine.
                                    result += IIf(result <> String.Empty, "§", String.Empty) + String.Format("buildGaugeCapacitiveInductive@container@{0}@{1}@{2}@{3}@{4}@{5}", msg.MeasureId.ToString, msg.DescriptionShort, progressValue.ToString().Replace(",", "."), IIf(bitValue, 1, 0).ToString, 5, newLine)
                                Case Else
                                    result += IIf(result <> String.Empty, "§", String.Empty) + String.Format("buildLabel@container@{0}@{1}@{2}@{3}@{4}", msg.MeasureId.ToString, msg.DescriptionShort, msg.Value.ToString.Replace(",", "."), msg.UM, newLine)
                            End Select
                        End If
                    End If
                Next
            End If

        Catch ex As Exception
            ' After an exception, the entries built before the failure are still returned.
            _log.Error($"{Utility.whoIAm(System.Reflection.MethodBase.GetCurrentMethod)} {ex.Message}{vbCrLf}{ex.StackTrace}")
        End Try
        Return result
    End Function
#End Region 'Reports

End Class
