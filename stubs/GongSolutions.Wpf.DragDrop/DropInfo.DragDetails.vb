' Part of the GongSolutions.Wpf.DragDrop.DropInfo stand-in (gong-wpf-dragdrop): the drag details
' IDropInfo gives, read from the drag event DragDrop saw last on its way to the target.
Imports System.Windows
Imports System.Windows.Controls

Namespace GongSolutions.Wpf.DragDrop

    Partial Public Class DropInfo
        Implements IDropInfo

        Private ReadOnly Property TargetItemOfDrop As Object Implements IDropInfo.TargetItem
            Get
                Return TargetItem
            End Get
        End Property

        Private ReadOnly Property VisualTargetItemOfDrop As UIElement Implements IDropInfo.VisualTargetItem
            Get
                Return If(VisualTargetItem, DragDrop.CurrentDropTarget)
            End Get
        End Property

        Public ReadOnly Property InsertPosition As RelativeInsertPosition Implements IDropInfo.InsertPosition
            Get
                Dim item = TryCast(VisualTargetItemOfDrop, FrameworkElement)
                Dim args = DragDrop.CurrentDragArgs
                If item Is Nothing OrElse args Is Nothing OrElse item.ActualHeight <= 0 Then Return RelativeInsertPosition.AfterTargetItem
                ' Only Y is read, whereas the library reads X when the items panel is horizontal,
                ' so a horizontal list is split by height here.
                Dim y As Double = args.GetPosition(item).Y
                Dim position = If(y < item.ActualHeight / 2, RelativeInsertPosition.BeforeTargetItem, RelativeInsertPosition.AfterTargetItem)
                If y > item.ActualHeight / 4 AndAlso y < item.ActualHeight * 3 / 4 Then position = position Or RelativeInsertPosition.TargetItemCenter
                Return position
            End Get
        End Property

        Public ReadOnly Property InsertIndex As Integer Implements IDropInfo.InsertIndex
            Get
                ' This gives -1 when the mouse is over no item container, whereas the library
                ' gives the item count there, so that a drop appends.
                If VisualTargetItem Is Nothing Then Return -1
                Dim owner As ItemsControl = ItemsControl.ItemsControlFromItemContainer(VisualTargetItem)
                If owner Is Nothing Then Return -1
                Dim index As Integer = owner.ItemContainerGenerator.IndexFromContainer(VisualTargetItem)
                If index < 0 Then Return -1
                Return If((InsertPosition And RelativeInsertPosition.AfterTargetItem) <> 0, index + 1, index)
            End Get
        End Property

        Public ReadOnly Property KeyStates As DragDropKeyStates Implements IDropInfo.KeyStates
            Get
                Return If(DragDrop.CurrentDragArgs?.KeyStates, DragDropKeyStates.None)
            End Get
        End Property

        Public ReadOnly Property DragInfo As IDragInfo Implements IDropInfo.DragInfo
            Get
                Return DragDrop.CurrentDragInfo
            End Get
        End Property

        Public Property DropTargetAdorner As Type Implements IDropInfo.DropTargetAdorner

        Public Property NotHandled As Boolean Implements IDropInfo.NotHandled

    End Class

End Namespace
