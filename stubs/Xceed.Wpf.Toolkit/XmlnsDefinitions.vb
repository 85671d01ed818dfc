' Stand-in for the Xceed Extended WPF Toolkit (not served on NuGet): the XAML namespace URI the
' project's windows use for the toolkit's controls.
Imports System.Windows.Markup

<Assembly: XmlnsDefinition("http://schemas.xceed.com/wpf/xaml/toolkit", "Xceed.Wpf.Toolkit")>
<Assembly: XmlnsDefinition("http://schemas.xceed.com/wpf/xaml/toolkit", "Xceed.Wpf.Toolkit.Primitives")>
<Assembly: XmlnsPrefix("http://schemas.xceed.com/wpf/xaml/toolkit", "xctk")>
