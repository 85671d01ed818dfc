' Part of the GongSolutions.Wpf.DragDrop.IDropInfo stand-in (gong-wpf-dragdrop): where over the
' target the drag is, the keys held, the drag it belongs to, and what the drop handler decides.
Imports System.Windows

Namespace GongSolutions.Wpf.DragDrop

    Partial Public Interface IDropInfo
        ''' <summary>The data item under the mouse, or Nothing.</summary>
        ReadOnly Property TargetItem As Object
        ''' <summary>The item container under the mouse, or the drop target itself outside an items control.</summary>
        ReadOnly Property VisualTargetItem As UIElement
        ''' <summary>Where over the target item the mouse is.</summary>
        ReadOnly Property InsertPosition As RelativeInsertPosition
        ''' <summary>Where in the target's items a drop would insert, or -1.</summary>
        ReadOnly Property InsertIndex As Integer
        ''' <summary>The keys and mouse buttons held.</summary>
        ReadOnly Property KeyStates As DragDropKeyStates
        ''' <summary>The drag, when it started on a drag source of this program.</summary>
        ReadOnly Property DragInfo As IDragInfo
        ''' <summary>The adorner type the handler picks (DropTargetAdorners.Insert or Highlight).</summary>
        Property DropTargetAdorner As Type
        ''' <summary>True passes the drag on to the elements below.</summary>
        Property NotHandled As Boolean
    End Interface

End Namespace
