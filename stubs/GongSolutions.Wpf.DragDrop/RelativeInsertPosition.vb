' Stand-in for GongSolutions.Wpf.DragDrop.RelativeInsertPosition (gong-wpf-dragdrop): where over the
' target item the mouse is.
Namespace GongSolutions.Wpf.DragDrop

    <Flags>
    Public Enum RelativeInsertPosition
        None = 0
        ''' <summary>In the item's upper half.</summary>
        BeforeTargetItem = 1
        ''' <summary>In the item's lower half.</summary>
        AfterTargetItem = 2
        ''' <summary>In the item's middle half (with one of the others).</summary>
        TargetItemCenter = 4
    End Enum

End Namespace
