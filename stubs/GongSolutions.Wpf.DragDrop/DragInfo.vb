' Stand-in for GongSolutions.Wpf.DragDrop.DragInfo (gong-wpf-dragdrop): a drag starting on a drag
' source, found from the mouse press: the element, the item container and data item under it.
Imports System.Collections
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Namespace GongSolutions.Wpf.DragDrop

    Public Class DragInfo
        Implements IDragInfo

        Public Sub New(source As UIElement, originalSource As Object, startPosition As Point)
            VisualSource = source
            DragStartPosition = startPosition
            SourceIndex = -1
            Dim element = TryCast(originalSource, DependencyObject)
            ' When no item container lies between the pressed element and the source, SourceItem
            ' stays Nothing and SourceIndex stays -1; the library instead takes the source's
            ' DataContext as the item.
            While element IsNot Nothing AndAlso element IsNot source
                Dim owner As ItemsControl = ItemsControl.ItemsControlFromItemContainer(element)
                If owner IsNot Nothing Then
                    SourceItem = owner.ItemContainerGenerator.ItemFromContainer(element)
                    SourceIndex = owner.ItemContainerGenerator.IndexFromContainer(element)
                    SourceCollection = owner.ItemsSource
                    If SourceCollection Is Nothing Then SourceCollection = owner.Items
                    Exit While
                End If
                element = If(TypeOf element Is Visual, VisualTreeHelper.GetParent(element), LogicalTreeHelper.GetParent(element))
            End While
        End Sub

        Public Property Data As Object Implements IDragInfo.Data
        Public Property Effects As DragDropEffects = DragDropEffects.None Implements IDragInfo.Effects
        Public ReadOnly Property SourceItem As Object Implements IDragInfo.SourceItem
        Public ReadOnly Property SourceIndex As Integer Implements IDragInfo.SourceIndex
        Public ReadOnly Property SourceCollection As IEnumerable Implements IDragInfo.SourceCollection
        Public ReadOnly Property VisualSource As UIElement Implements IDragInfo.VisualSource
        Public ReadOnly Property DragStartPosition As Point Implements IDragInfo.DragStartPosition

    End Class

End Namespace
