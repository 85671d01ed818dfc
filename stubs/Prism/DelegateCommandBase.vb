' Stand-in for Prism.Commands.DelegateCommandBase (Prism is not served on NuGet): the ICommand
' part shared by DelegateCommand and DelegateCommand(Of T).
Imports System.Windows.Input

Namespace Prism.Commands
    Public MustInherit Class DelegateCommandBase
        Implements ICommand

        Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

        Protected MustOverride Sub ExecuteCore(parameter As Object)
        Protected MustOverride Function CanExecuteCore(parameter As Object) As Boolean

        Private Sub ICommand_Execute(parameter As Object) Implements ICommand.Execute
            ExecuteCore(parameter)
        End Sub

        Private Function ICommand_CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
            Return CanExecuteCore(parameter)
        End Function

        ''' <summary>Tells bound controls to ask CanExecute again.</summary>
        Public Sub RaiseCanExecuteChanged()
            RaiseEvent CanExecuteChanged(Me, EventArgs.Empty)
        End Sub
    End Class
End Namespace
