' Abstract receiver for MyriadTaskBase notifications: status changes, caption changes, actions
' being added, and property changes on progress items.
Imports System.ComponentModel
Imports GaldeLio.MyriadDatabaseCore5.MyriadTasks
Imports GaldeLio.Common5

Namespace MyriadTasks
  Public MustInherit Class MyriadTaskCallbackBase

    Public Property CallbackId As Integer

    Public MustOverride Sub HandleStatusChange(sender As MyriadTaskBase, status As MyriadTaskBase.TaskStatusEnum)

    Public MustOverride Sub HandleCurrentActionCaptionChangedEvent(sender As MyriadTaskBase, progressClass As ProgressClass, s As String)

    Public MustOverride Sub HandleActionAdded(sender As MyriadTaskBase,progressClass As ProgressClass,action As ProgressItem)

    ''' <summary>
    ''' Unlike the other handlers, progressClass is typed Object here, not ProgressClass.
    ''' </summary>
    Public MustOverride Sub HandleProgressActionItemPropertyChanged(sender As MyriadTaskBase, progressClass As Object, action As ProgressItem, e As PropertyChangedEventArgs)

  End Class
End Namespace
