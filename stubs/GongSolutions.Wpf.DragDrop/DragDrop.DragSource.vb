' Part of the GongSolutions.Wpf.DragDrop.DragDrop stand-in (gong-wpf-dragdrop): IsDragSource makes
' an element start drags: a press and a move past the system's drag distance ask its DragHandler
' (CanStartDrag, StartDrag), run the drag with the handler's data and effects, and report the end
' (DragDropOperationFinished, or DragCancelled when nothing was dropped). It also keeps the drag
' event on its way to a drop target, for the drop details (DropInfo).
Imports System.Windows
Imports System.Windows.Input

Namespace GongSolutions.Wpf.DragDrop

    Partial Public Class DragDrop

        Public Shared ReadOnly IsDragSourceProperty As DependencyProperty = DependencyProperty.RegisterAttached(
            "IsDragSource", GetType(Boolean), GetType(DragDrop), New PropertyMetadata(False, AddressOf OnIsDragSourceChanged))

        Public Shared ReadOnly DragHandlerProperty As DependencyProperty = DependencyProperty.RegisterAttached(
            "DragHandler", GetType(IDragSource), GetType(DragDrop), New PropertyMetadata(Nothing))

        Private Shared ReadOnly _DragEventsWatched As Boolean = WatchDragEvents()

        Public Shared Function GetIsDragSource(target As UIElement) As Boolean
            Return CBool(target.GetValue(IsDragSourceProperty))
        End Function

        Public Shared Sub SetIsDragSource(target As UIElement, value As Boolean)
            target.SetValue(IsDragSourceProperty, value)
        End Sub

        Public Shared Function GetDragHandler(target As UIElement) As IDragSource
            Return CType(target.GetValue(DragHandlerProperty), IDragSource)
        End Function

        Public Shared Sub SetDragHandler(target As UIElement, value As IDragSource)
            target.SetValue(DragHandlerProperty, value)
        End Sub

        ''' <summary>The drag this program's drag source is running, or Nothing.</summary>
        Public Shared Property CurrentDragInfo As IDragInfo

        ''' <summary>The last drag event on its way to a drop target.</summary>
        Friend Shared Property CurrentDragArgs As DragEventArgs

        ''' <summary>The innermost element accepting drops that event has reached.</summary>
        Friend Shared Property CurrentDropTarget As UIElement

        Private Shared Function WatchDragEvents() As Boolean
            EventManager.RegisterClassHandler(GetType(UIElement), UIElement.PreviewDragEnterEvent, New DragEventHandler(AddressOf Element_PreviewDrag), True)
            EventManager.RegisterClassHandler(GetType(UIElement), UIElement.PreviewDragOverEvent, New DragEventHandler(AddressOf Element_PreviewDrag), True)
            EventManager.RegisterClassHandler(GetType(UIElement), UIElement.PreviewDropEvent, New DragEventHandler(AddressOf Element_PreviewDrag), True)
            Return True
        End Function

        Private Shared Sub Element_PreviewDrag(sender As Object, e As DragEventArgs)
            Dim element = TryCast(sender, UIElement)
            If element Is Nothing Then Return
            If CurrentDragArgs IsNot e Then
                CurrentDragArgs = e
                CurrentDropTarget = Nothing
            End If
            If element.AllowDrop Then CurrentDropTarget = element
        End Sub

        Private Class DragStart
            Public Position As Point
            Public OriginalSource As Object
        End Class

        Private Shared ReadOnly DragStartProperty As DependencyProperty = DependencyProperty.RegisterAttached(
            "DragStart", GetType(DragStart), GetType(DragDrop), New PropertyMetadata(Nothing))

        Private Shared Sub OnIsDragSourceChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim source = TryCast(d, UIElement)
            If source Is Nothing Then Return
            RemoveHandler source.PreviewMouseLeftButtonDown, AddressOf Source_MouseDown
            RemoveHandler source.PreviewMouseMove, AddressOf Source_MouseMove
            RemoveHandler source.PreviewMouseLeftButtonUp, AddressOf Source_MouseUp
            If CBool(e.NewValue) Then
                AddHandler source.PreviewMouseLeftButtonDown, AddressOf Source_MouseDown
                AddHandler source.PreviewMouseMove, AddressOf Source_MouseMove
                AddHandler source.PreviewMouseLeftButtonUp, AddressOf Source_MouseUp
            End If
        End Sub

        Private Shared Sub Source_MouseDown(sender As Object, e As MouseButtonEventArgs)
            Dim source = DirectCast(sender, UIElement)
            source.SetValue(DragStartProperty, New DragStart With {.Position = e.GetPosition(source), .OriginalSource = e.OriginalSource})
        End Sub

        Private Shared Sub Source_MouseUp(sender As Object, e As MouseButtonEventArgs)
            DirectCast(sender, UIElement).ClearValue(DragStartProperty)
        End Sub

        Private Shared Sub Source_MouseMove(sender As Object, e As MouseEventArgs)
            Dim source = DirectCast(sender, UIElement)
            Dim start = TryCast(source.GetValue(DragStartProperty), DragStart)
            If start Is Nothing OrElse e.LeftButton <> MouseButtonState.Pressed OrElse CurrentDragInfo IsNot Nothing Then Return
            Dim moved As Vector = e.GetPosition(source) - start.Position
            If Math.Abs(moved.X) < SystemParameters.MinimumHorizontalDragDistance AndAlso Math.Abs(moved.Y) < SystemParameters.MinimumVerticalDragDistance Then Return
            source.ClearValue(DragStartProperty)

            Dim handler As IDragSource = GetDragHandler(source)
            ' When no DragHandler is attached, the press and move stop here and no drag starts in
            ' this stub, unlike gong-wpf-dragdrop, which falls back to its default drag handler.
            If handler Is Nothing Then Return
            Dim info As New DragInfo(source, start.OriginalSource, start.Position)
            Try
                If Not handler.CanStartDrag(info) Then Return
                handler.StartDrag(info)
                If info.Data Is Nothing OrElse info.Effects = DragDropEffects.None Then Return
                CurrentDragInfo = info
                Dim result As DragDropEffects = System.Windows.DragDrop.DoDragDrop(source, New DataObject(DataFormat.Name, info.Data), info.Effects)
                If result = DragDropEffects.None Then handler.DragCancelled()
                handler.DragDropOperationFinished(result, info)
            Catch ex As Exception
                If Not handler.TryCatchOccurredException(ex) Then Throw
            Finally
                CurrentDragInfo = Nothing
                CurrentDragArgs = Nothing
                CurrentDropTarget = Nothing
            End Try
        End Sub

    End Class

End Namespace
