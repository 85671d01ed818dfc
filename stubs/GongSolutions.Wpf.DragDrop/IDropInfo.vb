' Stand-in for GongSolutions.Wpf.DragDrop.IDropInfo (gong-wpf-dragdrop): what a drop handler is
' told about a drag over its target.
Imports System.Windows

Namespace GongSolutions.Wpf.DragDrop

    Public Interface IDropInfo
        ReadOnly Property Data As Object
        ReadOnly Property VisualTarget As UIElement
        Property Effects As DragDropEffects
    End Interface

End Namespace
