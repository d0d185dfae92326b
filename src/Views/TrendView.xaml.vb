Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes

''' <summary>
''' The Trend screen (ViewName "Trend"): a line per measure, a point per TrendingMeasures, on the
''' scale of the least to the greatest value shown (Nothing starts anew).
''' </summary>
Class TrendView
    ''' <summary>
    ''' This caps the points kept per series. It also sets the horizontal scale, so a series reaches
    ''' the right edge only when it holds this many points.
    ''' </summary>
    Private Const MAX_POINTS As Integer = 300
    Private ReadOnly _colors As Brush() = {Brushes.Blue, Brushes.Red, Brushes.Green, Brushes.Orange}
    ''' <summary>
    ''' Series are keyed by "description [unit]", so two messages with the same text and unit add to
    ''' the same line.
    ''' </summary>
    Private ReadOnly _points As New Dictionary(Of String, List(Of Double))
    Private WithEvents _viewModel As BaseViewModel

    Private Sub onDataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        _viewModel = TryCast(DataContext, BaseViewModel)
    End Sub

    Private Sub onViewModelChanged(sender As Object, e As PropertyChangedEventArgs) Handles _viewModel.PropertyChanged
        ' The dictionary is read before queueing, so draw gets the measures of this event.
        Dim measures As Dictionary(Of Integer, ModbusProtocol.Message) = _viewModel.TrendingMeasures
        If e.PropertyName = "TrendingMeasures" Then Dispatcher.BeginInvoke(Sub() draw(measures))
    End Sub

    Private Sub draw(measures As Dictionary(Of Integer, ModbusProtocol.Message))
        ' Nothing drops every series. Otherwise each message in the dictionary adds one point to
        ' its series on every raise, even if the values are unchanged.
        If measures Is Nothing Then _points.Clear() Else measures.Values.ToList().ForEach(AddressOf add)
        Plot.Children.Clear()
        Legend.Children.Clear()
        If _points.Count = 0 Then Return
        Dim min As Double = _points.Values.Min(Function(p) p.Min())
        ' If every value is equal, max is raised by 0.001 so the divisor below is not zero. For
        ' example, all values 5 give min 5 and max 5.001, and each point lands at the bottom.
        Dim max As Double = Math.Max(_points.Values.Max(Function(p) p.Max()), min + 0.001)
        Legend.Children.Add(New TextBlock With {.Text = $"{min} … {max}   "})
        For Each series In _points
            ' The colours cycle with the count of lines drawn, so a fifth series is blue again.
            Dim line As New Polyline With {.Stroke = _colors(Plot.Children.Count Mod _colors.Length)}
            For i As Integer = 0 To series.Value.Count - 1
                ' X is i * width / 300, so 150 points fill half the width. Y puts max at the top
                ' and min at the bottom.
                line.Points.Add(New Point(i * Plot.ActualWidth / MAX_POINTS, (max - series.Value(i)) * Plot.ActualHeight / (max - min)))
            Next
            Plot.Children.Add(line)
            Legend.Children.Add(New TextBlock With {.Text = series.Key & "   ", .Foreground = line.Stroke})
        Next
    End Sub

    Private Sub add(msg As ModbusProtocol.Message)
        Dim name As String = $"{msg.DescriptionShort} [{msg.UM}]"
        If Not _points.ContainsKey(name) Then _points(name) = New List(Of Double)
        Dim value As Double = msg.Value.Value
        ' A power factor: bit 31 the sign, bits 0-29 the value, as the measure page shows it.
        If msg.IndicatorType = "F" Then value = Math.Round(If(ModbusProtocol.Utility.applyMask(value * msg.ScaleFactor, 0, 31) = 1, -1, 1) * ModbusProtocol.Utility.applyMask(value * msg.ScaleFactor, 2, 2) / msg.ScaleFactor, msg.Precision.Value)
        _points(name).Add(value)
        ' Removing the first item keeps the newest MAX_POINTS values of each series.
        If _points(name).Count > MAX_POINTS Then _points(name).RemoveAt(0)
    End Sub
End Class
