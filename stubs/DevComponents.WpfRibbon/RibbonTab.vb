' Stand-in for DevComponents.WpfRibbon.RibbonTab (DevComponents WPF Ribbon): a ribbon tab, with its
' Header and IsSelected, laying the groups (RibbonBar) written inside it side by side.
Imports System.Windows.Controls
Imports System.Windows.Markup

Namespace DevComponents.WpfRibbon

    <ContentProperty("Items")>
    Public Class RibbonTab
        Inherits TabItem

        Private ReadOnly _Panel As New StackPanel With {.Orientation = Orientation.Horizontal}

        Public Sub New()
            Content = _Panel
        End Sub

        ''' <summary>The tab's groups, in order.</summary>
        Public ReadOnly Property Items As UIElementCollection
            Get
                Return _Panel.Children
            End Get
        End Property

    End Class

End Namespace
