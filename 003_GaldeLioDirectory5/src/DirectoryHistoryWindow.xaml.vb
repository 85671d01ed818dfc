' A window that shows a directory history through a DirectoryHistoryViewModel. Setting ViewModel
' also adopts that view model's DirectoryDatabase, and the database's DirectoryClosed and
' ContactLogout events close the window. On load, the window takes the thread's culture for its
' language and awaits the view model's initialisation, reporting any failure with ReportError.
' SearchCommand passes searches to the view model, and Escape closes the window.
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Input
Imports Prism.Commands

''' <summary>
''' Interaction logic for DirectoryHistoryWindow.xaml
''' </summary>
Public Class DirectoryHistoryWindow
    Implements INotifyPropertyChanged

#Region "INotifyPropertyChanged Implementation"
    'Event to trigger when a property has been changed
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    'Method to assign when a prop is been changed by the app code
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub
#End Region

#Region "Commands"
    ''' <summary>
    ''' The command is built when the field is initialised, so it exists before any ViewModel is
    ''' set; until then SearchDirectory does nothing.
    ''' </summary>
    Public Property SearchCommand As DelegateCommand = New DelegateCommand(AddressOf SearchDirectory)

    Private Sub SearchDirectory()
        If Me.ViewModel IsNot Nothing Then
            Me.ViewModel.SearchDirectory()
        End If
    End Sub

#End Region

#Region "DirectoryDatabase Property"
    ''' <summary>
    ''' With WithEvents, assigning a new database unhooks these handlers from the old one, so only
    ''' the current database can close the window.
    ''' </summary>
    WithEvents _DirectoryDatabase As DirectoryDatabase
    Private Sub _DirectoryDatabase_DirectoryClosed(sender As Object, e As EventArgs) Handles _DirectoryDatabase.DirectoryClosed
        Close()
    End Sub
    Private Sub _DirectoryDatabase_ContactLogout(sender As Object, e As EventArgs) Handles _DirectoryDatabase.ContactLogout
        Me.Close()
    End Sub

    Public Property DirectoryDatabase As DirectoryDatabase
        Get
            Return _DirectoryDatabase
        End Get
        Set(ByVal value As DirectoryDatabase)
            ' When the field is Nothing, any value is stored and notified. Otherwise, a new value
            ' is stored only if Equals reports a difference.
            If _DirectoryDatabase Is Nothing OrElse Not _DirectoryDatabase.Equals(value) Then
                _DirectoryDatabase = value
                NotifyPropertyChanged("DirectoryDatabase")
            End If
        End Set
    End Property
#End Region

#Region "View Model Property"
    Private _ViewModel As DirectoryHistoryViewModel
    Public Property ViewModel() As DirectoryHistoryViewModel
        Get
            Return _ViewModel
        End Get
        Set(ByVal value As DirectoryHistoryViewModel)
            If _ViewModel Is Nothing OrElse Not _ViewModel.Equals(value) Then
                _ViewModel = value
                NotifyPropertyChanged("ViewModel")
                ' This reads from the new value, so the value must not be Nothing here.
                Me.DirectoryDatabase = _ViewModel.DirectoryDatabase
            End If
        End Set
    End Property
#End Region

    Private Async Sub DirectoryHistoryWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Bindings then format dates and numbers with the thread's culture instead of WPF's
        ' default language.
        Me.Language = Windows.Markup.XmlLanguage.GetLanguage(Thread.CurrentThread.CurrentCulture.Name)

        ' The lists of choices are read as the window opens, before any search.
        If Me.ViewModel IsNot Nothing Then
            ' An exception escaping an Async Sub handler cannot be caught by its caller, so it is
            ' caught here.
            Try
                Await Me.ViewModel.InitialiseAsync(False)
            Catch ex As Exception
                ReportError("reading the Directory history choices", ex, False)
            End Try
        End If
    End Sub

    Private Sub DirectoryHistoryWindow_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        Select Case e.Key
            Case Input.Key.Escape
                'Close on esc key click
                e.Handled = True
                Me.Close()
            Case Else
        End Select
    End Sub

End Class
