' Shows a contact list in a window backed by a directory database. The constructor builds a view
' model from the database. Loading then happens either through an explicit InitialiseAsync call or
' in the Loaded handler, which loads only if the view model is not yet initialised. User actions
' are not acted on here but re-raised as window events carrying DirectoryEventArgs, so the
' window's owner decides how to open or create contacts. The only-show-users toggle writes into
' the view model and then asks the embedded contact view to refresh.
Imports System.ComponentModel
Imports System.Windows
Imports Prism.Commands

Public Class ContactCollectionWindow
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Public Event ContactDoubleClicked(ByVal sender As Object, ByVal e As DirectoryEventArgs)

    Public Event OnCreateNewContact(ByVal sender As Object, ByVal e As DirectoryEventArgs)

    Public Event OpenContact(ByVal sender As Object, ByVal e As DirectoryEventArgs)

    Public Event OpenNewContact(ByVal sender As Object, ByVal e As DirectoryEventArgs)
    Public Property DirectoryDatabase As DirectoryDatabase
        Get
            Return _DirectoryDatabase
        End Get
        Set(value As DirectoryDatabase)
            ' A Nothing current value always counts as a change, so notification fires even when
            ' Nothing is assigned over Nothing; otherwise it fires only for an unequal value.
            If _DirectoryDatabase Is Nothing OrElse Not _DirectoryDatabase.Equals(value) Then
                _DirectoryDatabase = value
                NotifyPropertyChanged("DirectoryDatabase")
            End If
        End Set
    End Property
    Private _DirectoryDatabase As DirectoryDatabase

    Public Property ViewModel As ContactCollectionViewModel
        Get
            Return _ViewModel
        End Get
        Set(value As ContactCollectionViewModel)
            If _ViewModel Is Nothing OrElse Not _ViewModel.Equals(value) Then
                _ViewModel = value
                NotifyPropertyChanged("ViewModel")
            End If
        End Set
    End Property

    Private _ViewModel As ContactCollectionViewModel

    Public Sub New(ByVal directoryDb As DirectoryDatabase)
        InitializeComponent()
        ' Assigning the field rather than the property raises no DirectoryDatabase notification
        ' during construction.
        _DirectoryDatabase = directoryDb
        Me.ViewModel = New ContactCollectionViewModel(_DirectoryDatabase)
    End Sub

    ''' <summary>
    ''' Lets a caller await loading before showing the window; if it is never called, the Loaded
    ''' handler does the loading instead.
    ''' </summary>
    Public Async Function InitialiseAsync() As Task
        If Me.ViewModel IsNot Nothing Then
            Await Me.ViewModel.InitialiseAsync(False)
        End If
    End Function

    Private Async Sub ContactCollectionWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Sets the window's language from the thread's current culture so bound dates and numbers
        ' format for that culture.
        Me.Language = Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)

        ' The IsInitialised check keeps the view model from loading a second time when
        ' InitialiseAsync has already run.
        If Me.ViewModel IsNot Nothing AndAlso Not Me.ViewModel.IsInitialised Then
            Await Me.ViewModel.InitialiseAsync(False)
        End If
    End Sub

    Private _NewContactCommand As New DelegateCommand(AddressOf CreateNewContact)
    Public ReadOnly Property NewContactCommand As DelegateCommand
        Get
            Return _NewContactCommand
        End Get
    End Property

    ''' <summary>
    ''' The new contact takes its category from the selected category's Reference; with no selection
    ''' the category is left unset.
    ''' </summary>
    Private Sub CreateNewContact()
        Dim newContact As New Contact
        If Me.ViewModel.SelectedCategory IsNot Nothing Then
            newContact.Category = Me.ViewModel.SelectedCategory.Reference
        End If

        RaiseEvent OnCreateNewContact(Me, New DirectoryEventArgs(newContact, 0))
    End Sub

    ''' <summary>
    ''' Forwards the incoming sender and arguments unchanged, so listeners see the inner view as
    ''' sender, not this window.
    ''' </summary>
    Private Sub ContactsView_ContactDoubleClicked(sender As Object, e As DirectoryEventArgs)
        RaiseEvent ContactDoubleClicked(sender, e)
    End Sub

    Private Sub ContactCollectionView_OpenContact(sender As Object, e As DirectoryEventArgs)
        RaiseEvent OpenContact(sender, e)
    End Sub

    Private Sub ContactCollectionView_OpenNewContact(sender As Object, e As DirectoryEventArgs)
        RaiseEvent OpenNewContact(sender, e)
    End Sub

    Private Sub ContactCollectionWindow_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles Me.KeyDown
        Select Case e.Key
            Case Input.Key.Escape
                ' The key is marked handled before the window closes so Escape goes no further.
                e.Handled = True
                Me.Close()
        End Select
    End Sub

    Private Sub ContactCollectionWindow_Activated(sender As Object, e As EventArgs) Handles Me.Activated

    End Sub

    Private Sub OnlyShowUsersCheckButton_Checked(sender As Object, e As RoutedEventArgs) Handles OnlyShowUsersCheckButton.Checked
        If Me.ViewModel IsNot Nothing Then
            ' IsChecked is a nullable Boolean; after it is copied into the filter, the refresh
            ' command reloads the list under the new setting.
            Me.ViewModel.OnlyShowUsers = Me.OnlyShowUsersCheckButton.IsChecked
            Me.TheContactCollectionView.RefreshContactsCommand.Execute()
        End If
    End Sub

    Private Sub OnlyShowUsersCheckButton_Unchecked(sender As Object, e As RoutedEventArgs) Handles OnlyShowUsersCheckButton.Unchecked
        If Me.ViewModel IsNot Nothing Then
            Me.ViewModel.OnlyShowUsers = Me.OnlyShowUsersCheckButton.IsChecked
            Me.TheContactCollectionView.RefreshContactsCommand.Execute()
        End If
    End Sub
End Class
