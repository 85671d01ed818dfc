Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' The printed page of a contact: a title over rows of caption and value.
''' </summary>
Public Class ContactPrintControl

    ''' <summary>Adds a row with the caption in bold beside its value.</summary>
    Public Sub AddItem(caption As String, value As String)
        Dim row As Integer = ItemsGrid.RowDefinitions.Count
        ItemsGrid.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        Dim captionBlock As New TextBlock With {.Text = caption, .FontWeight = FontWeights.Bold, .Margin = New Thickness(0, 2, 8, 2)}
        Dim valueBlock As New TextBlock With {.Text = If(value, ""), .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 2, 0, 2)}
        Grid.SetRow(captionBlock, row)
        Grid.SetRow(valueBlock, row)
        Grid.SetColumn(valueBlock, 1)
        ItemsGrid.Children.Add(captionBlock)
        ItemsGrid.Children.Add(valueBlock)
    End Sub

End Class
