' Stand-in for the XAML namespace of gong-wpf-dragdrop.
Imports System.Windows.Markup

<Assembly: XmlnsDefinition("urn:gong-wpf-dragdrop", "GongSolutions.Wpf.DragDrop")>
<Assembly: XmlnsPrefix("urn:gong-wpf-dragdrop", "dd")>
