' Stand-in for the XAML namespace of the Xceed Extended WPF Toolkit.
Imports System.Windows.Markup

<Assembly: XmlnsDefinition("http://schemas.xceed.com/wpf/xaml/toolkit", "Xceed.Wpf.Toolkit")>
<Assembly: XmlnsPrefix("http://schemas.xceed.com/wpf/xaml/toolkit", "xctk")>
