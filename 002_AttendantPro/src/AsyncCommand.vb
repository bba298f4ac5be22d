' Adapts async delegates to WPF's ICommand, exposing the running task as an observable Execution
' property. Execute awaits ExecuteAsync, which starts the delegate, wraps its task through
' NotifyTaskCompletion, and asks CommandManager to re-query CanExecute both before and after the
' task finishes. The command is therefore disabled while a run is pending. The AsyncCommand
' factory adapts delegates that return no result.
Imports System.Windows.Input
Imports MicroMvvm
Imports Nito.AsyncEx

Public Interface IAsyncCommand
    Inherits ICommand
    Function ExecuteAsync(ByVal parameter As Object) As Task
End Interface

Public MustInherit Class AsyncCommandBase
    Inherits ObservableObject
    Implements IAsyncCommand
    Public MustOverride Function CanExecute(ByVal parameter As Object) As Boolean Implements ICommand.CanExecute
    ''' <summary>
    ''' CanExecuteChanged is forwarded to CommandManager.RequerySuggested, so RaiseEvent is empty
    ''' and notifications come from InvalidateRequerySuggested instead.
    ''' </summary>
    Public Custom Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged
        AddHandler(ByVal value As EventHandler)
            AddHandler CommandManager.RequerySuggested, value
        End AddHandler
        RemoveHandler(ByVal value As EventHandler)
            RemoveHandler CommandManager.RequerySuggested, value
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As EventArgs)
        End RaiseEvent
    End Event
    Protected Sub RaiseCanExecuteChanged()
        CommandManager.InvalidateRequerySuggested()
    End Sub
    Public Async Sub Execute(ByVal parameter As Object) Implements ICommand.Execute
        Await ExecuteAsync(parameter)
    End Sub
    Public MustOverride Function ExecuteAsync(ByVal parameter As Object) As Task Implements IAsyncCommand.ExecuteAsync
End Class
Public NotInheritable Class AsyncCommand
    Private Sub New()
    End Sub
    Public Shared Function Create(ByVal command As Func(Of Task)) As AsyncCommand(Of Object)
        ' Wraps a plain Func(Of Task) as a Func(Of Task(Of Object)) whose result is Nothing.
        Return New AsyncCommand(Of Object)(Async Function()
                                               Await command()
                                               Return Nothing
                                           End Function)
    End Function
    Public Shared Function Create(Of TResult)(ByVal command As Func(Of Task(Of TResult))) As AsyncCommand(Of TResult)
        Return New AsyncCommand(Of TResult)(command)
    End Function
End Class
Public Class AsyncCommand(Of TResult)
    Inherits AsyncCommandBase
    Private ReadOnly _command As Func(Of Task(Of TResult))
    Private _execution As INotifyTaskCompletion(Of TResult)
    Public Sub New(ByVal command As Func(Of Task(Of TResult)))
        _command = command
    End Sub
    Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
        ' True before the first run or once the previous task has completed, which disables the
        ' command while an execution is pending.
        Return Execution Is Nothing OrElse Execution.IsCompleted
    End Function
    Public Property Execution As INotifyTaskCompletion(Of TResult)
        Get
            Return _execution
        End Get
        Private Set(ByVal value As INotifyTaskCompletion(Of TResult))
            Me._execution = value
            RaisePropertyChanged(NameOf(Execution))
        End Set
    End Property
    Public Overrides Async Function ExecuteAsync(ByVal parameter As Object) As Task
        ' Execution is assigned before the first requery, so CanExecute already sees the pending
        ' task.
        Execution = NotifyTaskCompletion.Create(_command())
        RaiseCanExecuteChanged()
        Await Execution.TaskCompleted
        ' The second requery re-enables the command after the task finishes.
        RaiseCanExecuteChanged()
    End Function
End Class
