''' <summary>
''' The rows of a MediaBrowserViewModel (its DataContext) with the buttons that scroll through the
''' ids. A double-click runs MediaItemLeftDoubleClickedCommand with the row's item.
''' </summary>
Public Class MediaItemBrowserView

    Public Shared ReadOnly MediaItemLeftDoubleClickedCommandProperty As DependencyProperty = DependencyProperty.Register(
        "MediaItemLeftDoubleClickedCommand", GetType(ICommand), GetType(MediaItemBrowserView), New PropertyMetadata(Nothing))

    Public Property MediaItemLeftDoubleClickedCommand As ICommand
        Get
            Return DirectCast(GetValue(MediaItemLeftDoubleClickedCommandProperty), ICommand)
        End Get
        Set(value As ICommand)
            SetValue(MediaItemLeftDoubleClickedCommandProperty, value)
        End Set
    End Property

    ''' <summary>True when the browser picks an item for a dialog.</summary>
    Public Shared ReadOnly DialogModeProperty As DependencyProperty = DependencyProperty.Register(
        "DialogMode", GetType(Boolean), GetType(MediaItemBrowserView), New PropertyMetadata(False))

    Public Property DialogMode As Boolean
        Get
            Return CBool(GetValue(DialogModeProperty))
        End Get
        Set(value As Boolean)
            SetValue(DialogModeProperty, value)
        End Set
    End Property

    Private Sub ItemsList_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        If e.ChangedButton <> MouseButton.Left Then Return
        Dim item = TryCast(ItemsList.SelectedItem, MediaItemViewModel)
        If item?.MediaItem IsNot Nothing AndAlso MediaItemLeftDoubleClickedCommand?.CanExecute(item) Then MediaItemLeftDoubleClickedCommand.Execute(item)
    End Sub

End Class
