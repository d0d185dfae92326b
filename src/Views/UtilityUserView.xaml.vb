Imports System.Windows

''' <summary>
''' The User screen (ViewName "UtilityUser").
''' </summary>
Class UtilityUserView
    Private Sub onLogIn(sender As Object, e As RoutedEventArgs)
        CType(DataContext, BaseViewModel).SetUserLevelPassword.Execute(PasswordInput.Password)
        PasswordInput.Clear()
    End Sub
End Class
