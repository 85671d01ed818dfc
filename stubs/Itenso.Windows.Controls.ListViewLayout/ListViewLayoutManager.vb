' Stand-in for Itenso.Windows.Controls.ListViewLayout.ListViewLayoutManager (Itenso ListViewLayout):
' while Enabled on a ListView whose view is a GridView, columns with a FixedColumn width are put
' back to that width whenever they are resized or the list is laid out again.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls

Namespace Itenso.Windows.Controls.ListViewLayout

    Public NotInheritable Class ListViewLayoutManager

        Public Shared ReadOnly EnabledProperty As DependencyProperty = DependencyProperty.RegisterAttached(
            "Enabled", GetType(Boolean), GetType(ListViewLayoutManager), New PropertyMetadata(False, AddressOf OnEnabledChanged))

        Private Shared ReadOnly ColumnWidthDescriptor As DependencyPropertyDescriptor =
            DependencyPropertyDescriptor.FromProperty(GridViewColumn.WidthProperty, GetType(GridViewColumn))

        Private Sub New()
        End Sub

        Public Shared Function GetEnabled(listView As DependencyObject) As Boolean
            Return CBool(listView.GetValue(EnabledProperty))
        End Function

        Public Shared Sub SetEnabled(listView As DependencyObject, enabled As Boolean)
            listView.SetValue(EnabledProperty, enabled)
        End Sub

        Private Shared Sub OnEnabledChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim listView = TryCast(d, ListView)
            If listView Is Nothing Then Return
            If CBool(e.NewValue) Then
                AddHandler listView.LayoutUpdated, Sub() ApplyFixedWidths(listView)
            End If
        End Sub

        ''' <summary>
        ''' Holds every fixed column of the list at its fixed width, and watches each one so that a
        ''' drag of its header is undone.
        ''' </summary>
        Private Shared Sub ApplyFixedWidths(listView As ListView)
            If Not GetEnabled(listView) Then Return
            Dim view = TryCast(listView.View, GridView)
            If view Is Nothing Then Return
            For Each column In view.Columns
                If Not FixedColumn.IsFixed(column) Then Continue For
                If column.Width <> FixedColumn.GetWidth(column) Then column.Width = FixedColumn.GetWidth(column)
                If Not CBool(column.GetValue(WatchedProperty)) Then
                    column.SetValue(WatchedProperty, True)
                    ColumnWidthDescriptor.AddValueChanged(column, Sub(sender, args) RestoreWidth(listView, DirectCast(sender, GridViewColumn)))
                End If
            Next
        End Sub

        Private Shared Sub RestoreWidth(listView As ListView, column As GridViewColumn)
            If GetEnabled(listView) AndAlso FixedColumn.IsFixed(column) AndAlso column.Width <> FixedColumn.GetWidth(column) Then
                column.Width = FixedColumn.GetWidth(column)
            End If
        End Sub

        Private Shared ReadOnly WatchedProperty As DependencyProperty = DependencyProperty.RegisterAttached(
            "Watched", GetType(Boolean), GetType(ListViewLayoutManager), New PropertyMetadata(False))

    End Class

End Namespace
