' Stand-in for GongSolutions.Wpf.DragDrop.IDragSource (gong-wpf-dragdrop): a drag handler, given
' through DragDrop.DragHandler on an element whose IsDragSource is True.
Imports System.Windows

Namespace GongSolutions.Wpf.DragDrop

    Public Interface IDragSource
        ''' <summary>Sets dragInfo.Data and Effects for a drag that is starting.</summary>
        Sub StartDrag(dragInfo As IDragInfo)
        ''' <summary>False stops the drag before it starts.</summary>
        Function CanStartDrag(dragInfo As IDragInfo) As Boolean
        ''' <summary>The data was dropped on a target.</summary>
        Sub Dropped(dropInfo As IDropInfo)
        ''' <summary>The drag ended, with what the target did.</summary>
        Sub DragDropOperationFinished(operationResult As DragDropEffects, dragInfo As IDragInfo)
        ''' <summary>The drag ended without a drop.</summary>
        Sub DragCancelled()
        ''' <summary>An exception during the drag; True when the handler dealt with it.</summary>
        Function TryCatchOccurredException(exception As Exception) As Boolean
    End Interface

End Namespace
