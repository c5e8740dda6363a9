' A general WPF command that hands CanExecute and Execute to a predicate and an action given at
' construction. CanExecuteChanged is routed through CommandManager.RequerySuggested, so WPF asks
' CanExecute again whenever it requeries commands.
Imports System.Windows.Input
Imports Zenbetra.Common
Imports Zenbetra.Common.Logging

Public Class RelayCommand
    Implements ICommand
    Public Sub New(canExecute As Predicate(Of Object), execute As Action(Of Object))
        _canExecute = canExecute
        _execute = execute
        createLogEntry(LogEntryType.Debug, "RelayCommand Created", "", Nothing, "", "")
    End Sub
    Public Custom Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged
        AddHandler(value As EventHandler)
            AddHandler CommandManager.RequerySuggested, value
        End AddHandler
        RemoveHandler(value As EventHandler)
            RemoveHandler CommandManager.RequerySuggested, value
        End RemoveHandler
        RaiseEvent(sender As Object, e As EventArgs)
            CommandManager.InvalidateRequerySuggested()
        End RaiseEvent
    End Event

    Private ReadOnly _canExecute As Predicate(Of Object)
    Private ReadOnly _execute As Action(Of Object)

    Public Sub Execute(parameter As Object) Implements ICommand.Execute
        ' The debug entry is written only after the action returns, so a throwing action leaves no
        ' entry.
        _execute(parameter)
        createLogEntry(LogEntryType.Debug, "Execute Finished", "", Nothing, "", "")

    End Sub

    Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
        ' Logging comes before the predicate call, so an entry is written even if the predicate
        ' throws.
        createLogEntry(LogEntryType.Debug, "CanExecute Finished", "", Nothing, "", "")
        Return _canExecute(parameter)
    End Function
End Class
