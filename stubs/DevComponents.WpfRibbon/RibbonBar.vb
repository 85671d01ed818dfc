' Stand-in for DevComponents.WpfRibbon.RibbonBar (DevComponents WPF Ribbon): a group of a ribbon
' tab, its controls side by side above its GroupTitle or Header.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

Namespace DevComponents.WpfRibbon

    Public Class RibbonBar
        Inherits HeaderedItemsControl

        Public Shared ReadOnly GroupTitleProperty As DependencyProperty = DependencyProperty.Register("GroupTitle", GetType(Object), GetType(RibbonBar))

        Public Property GroupTitle As Object
            Get
                Return GetValue(GroupTitleProperty)
            End Get
            Set(value As Object)
                SetValue(GroupTitleProperty, value)
            End Set
        End Property

        Public Sub New()
            Dim row As New FrameworkElementFactory(GetType(StackPanel))
            row.SetValue(StackPanel.OrientationProperty, Orientation.Horizontal)
            ItemsPanel = New ItemsPanelTemplate(row)

            Dim group As New FrameworkElementFactory(GetType(DockPanel))
            Dim title As New FrameworkElementFactory(GetType(ContentPresenter))
            title.SetValue(DockPanel.DockProperty, Dock.Bottom)
            title.SetValue(ContentPresenter.HorizontalAlignmentProperty, HorizontalAlignment.Center)
            title.SetBinding(ContentPresenter.ContentProperty, New Binding("GroupTitle") With {.RelativeSource = RelativeSource.TemplatedParent})
            group.AppendChild(title)
            Dim header As New FrameworkElementFactory(GetType(ContentPresenter))
            header.SetValue(DockPanel.DockProperty, Dock.Bottom)
            header.SetValue(ContentPresenter.HorizontalAlignmentProperty, HorizontalAlignment.Center)
            header.SetValue(ContentPresenter.ContentSourceProperty, "Header")
            group.AppendChild(header)
            group.AppendChild(New FrameworkElementFactory(GetType(ItemsPresenter)))
            Template = New ControlTemplate(GetType(RibbonBar)) With {.VisualTree = group}
        End Sub

    End Class

End Namespace
