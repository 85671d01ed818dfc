' Stand-in for GongSolutions.Wpf.DragDrop.DragDrop (gong-wpf-dragdrop): the data format that
' dragged items travel under, which drag sources put their data in and drop handlers read.
Imports System.Windows

Namespace GongSolutions.Wpf.DragDrop

    Partial Public Class DragDrop

        Public Shared ReadOnly DataFormat As DataFormat = DataFormats.GetDataFormat("GongSolutions.Wpf.DragDrop")

    End Class

End Namespace
