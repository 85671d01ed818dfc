' Stand-in for DevComponents.WpfRibbon.PaneItem (DevComponents WPF Ribbon): one item of a
' NavigationPane: its Header on its tab, its Image (the item's picture) kept, its content shown
' while it is selected.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Namespace DevComponents.WpfRibbon

    Public Class PaneItem
        Inherits TabItem

        Public Shared ReadOnly ImageProperty As DependencyProperty = DependencyProperty.Register("Image", GetType(ImageSource), GetType(PaneItem), New PropertyMetadata(Nothing))

        ''' <summary>The item's picture.</summary>
        Public Property Image As ImageSource
            Get
                Return CType(GetValue(ImageProperty), ImageSource)
            End Get
            Set(value As ImageSource)
                SetValue(ImageProperty, value)
            End Set
        End Property

    End Class

End Namespace
