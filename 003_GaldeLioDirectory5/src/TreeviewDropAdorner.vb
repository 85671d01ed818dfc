' Shades the drop spot while an item is dragged over a TreeView by drawing a half-transparent
' light gray fill over the header text area of the item under the pointer. On each render it takes
' the item container from the drop info, steps into its template to reach the header text element,
' and maps that element's bounds into the adorned element's coordinates.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports GongSolutions.Wpf.DragDrop

Class TreeviewDropAdorner
    Inherits DropTargetAdorner
    Public Sub New(adornedElement As UIElement, dropinfo As DropInfo)
        MyBase.New(adornedElement, dropinfo)
    End Sub

    Protected Overrides Sub OnRender(ByVal drawingContext As DrawingContext)

        ' https://stackoverflow.com/questions/8695788/drag-a-treeviewitem-resulting-in-a-custom-drawn-effect

        Dim tvi As TreeViewItem = TryCast(DropInfo.VisualTargetItem, TreeViewItem)

        If tvi IsNot Nothing Then
            ' The template root is child 0 of the item, and child 1 of that root is taken as the
            ' header text part, so this relies on the item template having at least two children
            ' there.
            Dim targetElement As Visual = VisualTreeHelper.GetChild(VisualTreeHelper.GetChild(tvi, 0), 1)

            ' Get the bounds of the effective drop area.
            Dim visualUIElement As UIElement = targetElement
            ' Translating the origin gives the element's top-left corner relative to the adorned
            ' element, and the descendant bounds give its size, so the rectangle lands exactly on
            ' the header text.
            Dim adornedElementRect As New Rect(visualUIElement.TranslatePoint(New Point(), AdornedElement), VisualTreeHelper.GetDescendantBounds(targetElement).Size)

            ' Draw a rectangle around the target. Note that this is done in 
            ' screen coordinate space.
            Dim color As Color

            'set alpha 
            color.A = 255 \ 2
            ' Alpha is 127 because 255 \ 2 uses integer division, which makes the gray about half
            ' transparent; only the RGB channels come from LightGray.
            color.R = Colors.LightGray.R
            color.G = Colors.LightGray.G
            color.B = Colors.LightGray.B
            Dim brush As New SolidColorBrush(color)
            drawingContext.DrawRectangle(brush, Nothing, adornedElementRect)
        End If
    End Sub
End Class
