' Stand-in for GongSolutions.Wpf.DragDrop.DropInfo (gong-wpf-dragdrop): where a drag is over, found
' from the drag event: the item container under the mouse and the data item it shows.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Namespace GongSolutions.Wpf.DragDrop

    Public Class DropInfo

        Public Sub New(sender As Object, e As DragEventArgs)
            Dim element = TryCast(e.OriginalSource, DependencyObject)
            While element IsNot Nothing
                Dim owner As ItemsControl = ItemsControl.ItemsControlFromItemContainer(element)
                If owner IsNot Nothing Then
                    VisualTargetItem = TryCast(element, UIElement)
                    TargetItem = owner.ItemContainerGenerator.ItemFromContainer(element)
                    Exit While
                End If
                element = If(TypeOf element Is Visual, VisualTreeHelper.GetParent(element), LogicalTreeHelper.GetParent(element))
            End While
        End Sub

        ''' <summary>The item container under the mouse, or Nothing.</summary>
        Public ReadOnly Property VisualTargetItem As UIElement

        ''' <summary>The data item of VisualTargetItem, or Nothing.</summary>
        Public ReadOnly Property TargetItem As Object

    End Class

End Namespace
