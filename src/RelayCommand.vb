Namespace Global.GenIOTerminal.UI
    ''' <summary>A command that runs a delegate and asks another whether it may run; WPF asks again on every requery.</summary>
    Public Class RelayCommand(Of T)
        Implements ICommand

        Private ReadOnly ExecuteAction As Action(Of T)
        Private ReadOnly CanExecutePredicate As Predicate(Of T)

        Public Sub New(execute As Action(Of T), Optional canExecute As Predicate(Of T) = Nothing)
            ExecuteAction = execute
            CanExecutePredicate = canExecute
        End Sub

        ''' <summary>
        ''' Handlers are passed to CommandManager.RequerySuggested, which holds them only weakly.
        ''' WPF therefore re-asks CanExecute whenever it requeries, such as after input or a focus
        ''' change, without this class tracking its subscribers.
        ''' </summary>
        Public Custom Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged
            AddHandler(value As EventHandler)
                AddHandler CommandManager.RequerySuggested, value
            End AddHandler
            RemoveHandler(value As EventHandler)
                RemoveHandler CommandManager.RequerySuggested, value
            End RemoveHandler
            RaiseEvent(sender As Object, e As EventArgs)
                ' Raising the event asks WPF to requery every command, not only this one.
                CommandManager.InvalidateRequerySuggested()
            End RaiseEvent
        End Event

        Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
            ' Without a predicate the command is always enabled. CType throws InvalidCastException
            ' when the parameter is not a T, and Nothing becomes T's default.
            Return CanExecutePredicate Is Nothing OrElse CanExecutePredicate(CType(parameter, T))
        End Function

        Public Sub Execute(parameter As Object) Implements ICommand.Execute
            ExecuteAction(CType(parameter, T))
        End Sub
    End Class
End Namespace
