Imports System.Windows.Input

''' <summary>
''' A command bound from the views that runs an action of the view model.
''' </summary>
Public Class DelegateCommand
    Implements ICommand

    Private ReadOnly _execute As Action(Of Object)
    Private ReadOnly _canExecute As Func(Of Object, Boolean)

    ''' <summary>
    ''' Only RaiseCanExecuteChanged raises this event. Bound controls query CanExecute again when it
    ''' fires, so the view model must call it after any state read by canExecute changes.
    ''' </summary>
    Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

    ''' <summary>
    ''' canExecute is optional: Nothing leaves the command always executable.
    ''' </summary>
    Public Sub New(execute As Action(Of Object), Optional canExecute As Func(Of Object, Boolean) = Nothing)
        _execute = execute
        _canExecute = canExecute
    End Sub

    Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
        ' OrElse short-circuits, so with no predicate this returns True without calling it.
        Return _canExecute Is Nothing OrElse _canExecute(parameter)
    End Function

    Public Sub Execute(parameter As Object) Implements ICommand.Execute
        _execute(parameter)
    End Sub

    Public Sub RaiseCanExecuteChanged()
        RaiseEvent CanExecuteChanged(Me, EventArgs.Empty)
    End Sub
End Class
