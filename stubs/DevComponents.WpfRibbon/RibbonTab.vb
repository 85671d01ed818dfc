' Stand-in for DevComponents.WpfRibbon.RibbonTab (DevComponents WPF Ribbon, not served on NuGet): a
' tab showing its Header above its content, which fills the rest.
Imports System.Windows
Imports System.Windows.Controls

Namespace DevComponents.WpfRibbon

    Public Class RibbonTab
        Inherits HeaderedContentControl

        Public Sub New()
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
