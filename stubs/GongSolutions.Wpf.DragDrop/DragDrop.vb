' Stand-in for GongSolutions.Wpf.DragDrop.DragDrop (gong-wpf-dragdrop): IsDropTarget makes an
' element accept drops, and passes each drag over it and each drop to its DropHandler.
Imports System.Windows

Namespace GongSolutions.Wpf.DragDrop

    Public NotInheritable Class DragDrop

        Public Shared ReadOnly IsDropTargetProperty As DependencyProperty = DependencyProperty.RegisterAttached(
            "IsDropTarget", GetType(Boolean), GetType(DragDrop), New PropertyMetadata(False, AddressOf OnIsDropTargetChanged))

        Public Shared ReadOnly DropHandlerProperty As DependencyProperty = DependencyProperty.RegisterAttached(
            "DropHandler", GetType(IDropTarget), GetType(DragDrop), New PropertyMetadata(Nothing))

        Private Sub New()
        End Sub

        Public Shared Function GetIsDropTarget(target As UIElement) As Boolean
            Return CBool(target.GetValue(IsDropTargetProperty))
        End Function

        Public Shared Sub SetIsDropTarget(target As UIElement, value As Boolean)
            target.SetValue(IsDropTargetProperty, value)
        End Sub

        Public Shared Function GetDropHandler(target As UIElement) As IDropTarget
            Return CType(target.GetValue(DropHandlerProperty), IDropTarget)
        End Function

        Public Shared Sub SetDropHandler(target As UIElement, value As IDropTarget)
            target.SetValue(DropHandlerProperty, value)
        End Sub

        Private Shared Sub OnIsDropTargetChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim target = TryCast(d, UIElement)
            If target Is Nothing Then Return
            RemoveHandler target.PreviewDragOver, AddressOf Target_DragOver
            RemoveHandler target.PreviewDrop, AddressOf Target_Drop
            target.AllowDrop = CBool(e.NewValue)
            If CBool(e.NewValue) Then
                AddHandler target.PreviewDragOver, AddressOf Target_DragOver
                AddHandler target.PreviewDrop, AddressOf Target_Drop
            End If
        End Sub

        Private Shared Sub Target_DragOver(sender As Object, e As DragEventArgs)
            Dim handler = GetDropHandler(DirectCast(sender, UIElement))
            ' When no DropHandler is set, the drag is left to WPF untouched; the gong-wpf-dragdrop
            ' library instead falls back to its default drop handler.
            If handler Is Nothing Then Return
            Dim info As New DropInfo(sender, e)
            handler.DragOver(info)
            e.Effects = info.Effects
            ' Handled is set every time and NotHandled is never read, whereas the library leaves
            ' the event unhandled when the handler sets NotHandled.
            e.Handled = True
        End Sub

        Private Shared Sub Target_Drop(sender As Object, e As DragEventArgs)
            Dim handler = GetDropHandler(DirectCast(sender, UIElement))
            If handler Is Nothing Then Return
            Dim info As New DropInfo(sender, e)
            handler.DragOver(info)
            If info.Effects <> DragDropEffects.None Then handler.Drop(info)
            e.Effects = info.Effects
            e.Handled = True
        End Sub

    End Class

End Namespace
