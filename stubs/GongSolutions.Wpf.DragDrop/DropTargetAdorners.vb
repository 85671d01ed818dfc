' Stand-in for GongSolutions.Wpf.DragDrop.DropTargetAdorners (gong-wpf-dragdrop): the adorners a drop
' handler picks for its target (IDropInfo.DropTargetAdorner): an insertion line or a highlight.
Imports System.Windows
Imports System.Windows.Media

Namespace GongSolutions.Wpf.DragDrop

    Public NotInheritable Class DropTargetAdorners

        Private Sub New()
        End Sub

        ''' <summary>A line where the drop would go, before or after the target item.</summary>
        Public Shared ReadOnly Property Insert As Type = GetType(DropTargetInsertionAdorner)

        ''' <summary>A frame round the target item.</summary>
        Public Shared ReadOnly Property Highlight As Type = GetType(DropTargetHighlightAdorner)

    End Class

    ''' <summary>Draws a line across the top or bottom of the target item.</summary>
    Public Class DropTargetInsertionAdorner
        Inherits DropTargetAdorner

        Public Sub New(adornedElement As UIElement, dropInfo As DropInfo)
            MyBase.New(adornedElement, dropInfo)
        End Sub

        Protected Overrides Sub OnRender(drawingContext As DrawingContext)
            Dim size = AdornedElement.RenderSize
            Dim y As Double = If((DropInfo.InsertPosition And RelativeInsertPosition.AfterTargetItem) <> 0, size.Height, 0)
            drawingContext.DrawLine(New Pen(Brushes.Gray, 2), New Point(0, y), New Point(size.Width, y))
        End Sub

    End Class

    ''' <summary>Draws a frame round the target item.</summary>
    Public Class DropTargetHighlightAdorner
        Inherits DropTargetAdorner

        Public Sub New(adornedElement As UIElement, dropInfo As DropInfo)
            MyBase.New(adornedElement, dropInfo)
        End Sub

        Protected Overrides Sub OnRender(drawingContext As DrawingContext)
            drawingContext.DrawRectangle(Nothing, New Pen(Brushes.Gray, 2), New Rect(AdornedElement.RenderSize))
        End Sub

    End Class

End Namespace
