' A WPF command that always reports itself as enabled and whose Execute takes no action. Its
' CanExecuteChanged event is passed through to CommandManager.RequerySuggested.
Imports System.Windows.Input

Public Class DefenderResponseCommand
    Implements ICommand
    Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
        Return True

    End Function

    Public Custom Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged
        AddHandler(value As EventHandler)
            AddHandler CommandManager.RequerySuggested, value
        End AddHandler
        RemoveHandler(value As EventHandler)
            RemoveHandler CommandManager.RequerySuggested, value
        End RemoveHandler
        RaiseEvent(sender As Object, e As EventArgs)
            ' Raising the event does not call handlers directly; it asks CommandManager to requery
            ' all commands, which then raises RequerySuggested.
            CommandManager.InvalidateRequerySuggested()
        End RaiseEvent
    End Event

    Public Sub Execute(parameter As Object) Implements ICommand.Execute

    End Sub
End Class
