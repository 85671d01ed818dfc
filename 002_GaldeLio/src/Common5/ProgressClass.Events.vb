Imports System.Collections.Specialized
Imports System.ComponentModel

Namespace Common5
Partial Public Class ProgressClass

    ''' <summary>
    ''' The handler types receive the job itself as the sender and the new caption or the added
    ''' action directly, so subscribers need no casts.
    ''' </summary>
    Public Delegate Sub CurrentActionCaptionChangedEventHandler(sender As ProgressClass, caption As String)
    Public Delegate Sub ActionAddedEventHandler(sender As ProgressClass, action As ProgressItem)

    ''' <summary>
    ''' Each field holds the combined invocation list for its event. Nothing means no subscribers,
    ''' and it is also the signal to detach from the underlying notification.
    ''' </summary>
    Private _CurrentActionCaptionChangedHandlers As CurrentActionCaptionChangedEventHandler
    Private _ActionAddedHandlers As ActionAddedEventHandler

    ''' <summary>Raised with the new caption whenever the current action's caption changes.</summary>
    Public Custom Event CurrentActionCaptionChangedEvent As CurrentActionCaptionChangedEventHandler
        AddHandler(value As CurrentActionCaptionChangedEventHandler)
            ' The class hooks PropertyChanged only when the first handler arrives, so it listens
            ' only while someone is subscribed. Two AddressOf delegates to the same method on Me
            ' compare equal, which lets the later RemoveHandler detach this hook.
            If _CurrentActionCaptionChangedHandlers Is Nothing Then AddHandler PropertyChanged, AddressOf OnCaptionPropertyChanged
            _CurrentActionCaptionChangedHandlers = CType([Delegate].Combine(_CurrentActionCaptionChangedHandlers, value), CurrentActionCaptionChangedEventHandler)
        End AddHandler
        RemoveHandler(value As CurrentActionCaptionChangedEventHandler)
            _CurrentActionCaptionChangedHandlers = CType([Delegate].Remove(_CurrentActionCaptionChangedHandlers, value), CurrentActionCaptionChangedEventHandler)
            ' When the last handler is removed, the list drops back to Nothing and the
            ' PropertyChanged hook is released.
            If _CurrentActionCaptionChangedHandlers Is Nothing Then RemoveHandler PropertyChanged, AddressOf OnCaptionPropertyChanged
        End RemoveHandler
        RaiseEvent(sender As ProgressClass, caption As String)
            ' With no subscribers, the null-conditional makes raising a no-op.
            _CurrentActionCaptionChangedHandlers?.Invoke(sender, caption)
        End RaiseEvent
    End Event

    ''' <summary>Raised for each action added to the job.</summary>
    Public Custom Event ActionAdded As ActionAddedEventHandler
        AddHandler(value As ActionAddedEventHandler)
            ' Actions must already exist when the first ActionAdded handler is attached, because
            ' its CollectionChanged is hooked at that point.
            If _ActionAddedHandlers Is Nothing Then AddHandler Actions.CollectionChanged, AddressOf OnActionsChanged
            _ActionAddedHandlers = CType([Delegate].Combine(_ActionAddedHandlers, value), ActionAddedEventHandler)
        End AddHandler
        RemoveHandler(value As ActionAddedEventHandler)
            _ActionAddedHandlers = CType([Delegate].Remove(_ActionAddedHandlers, value), ActionAddedEventHandler)
            If _ActionAddedHandlers Is Nothing Then RemoveHandler Actions.CollectionChanged, AddressOf OnActionsChanged
        End RemoveHandler
        RaiseEvent(sender As ProgressClass, action As ProgressItem)
            _ActionAddedHandlers?.Invoke(sender, action)
        End RaiseEvent
    End Event

    Private Sub OnCaptionPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        ' Every PropertyChanged passes through here, but only a change named CurrentActionCaption
        ' is forwarded, and it carries the caption as read now.
        If e.PropertyName = NameOf(CurrentActionCaption) Then RaiseEvent CurrentActionCaptionChangedEvent(Me, CurrentActionCaption)
    End Sub

    Private Sub OnActionsChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        ' Remove, Replace, Move and Reset notifications are ignored, so a replaced item never
        ' raises ActionAdded.
        If e.Action <> NotifyCollectionChangedAction.Add OrElse e.NewItems Is Nothing Then Return
        ' An Add notification carrying several items raises one ActionAdded per item, in NewItems
        ' order.
        For Each action As ProgressItem In e.NewItems
            RaiseEvent ActionAdded(Me, action)
        Next
    End Sub

End Class
End Namespace
