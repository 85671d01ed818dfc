' Stand-in for the XAML namespace mapping of the Xceed Extended WPF Toolkit (not served on NuGet).
Imports System.Windows.Markup

<Assembly: XmlnsDefinition("http://schemas.xceed.com/wpf/xaml/toolkit", "Xceed.Wpf.Toolkit")>
<Assembly: XmlnsPrefix("http://schemas.xceed.com/wpf/xaml/toolkit", "xctk")>
