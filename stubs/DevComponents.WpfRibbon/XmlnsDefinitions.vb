' Stand-in for the XAML namespace mapping of the DevComponents WPF controls (not served on NuGet).
Imports System.Windows.Markup

<Assembly: XmlnsDefinition("http://schemas.devcomponents.com/winfx/2006/xaml/presentation", "DevComponents.WpfRibbon")>
