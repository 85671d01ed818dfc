Option Explicit On
Option Strict On
Option Infer On

Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

''' <summary>
''' Binding converter reporting whether the bound item container is the last one of its owning
''' ItemsControl; it converts one way only.
''' </summary>
Public Class IsLastItemInContainerConverter
    Implements IValueConverter

    Function Convert(ByVal value As Object, _
                     ByVal targetType As Type, _
                     ByVal parameter As Object, _
                     ByVal culture As CultureInfo) _
                 As Object Implements IValueConverter.Convert

        ' The bound value must be the container element itself; anything else fails this
        ' DirectCast.
        Dim container As DependencyObject = DirectCast(value, DependencyObject)

        Dim itemsControl As ItemsControl = ItemsControl.ItemsControlFromItemContainer(container)
        If itemsControl Is Nothing Then
            Return False
        Else
            Dim index As Integer = itemsControl.ItemContainerGenerator.IndexFromContainer(container)
            ' With 5 items the container at index 4 gives True; a container the generator does not
            ' know yields -1, which also gives True when Items is empty.
            Return index = itemsControl.Items.Count - 1
        End If
    End Function

    Function ConvertBack(ByVal value As Object, _
                         ByVal targetType As Type, _
                         ByVal parameter As Object, _
                         ByVal culture As CultureInfo) _
                  As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class ' IsLastItemInContainerConverter
