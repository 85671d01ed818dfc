' Stand-in for Prism's DelegateCommand (Prism is not served on NuGet): an ICommand that runs the
' given action, asks the given function whether it may run, and tells bound controls to ask again
' when RaiseCanExecuteChanged is called.
Imports System.Windows.Input

Namespace Prism.Commands

    Public Class DelegateCommand
        Implements ICommand

        Private ReadOnly _ExecuteMethod As Action
        Private ReadOnly _CanExecuteMethod As Func(Of Boolean)

        Public Sub New(executeMethod As Action)
            Me.New(executeMethod, Function() True)
        End Sub

        Public Sub New(executeMethod As Action, canExecuteMethod As Func(Of Boolean))
            If executeMethod Is Nothing OrElse canExecuteMethod Is Nothing Then Throw New ArgumentNullException(NameOf(executeMethod))
            _ExecuteMethod = executeMethod
            _CanExecuteMethod = canExecuteMethod
        End Sub

        Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

        Public Sub Execute()
            _ExecuteMethod()
        End Sub

        Public Function CanExecute() As Boolean
            Return _CanExecuteMethod()
        End Function

        Public Sub RaiseCanExecuteChanged()
            RaiseEvent CanExecuteChanged(Me, EventArgs.Empty)
        End Sub

        Private Sub ICommand_Execute(parameter As Object) Implements ICommand.Execute
            Execute()
        End Sub

        Private Function ICommand_CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
            Return CanExecute()
        End Function

    End Class

    Public Class DelegateCommand(Of T)
        Implements ICommand

        Private ReadOnly _ExecuteMethod As Action(Of T)
        Private ReadOnly _CanExecuteMethod As Func(Of T, Boolean)

        Public Sub New(executeMethod As Action(Of T))
            Me.New(executeMethod, Function(p) True)
        End Sub

        Public Sub New(executeMethod As Action(Of T), canExecuteMethod As Func(Of T, Boolean))
            If executeMethod Is Nothing OrElse canExecuteMethod Is Nothing Then Throw New ArgumentNullException(NameOf(executeMethod))
            _ExecuteMethod = executeMethod
            _CanExecuteMethod = canExecuteMethod
        End Sub

        Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

        Public Sub Execute(parameter As T)
            _ExecuteMethod(parameter)
        End Sub

        Public Function CanExecute(parameter As T) As Boolean
            Return _CanExecuteMethod(parameter)
        End Function

        Public Sub RaiseCanExecuteChanged()
            RaiseEvent CanExecuteChanged(Me, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' A parameter that is not a T (such as Nothing for a value type) reaches the methods as
        ''' T's default value.
        ''' </summary>
        Private Shared Function ToT(parameter As Object) As T
            Return If(TypeOf parameter Is T, DirectCast(parameter, T), Nothing)
        End Function

        Private Sub ICommand_Execute(parameter As Object) Implements ICommand.Execute
            Execute(ToT(parameter))
        End Sub

        Private Function ICommand_CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
            Return CanExecute(ToT(parameter))
        End Function

    End Class

End Namespace
