Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadPlayoutCore5.Media.Jump

''' <summary>
''' Edits a jump button's caption, media id and image key. OK needs a caption and, with a database
''' set, a media id it accepts. Delete closes with True and Jump set to Nothing.
''' </summary>
Partial Public Class EditMediaItemJumpWindow
    Inherits Window

    Public Shared ReadOnly JumpProperty As DependencyProperty = DependencyProperty.Register("Jump", GetType(MediaJumpItemViewModel), GetType(EditMediaItemJumpWindow))

    Public Property Jump As MediaJumpItemViewModel
        Get
            Return CType(GetValue(JumpProperty), MediaJumpItemViewModel)
        End Get
        Set(value As MediaJumpItemViewModel)
            SetValue(JumpProperty, value)
        End Set
    End Property

    ''' <summary>The database whose media ids the jump may name.</summary>
    Public Property Database As MyriadDatabase

    ''' <summary>The user editing the jump set.</summary>
    Public Property CurrentUser As MyriadUser

    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs)
        Dim item = Jump?.JumpItem
        If item Is Nothing OrElse String.IsNullOrWhiteSpace(item.Caption) Then
            MessageBox.Show(Me, "Please enter a caption for the jump button.", Title, MessageBoxButton.OK, MessageBoxImage.Exclamation)
        ElseIf Database?.Media IsNot Nothing AndAlso Not Database.Media.IsMediaIdValid(item.MediaId) Then
            MessageBox.Show(Me, String.Format("{0} is not a valid Media ID.", item.MediaId), Title, MessageBoxButton.OK, MessageBoxImage.Exclamation)
        Else
            DialogResult = True
        End If
    End Sub

    Private Sub DeleteButton_Click(sender As Object, e As RoutedEventArgs)
        Jump = Nothing
        DialogResult = True
    End Sub

End Class
