Imports System.Windows

''' <summary>
''' The Parameters screen (ViewName "Parameters").
''' </summary>
Class ParametersView
    Private Sub onMenuSelected(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object))
        CType(DataContext, BaseViewModel).readMenuParameter(e.NewValue)
    End Sub
End Class
