' Stand-in for Xceed.Wpf.Toolkit.MaterialToast (Xceed Extended WPF Toolkit): a short message shown
' over an element, at the edge its location names, that closes itself after DisplayTime (or on a
' click when HideOnClick is set).
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.Windows.Threading

Namespace Xceed.Wpf.Toolkit

    Public Enum MaterialToastLocationEnum
        TopCenter
        BottomCenter
        Center
    End Enum

    Public Class MaterialToast
        Inherits ContentControl

        Private ReadOnly _Target As UIElement
        Private ReadOnly _Location As MaterialToastLocationEnum
        Private ReadOnly _Popup As New Popup With {.AllowsTransparency = True, .StaysOpen = True}

        Public Sub New(target As UIElement, location As MaterialToastLocationEnum)
            _Target = target
            _Location = location
            Background = New SolidColorBrush(Color.FromRgb(&H33, &H33, &H33))
            Foreground = Brushes.White
            Padding = New Thickness(12, 6, 12, 6)
        End Sub

        Public Property SlidingDirection As Orientation = Orientation.Vertical
        Public Property DisplayTime As TimeSpan = TimeSpan.FromSeconds(3)
        Public Property HideOnClick As Boolean = True
        Public Property IsCloseButtonVisible As Boolean
        Public Property CornerRadius As CornerRadius

        ''' <summary>Shows the message over the target, placed by the location, until DisplayTime has passed</summary>
        Public Sub ShowToast()
            Dim panel As New DockPanel
            If IsCloseButtonVisible Then
                Dim closeButton As New Button With {.Content = "×", .Margin = New Thickness(8, 0, 0, 0), .Padding = New Thickness(4, 0, 4, 0)}
                AddHandler closeButton.Click, Sub() HideToast()
                DockPanel.SetDock(closeButton, Dock.Right)
                panel.Children.Add(closeButton)
            End If
            panel.Children.Add(New TextBlock With {.Text = If(Content?.ToString, ""), .Foreground = Foreground, .TextWrapping = TextWrapping.Wrap})
            Dim border As New Border With {.Background = Background, .CornerRadius = CornerRadius, .Padding = Padding, .Child = panel}
            If HideOnClick Then AddHandler border.MouseLeftButtonUp, Sub() HideToast()
            _Popup.Child = border
            _Popup.PlacementTarget = _Target
            _Popup.Placement = PlacementMode.Custom
            _Popup.CustomPopupPlacementCallback = AddressOf PlacePopup
            _Popup.PopupAnimation = If(SlidingDirection = Orientation.Vertical, PopupAnimation.Slide, PopupAnimation.Fade)
            _Popup.IsOpen = True
            Dim timer As New DispatcherTimer With {.Interval = DisplayTime}
            AddHandler timer.Tick, Sub()
                                       timer.Stop()
                                       HideToast()
                                   End Sub
            timer.Start()
        End Sub

        Public Sub HideToast()
            _Popup.IsOpen = False
        End Sub

        Private Function PlacePopup(popupSize As Size, targetSize As Size, offset As Point) As CustomPopupPlacement()
            Dim x As Double = (targetSize.Width - popupSize.Width) / 2
            Dim y As Double
            Select Case _Location
                Case MaterialToastLocationEnum.TopCenter : y = 8
                Case MaterialToastLocationEnum.Center : y = (targetSize.Height - popupSize.Height) / 2
                Case Else : y = targetSize.Height - popupSize.Height - 8
            End Select
            Return {New CustomPopupPlacement(New Point(x, y), PopupPrimaryAxis.None)}
        End Function

    End Class

End Namespace
