Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Shapes

''' <summary>
''' The Offline log screen; it draws the selected waveform again when a read ends.
''' </summary>
Class LogView
    ''' <summary>
    ''' A WithEvents field, so the PropertyChanged handler below follows whichever view model the
    ''' field holds at the time.
    ''' </summary>
    Private WithEvents _viewModel As BaseViewModel

    Private Sub onDataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        ' Reassigning the WithEvents field moves the handler from the old view model to the new
        ' one. A DataContext that is not a BaseViewModel leaves the field Nothing, and then no
        ' redraw is triggered by the view model.
        _viewModel = TryCast(DataContext, BaseViewModel)
    End Sub

    Private Sub onViewModelChanged(sender As Object, e As PropertyChangedEventArgs) Handles _viewModel.PropertyChanged
        ' Any change of IsBusy redraws, both when a read starts and when it ends. BeginInvoke
        ' queues the redraw on the view's dispatcher instead of running it inside the event.
        If e.PropertyName = "IsBusy" Then Dispatcher.BeginInvoke(Sub() drawWave())
    End Sub

    Private Sub drawWave() Handles WaveFormList.SelectionChanged, WavePlot.SizeChanged
        WavePlot.Children.Clear()
        Dim wave = TryCast(WaveFormList.SelectedItem, WaveForm)
        If wave Is Nothing OrElse wave.IsEmpty Then Return
        Dim colors = {Brushes.Red, Brushes.Green, Brushes.Blue}
        For Each phase In {wave.OndaL1DataPoints, wave.OndaL2DataPoints, wave.OndaL3DataPoints}
            ' The colour is picked by how many lines are already drawn, so L1, L2 and L3 come out
            ' red, green and blue. Y of 128 maps to the top, 0 to the middle and -128 to the
            ' bottom.
            WavePlot.Children.Add(New Polyline With {.Stroke = colors(WavePlot.Children.Count),
                .Points = New PointCollection(phase.Select(Function(p) New Point(p.X * WavePlot.ActualWidth / phase.Count, (1 - p.Y / 128) * WavePlot.ActualHeight / 2)))})
        Next
    End Sub
End Class
