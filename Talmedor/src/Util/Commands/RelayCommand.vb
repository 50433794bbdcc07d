' Wraps an action delegate and an optional enable predicate as a WPF ICommand, so a view can bind
' buttons or menu items to view-model code. Execute and CanExecute both cast the untyped command
' parameter to T before invoking the stored delegate. CanExecuteChanged subscriptions are handed
' to CommandManager.RequerySuggested, so enablement is re-checked whenever WPF requeries or
' RaiseCanExecuteChanged is called.
Imports System.Windows.Input

Namespace Util.Commands

    Public Class RelayCommand(Of T)
        Implements ICommand

        Private _execute As Action(Of T) = Nothing
        Private _canExecute As Predicate(Of T) = Nothing

        Public Sub New(execute As Action(Of T))
            Me.New(execute, Nothing)
        End Sub

        Public Sub New(execute As Action(Of T), canExecute As Predicate(Of T))
            ' Only execute is required, so Execute never meets a null delegate; a Nothing
            ' canExecute means the command is always enabled.
            If execute Is Nothing Then
                Throw New ArgumentNullException("execute")
            End If
            _execute = execute
            _canExecute = canExecute
        End Sub

        Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
            Return _canExecute Is Nothing OrElse _canExecute.Invoke(CType(parameter, T))
        End Function

        Public Custom Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged
            AddHandler(value As EventHandler)
                AddHandler CommandManager.RequerySuggested, value
            End AddHandler
            RemoveHandler(value As EventHandler)
                RemoveHandler CommandManager.RequerySuggested, value
            End RemoveHandler
            RaiseEvent(sender As Object, e As EventArgs)
                CanExecute(e)
            End RaiseEvent
        End Event

        Public Sub Execute(parameter As Object) Implements ICommand.Execute
            _execute.Invoke(CType(parameter, T))
        End Sub

        Public Sub RaiseCanExecuteChanged()
            ' This requeries every command listening to RequerySuggested, not only this one.
            CommandManager.InvalidateRequerySuggested()
        End Sub
    End Class

End Namespace
