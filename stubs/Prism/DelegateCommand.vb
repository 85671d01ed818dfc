' Stand-in for Prism.Commands.DelegateCommand and DelegateCommand(Of T) (Prism is not served on
' NuGet): runs the given delegates.
Namespace Prism.Commands
    Public Class DelegateCommand
        Inherits DelegateCommandBase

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

        Public Sub Execute()
            _ExecuteMethod()
        End Sub

        Public Function CanExecute() As Boolean
            Return _CanExecuteMethod()
        End Function

        Protected Overrides Sub ExecuteCore(parameter As Object)
            Execute()
        End Sub

        Protected Overrides Function CanExecuteCore(parameter As Object) As Boolean
            Return CanExecute()
        End Function
    End Class

    Public Class DelegateCommand(Of T)
        Inherits DelegateCommandBase

        Private ReadOnly _ExecuteMethod As Action(Of T)
        Private ReadOnly _CanExecuteMethod As Func(Of T, Boolean)

        Public Sub New(executeMethod As Action(Of T))
            Me.New(executeMethod, Function(o) True)
        End Sub

        ''' <summary>
        ''' Prism's constructor also throws InvalidCastException when T is a value type that is not
        ''' Nullable; this stub accepts any T.
        ''' </summary>
        Public Sub New(executeMethod As Action(Of T), canExecuteMethod As Func(Of T, Boolean))
            If executeMethod Is Nothing OrElse canExecuteMethod Is Nothing Then Throw New ArgumentNullException(NameOf(executeMethod))
            _ExecuteMethod = executeMethod
            _CanExecuteMethod = canExecuteMethod
        End Sub

        Public Sub Execute(parameter As T)
            _ExecuteMethod(parameter)
        End Sub

        Public Function CanExecute(parameter As T) As Boolean
            Return _CanExecuteMethod(parameter)
        End Function

        Protected Overrides Sub ExecuteCore(parameter As Object)
            Execute(CType(parameter, T))
        End Sub

        Protected Overrides Function CanExecuteCore(parameter As Object) As Boolean
            Return CanExecute(CType(parameter, T))
        End Function
    End Class
End Namespace
