' Stand-in for Xceed.Wpf.Toolkit.SplitButton (Xceed Extended WPF Toolkit): a button that runs its
' Command when clicked and drops down DropDownContent below itself when IsOpen is set, which a
' right click does.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input

Namespace Xceed.Wpf.Toolkit

    ''' <summary>
    ''' This stub derives from Button, while Xceed's SplitButton derives from DropDownButton.
    ''' </summary>
    Public Class SplitButton
        Inherits Button

        Public Shared ReadOnly IsOpenProperty As DependencyProperty = DependencyProperty.Register(
            "IsOpen", GetType(Boolean), GetType(SplitButton), New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnIsOpenChanged))

        Public Shared ReadOnly DropDownContentProperty As DependencyProperty = DependencyProperty.Register(
            "DropDownContent", GetType(Object), GetType(SplitButton), New PropertyMetadata(Nothing, AddressOf OnDropDownContentChanged))

        Private ReadOnly _Popup As New Popup With {.Placement = PlacementMode.Bottom, .StaysOpen = False}

        Public Sub New()
            _Popup.PlacementTarget = Me
            AddHandler _Popup.Closed, Sub() IsOpen = False
        End Sub

        Public Property IsOpen As Boolean
            Get
                Return CBool(GetValue(IsOpenProperty))
            End Get
            Set(value As Boolean)
                SetValue(IsOpenProperty, value)
            End Set
        End Property

        Public Property DropDownContent As Object
            Get
                Return GetValue(DropDownContentProperty)
            End Get
            Set(value As Object)
                SetValue(DropDownContentProperty, value)
            End Set
        End Property

        Private Shared Sub OnIsOpenChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            DirectCast(d, SplitButton)._Popup.IsOpen = CBool(e.NewValue)
        End Sub

        Private Shared Sub OnDropDownContentChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            DirectCast(d, SplitButton)._Popup.Child = New Border With {
                .Child = TryCast(e.NewValue, UIElement),
                .Background = SystemColors.ControlBrush,
                .BorderBrush = SystemColors.ActiveBorderBrush,
                .BorderThickness = New Thickness(1)
            }
        End Sub

        ''' <summary>
        ''' In this stub a right click toggles the drop-down. Xceed's SplitButton opens it from the
        ''' arrow part beside the button instead.
        ''' </summary>
        Protected Overrides Sub OnMouseRightButtonUp(e As MouseButtonEventArgs)
            MyBase.OnMouseRightButtonUp(e)
            IsOpen = Not IsOpen
            e.Handled = True
        End Sub

    End Class

End Namespace
