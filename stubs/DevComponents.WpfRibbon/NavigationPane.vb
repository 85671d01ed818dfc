' Stand-in for DevComponents.WpfRibbon.NavigationPane (DevComponents WPF Ribbon): a pane of items
' (PaneItem) of which one is selected, shown with its header above its content. The pane can be
' collapsed to a strip (IsExpanded), raising Collapsed and Expanded; SystemText holds the text the
' collapsed strip shows.
Imports System.Windows
Imports System.Windows.Controls

Namespace DevComponents.WpfRibbon

    Public Class NavigationPane
        Inherits TabControl

        Public Shared ReadOnly ExpandedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("Expanded", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(NavigationPane))
        Public Shared ReadOnly CollapsedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("Collapsed", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(NavigationPane))

        Public Shared ReadOnly IsExpandedProperty As DependencyProperty = DependencyProperty.Register("IsExpanded", GetType(Boolean), GetType(NavigationPane),
            New FrameworkPropertyMetadata(True, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnIsExpandedChanged))

        Public Custom Event Expanded As RoutedEventHandler
            AddHandler(value As RoutedEventHandler)
                [AddHandler](ExpandedEvent, value)
            End AddHandler
            RemoveHandler(value As RoutedEventHandler)
                [RemoveHandler](ExpandedEvent, value)
            End RemoveHandler
            RaiseEvent(sender As Object, e As RoutedEventArgs)
                [RaiseEvent](e)
            End RaiseEvent
        End Event

        Public Custom Event Collapsed As RoutedEventHandler
            AddHandler(value As RoutedEventHandler)
                [AddHandler](CollapsedEvent, value)
            End AddHandler
            RemoveHandler(value As RoutedEventHandler)
                [RemoveHandler](CollapsedEvent, value)
            End RemoveHandler
            RaiseEvent(sender As Object, e As RoutedEventArgs)
                [RaiseEvent](e)
            End RaiseEvent
        End Event

        ''' <summary>True while the pane shows its items; False while it is collapsed to a strip.</summary>
        Public Property IsExpanded As Boolean
            Get
                Return CBool(GetValue(IsExpandedProperty))
            End Get
            Set(value As Boolean)
                SetValue(IsExpandedProperty, value)
            End Set
        End Property

        ''' <summary>The texts the pane shows of itself.</summary>
        Public ReadOnly Property SystemText As New NavigationPaneSystemText

        Public Sub New()
            TabStripPlacement = Dock.Bottom
        End Sub

        Private Shared Sub OnIsExpandedChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim pane = DirectCast(d, NavigationPane)
            pane.RaiseEvent(New RoutedEventArgs(If(CBool(e.NewValue), ExpandedEvent, CollapsedEvent), pane))
        End Sub

    End Class

    ''' <summary>Stand-in for the navigation pane's texts: the one its collapsed strip shows.</summary>
    Public Class NavigationPaneSystemText
        Public Property CollapsedPaneText As String = ""
    End Class

End Namespace
