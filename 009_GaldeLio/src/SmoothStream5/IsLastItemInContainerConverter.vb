' Tells a binding whether an item container is the last one in its owning ItemsControl by
' comparing the container's generator index with the item count, so a template can treat the final
' entry differently.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

Namespace SmoothStream5
Public Class IsLastItemInContainerConverter
  Implements IValueConverter

  Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object _
    Implements IValueConverter.Convert
    Dim container As DependencyObject = DirectCast(value, DependencyObject)

    Dim owner = ItemsControl.ItemsControlFromItemContainer(container)

    ' A container not hosted by any ItemsControl reports False rather than failing.
    If owner Is Nothing Then Return False

    Return owner.ItemContainerGenerator.IndexFromContainer(container) = owner.Items.Count - 1
  End Function

  Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) _
    As Object Implements IValueConverter.ConvertBack
    Throw New NotImplementedException()
  End Function
End Class
End Namespace
