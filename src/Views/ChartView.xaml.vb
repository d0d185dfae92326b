Imports System.Windows.Controls

''' <summary>
''' The Chart screen (ViewName "Chart"). Only a chart chosen in the list sets Chart: the list
''' emptied when the screen goes or Charts is replaced writes nothing.
''' </summary>
Class ChartView
    Private Sub onChartSelected(sender As Object, e As SelectionChangedEventArgs)
        Dim chart = TryCast(ChartList.SelectedItem, Chart)
        If chart IsNot Nothing Then CType(DataContext, BaseViewModel).Chart = chart
    End Sub
End Class
