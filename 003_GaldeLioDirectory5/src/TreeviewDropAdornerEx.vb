' Shows a drop preview over the header text of the TreeView item under the pointer. For a
' TreeViewItem target it builds a small header off screen: a dark border holding an icon and the
' target Category's description. GetImageFromElement lays this header out and turns it into a
' bitmap. OnRender then draws that bitmap over the target's header text area, in the adorned
' element's coordinates.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports GongSolutions.Wpf.DragDrop

Class TreeviewDropAdornerEx
    Inherits DropTargetAdorner
    Public Sub New(adornedElement As UIElement, dropinfo As DropInfo)
        MyBase.New(adornedElement, dropinfo)
    End Sub

    Protected Overrides Sub OnRender(ByVal drawingContext As DrawingContext)

        ' Show the targeted item underneath the caret.
        ' https://stackoverflow.com/questions/8695788/drag-a-treeviewitem-resulting-in-a-custom-drawn-effect

        Dim tvi As TreeViewItem = TryCast(DropInfo.VisualTargetItem, TreeViewItem)

        If tvi IsNot Nothing Then
            ' TargetItem is the bound data item rather than the container, and its Description
            ' becomes the preview text.
            Dim cat As Category = TryCast(DropInfo.TargetItem, Category)

            Dim headerOfTreeviewItem As DependencyObject = VisualTreeHelper.GetChild(tvi, 0)
            'headerOfTreeviewItem Is Grid and should have 2 children: The presenter/image/icon (0) and the text/headertext (1).

            Dim itemContainerHeader As New Border

            itemContainerHeader.Background = SystemColors.ControlDarkBrush
            Dim itemHeader As New StackPanel() With {.Orientation = Orientation.Horizontal, .MinHeight = 20}
            itemContainerHeader.Child = itemHeader

            Dim icon As Image = New Image()
            ' The pack URI loads an image resource from the named assembly, and a new BitmapImage
            ' is created on every render.
            icon.Source = New BitmapImage(New Uri("pack://application:,,,/GaldeLio.Directory5;component/Resources/Images/Person16px.png"))
            icon.Width = 16
            icon.Height = 16
            ' DownOnly lets a larger source shrink into 16x16 but never enlarges a smaller one.
            icon.StretchDirection = StretchDirection.DownOnly
            icon.VerticalAlignment = VerticalAlignment.Center
            itemHeader.Children.Add(icon)

            Dim txt As TextBlock = New TextBlock()
            txt.Foreground = Brushes.Black
            txt.Text = cat.Description
            txt.TextWrapping = TextWrapping.NoWrap
            ' NoWrap with CharacterEllipsis keeps the description on one line and trims overflow
            ' with an ellipsis.
            txt.TextTrimming = TextTrimming.CharacterEllipsis
            txt.Margin = New Thickness(5, 0, 5, 0)
            txt.VerticalAlignment = VerticalAlignment.Center
            itemHeader.Children.Add(txt)

            Dim targetElement As Visual = VisualTreeHelper.GetChild(headerOfTreeviewItem, 1)

            ' Get the bounds of the effective drop area.
            Dim visualUIElement As UIElement = targetElement
            ' The composed header has no parent, so it must be measured and arranged here first;
            ' otherwise its DesiredSize stays zero and nothing would render.
            Dim finalImage As ImageSource = GetImageFromElement(itemContainerHeader)
            Dim adornedElementRect As New Rect(visualUIElement.TranslatePoint(New Point(), AdornedElement), VisualTreeHelper.GetDescendantBounds(targetElement).Size)
            ' DrawImage stretches the bitmap to the rectangle, so the preview scales to the target
            ' header's size, not its own size.
            drawingContext.DrawImage(finalImage, adornedElementRect)
        End If
    End Sub

    ''' <summary>
    ''' Measuring with infinite space gives the element its natural size, and arranging at the
    ''' origin fixes that layout. The bitmap is then sized in pixels at 96 DPI, with CInt rounding,
    ''' so a width of 83.6 becomes 84.
    ''' </summary>
    Private Function GetImageFromElement(element As FrameworkElement, Optional ByVal IsInUiTree As Boolean = True) As System.Windows.Media.ImageSource
        If IsInUiTree Then
            element.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
            element.Arrange(New Rect(New Point(), element.DesiredSize))
        End If

        'this part goes to make it an image
        Dim bmpCopied = New RenderTargetBitmap(CInt(element.DesiredSize.Width), CInt(element.DesiredSize.Height), 96, 96, PixelFormats.Pbgra32)
        ' Render draws the element using its arranged layout into the bitmap, which is then
        ' returned as the ImageSource.
        bmpCopied.Render(element)
        Return bmpCopied
    End Function

End Class
