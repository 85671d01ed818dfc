' Stand-in for GongSolutions.Wpf.DragDrop.IDropTarget (gong-wpf-dragdrop): a drop handler, given
' through DragDrop.DropHandler.
Namespace GongSolutions.Wpf.DragDrop

    Public Interface IDropTarget
        ''' <summary>Sets dropInfo.Effects to allow the drop.</summary>
        Sub DragOver(dropInfo As IDropInfo)
        Sub Drop(dropInfo As IDropInfo)
    End Interface

End Namespace
