Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' The Monitoring screen (ViewName "Monitoring"): the measure menus and the browser on page.html
''' running JavascriptFunctions ("§" between calls, "@" between the name and the arguments).
''' </summary>
Class MonitoringView
    Private WithEvents _viewModel As BaseViewModel

    Private Sub onDataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        _viewModel = TryCast(DataContext, BaseViewModel)
    End Sub

    Private Sub onMenuSelected(sender As Object, e As SelectionChangedEventArgs)
        Dim menu = TryCast(Menus.SelectedItem, MenuMeasure)
        ' Only a menu other than the current one is written back, so a selection that already
        ' matches the view model does not set it again.
        If menu IsNot Nothing AndAlso menu IsNot _viewModel.MenuMeasuresSelected Then _viewModel.MenuMeasuresSelected = menu
    End Sub

    Private Sub onViewModelChanged(sender As Object, e As PropertyChangedEventArgs) Handles _viewModel.PropertyChanged
        ' The value is read now, so the queued call below uses the functions of this event, not
        ' whatever the property holds when the dispatcher runs it.
        Dim functions As String = _viewModel.JavascriptFunctions
        If e.PropertyName = "HtmlString" AndAlso _viewModel.HtmlString = "page.html" Then
            Dispatcher.BeginInvoke(Sub() Browser.Navigate(New Uri(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "page.html"))))
        ElseIf e.PropertyName = "JavascriptFunctions" AndAlso Not String.IsNullOrEmpty(functions) Then
            Dispatcher.BeginInvoke(Sub() runFunctions(functions))
        End If
    End Sub

    Private Sub runFunctions(functions As String)
        For Each entry In functions.Split("§"c)
            Dim fields As String() = entry.Split("@"c)
            Try
                Browser.InvokeScript(fields(0), fields.Skip(1).ToArray())
            Catch ex As Exception
                log4net.LogManager.GetLogger(GetType(MonitoringView)).Error($"{fields(0)}: {ex.Message}")
            End Try
        Next
    End Sub

    Private Sub onLoadCompleted(sender As Object, e As Navigation.NavigationEventArgs) Handles Browser.LoadCompleted
        ' Raises the view model's flag once the page has loaded, which is when its script
        ' functions can be invoked.
        _viewModel.BrowserLoadCompleted = True
    End Sub
End Class
