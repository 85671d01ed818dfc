Imports System.Windows

''' <summary>
''' Shows which SQL Server holds the Directory Database and lets the user choose and test another.
''' </summary>
Public Class DirectoryLocationWindow

    Private _ViewModel As DirectoryLocationViewModel
    Public Property ViewModel As DirectoryLocationViewModel
        Get
            Return _ViewModel
        End Get
        Set(value As DirectoryLocationViewModel)
            _ViewModel = value
            DataContext = value
        End Set
    End Property

    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        DialogResult = True
    End Sub

End Class
