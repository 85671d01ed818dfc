' Stand-in for DevComponents.WpfRibbon.RibbonTab (DevComponents WPF Ribbon, not served on NuGet): a
' ribbon tab, with its Header and IsSelected, laying the groups (RibbonBar) written inside it side by
' side, the last filling the rest. Outside a Ribbon it shows its Header above its content.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup

Namespace DevComponents.WpfRibbon

    <ContentProperty("Items")>
    Public Class RibbonTab
        Inherits TabItem

        Private ReadOnly _Panel As New DockPanel

        Public Sub New()
            Content = _Panel
        End Sub

        ''' <summary>The tab's groups, in order.</summary>
        Public ReadOnly Property Items As UIElementCollection
            Get
                Return _Panel.Children
            End Get
        End Property

        Protected Overrides Sub OnVisualParentChanged(oldParent As DependencyObject)
            MyBase.OnVisualParentChanged(oldParent)
            If ItemsControl.ItemsControlFromItemContainer(Me) IsNot Nothing Then Return
            Dim panel As New FrameworkElementFactory(GetType(DockPanel))
            Dim header As New FrameworkElementFactory(GetType(ContentPresenter))
            header.SetValue(ContentPresenter.ContentSourceProperty, "Header")
            header.SetValue(DockPanel.DockProperty, Dock.Top)
            panel.AppendChild(header)
            panel.AppendChild(New FrameworkElementFactory(GetType(ContentPresenter)))
            Template = New ControlTemplate(GetType(RibbonTab)) With {.VisualTree = panel}
        End Sub

    End Class

End Namespace
