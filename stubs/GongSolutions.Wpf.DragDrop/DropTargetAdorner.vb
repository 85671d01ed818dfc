' Stand-in for GongSolutions.Wpf.DragDrop.DropTargetAdorner (gong-wpf-dragdrop): the base of the
' adorners that draw where a dragged item would be dropped.
Imports System.Windows
Imports System.Windows.Documents

Namespace GongSolutions.Wpf.DragDrop

    Public MustInherit Class DropTargetAdorner
        Inherits Adorner

        Public Sub New(adornedElement As UIElement, dropInfo As DropInfo)
            MyBase.New(adornedElement)
            Me.DropInfo = dropInfo
            IsHitTestVisible = False
        End Sub

        Public ReadOnly Property DropInfo As DropInfo

    End Class

End Namespace
