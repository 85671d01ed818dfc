' Stand-in for GongSolutions.Wpf.DragDrop.DropInfo (gong-wpf-dragdrop): where a drag is over, found
' from the drag event: the element and item container under the mouse, the data item it shows,
' the dragged data, and the effect the drop handler allows.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Namespace GongSolutions.Wpf.DragDrop

    Public Class DropInfo
        Implements IDropInfo

        Public Sub New(sender As Object, e As DragEventArgs)
            VisualTarget = If(TryCast(e.OriginalSource, UIElement), TryCast(sender, UIElement))
            Dim formats = e.Data.GetFormats()
            Data = If(formats.Length > 0, e.Data.GetData(formats(0)), e.Data)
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

        ''' <summary>The element under the mouse.</summary>
        Public ReadOnly Property VisualTarget As UIElement Implements IDropInfo.VisualTarget

        ''' <summary>The dragged data (in its first format).</summary>
        Public ReadOnly Property Data As Object Implements IDropInfo.Data

        ''' <summary>What dropping would do; None until the drop handler allows it.</summary>
        Public Property Effects As DragDropEffects = DragDropEffects.None Implements IDropInfo.Effects

    End Class

End Namespace
