' Stand-in for GongSolutions.Wpf.DragDrop.IDragInfo (gong-wpf-dragdrop): what a drag source is
' told about a drag starting on it, and what it gives the drag.
Imports System.Collections
Imports System.Windows

Namespace GongSolutions.Wpf.DragDrop

    Public Interface IDragInfo
        ''' <summary>The data the drag carries; the source sets it.</summary>
        Property Data As Object
        ''' <summary>What the drag allows; the source sets it.</summary>
        Property Effects As DragDropEffects
        ''' <summary>The data item the drag started on, or Nothing.</summary>
        ReadOnly Property SourceItem As Object
        ''' <summary>The index of SourceItem in its items control, or -1.</summary>
        ReadOnly Property SourceIndex As Integer
        ''' <summary>The items the source shows.</summary>
        ReadOnly Property SourceCollection As IEnumerable
        ''' <summary>The element the drag started on.</summary>
        ReadOnly Property VisualSource As UIElement
        ''' <summary>Where the drag started, relative to VisualSource.</summary>
        ReadOnly Property DragStartPosition As Point
    End Interface

End Namespace
