' Dialog that searches Twitter for accounts matching an artist name and lets the user pick one.
' Every search goes through SearchForArtist, which cancels the previous CancellationTokenSource
' and starts SearchTwitterForArtistAsync. That method awaits TwitterHandler, builds the result
' collection on the dispatcher and preselects the first user. A search runs on first activation,
' from the command, or on Enter in the name box, and the dialog closes with DialogResult True only
' once SelectedTwitterUser is set.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Markup
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadPlayoutCore5.SmartInfo
Imports LinqToTwitter
Imports Prism.Commands

''' <summary>
''' Interaction logic for SearchForTwitterUserWindow.xaml
''' </summary>
Friend Class SearchForTwitterUserWindow
    Implements INotifyPropertyChanged

#Region "Property Changed"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' The names the setters pass here must match the property names exactly, or bindings will not
    ''' refresh.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub
#End Region

#Region "Other Variables"
    ''' <summary>
    ''' Providing telemetry tracking of events happening in the window
    ''' </summary>
    Private ReadOnly _WindowWatcher As New WindowWatcher(Me)

    Friend Property TwitterHandler As TwitterHandler

    ''' <summary>
    ''' Artist Name property
    ''' </summary>
    ''' <remarks>The Artist Name is set in the constructor of the window and used as the Twitter search term</remarks>
    Private _ArtistName As String
    ''' <summary>
    ''' A null backing field always takes the new value and notifies, even when that value is also
    ''' Nothing. String.Equals is case-sensitive, so changing "abc" to "ABC" counts as a change.
    ''' </summary>
    Public Property ArtistName As String
        Get
            Return _ArtistName
        End Get
        Set(value As String)
            If _ArtistName Is Nothing OrElse Not _ArtistName.Equals(value) Then
                _ArtistName = value
                NotifyPropertyChanged("ArtistName")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Starts at InProgress, so the view shows a search in progress before the first automatic
    ''' search begins.
    ''' </summary>
    Private _TwitterInfoLevel As SmartInfoItem.InformationLevelEnum = SmartInfoItem.InformationLevelEnum.InProgress
    <DataMember(EmitDefaultValue:=False)>
    Public Property TwitterInfoLevel As SmartInfoItem.InformationLevelEnum
        Get
            Return _TwitterInfoLevel
        End Get
        Set(value As SmartInfoItem.InformationLevelEnum)
            If Not _TwitterInfoLevel.Equals(value) Then
                _TwitterInfoLevel = value
                NotifyPropertyChanged("TwitterInfoLevel")
            End If
        End Set
    End Property


    Private _SelectedTwitterUser As TwitterUserItemClass
    <DataMember(EmitDefaultValue:=False)>
    Public Property SelectedTwitterUser As TwitterUserItemClass
        Get
            Return _SelectedTwitterUser
        End Get
        Set(value As TwitterUserItemClass)
            If _SelectedTwitterUser Is Nothing OrElse Not _SelectedTwitterUser.Equals(value) Then
                _SelectedTwitterUser = value
                NotifyPropertyChanged("SelectedTwitterUser")
                ' TwitterScreenName has no setter and is computed from the selected user, so it
                ' must be notified here as well.
                NotifyPropertyChanged("TwitterScreenName")
            End If
        End Set
    End Property

    Public ReadOnly Property TwitterScreenName As String
        Get
            If _SelectedTwitterUser IsNot Nothing Then
                Return _SelectedTwitterUser.ScreenName
            Else
                Return ""
            End If
        End Get
    End Property

    Private _TwitterUserSearchResults As ObservableCollection(Of TwitterUserItemClass)
    <DataMember(EmitDefaultValue:=False)>
    Public Property TwitterUserSearchResults() As ObservableCollection(Of TwitterUserItemClass)
        Get
            Return _TwitterUserSearchResults
        End Get
        Set(value As ObservableCollection(Of TwitterUserItemClass))
            ' ObservableCollection.Equals compares references, so assigning a new collection
            ' always notifies, even when its contents are identical.
            If _TwitterUserSearchResults Is Nothing OrElse Not _TwitterUserSearchResults.Equals(value) Then
                _TwitterUserSearchResults = value
                NotifyPropertyChanged("TwitterUserSearchResults")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Source for the latest search. It is Nothing until the first search and is replaced by each
    ''' call to SearchForArtist.
    ''' </summary>
    Private _CancelSource As CancellationTokenSource
#End Region

#Region "Commands"
    ''' <summary>
    ''' Search for Artist on Twitter
    ''' </summary>
    Private _SearchForArtistCommand As New DelegateCommand(AddressOf SearchForArtist)
    Public ReadOnly Property SearchForArtistCommand As DelegateCommand
        Get
            Return _SearchForArtistCommand
        End Get
    End Property

    Private Sub SearchForArtist()
        ' The search term is recorded before starting, so each trigger is tracked: the command,
        ' the Enter key and the first activation.
        _WindowWatcher.TrackEvent("SearchTwitterForUser", GetPropertiesFromPairsArray(New String() {"artistName", ArtistName}), Nothing)

        ' A new source is created for every search, and the previous one is cancelled.
        If _CancelSource IsNot Nothing Then _CancelSource.Cancel()
        _CancelSource = New CancellationTokenSource
        ' SearchTwitterForArtistAsync is an Async Sub, so this call returns at its first Await and
        ' does not wait for results.
        SearchTwitterForArtistAsync(_CancelSource.Token, False)
    End Sub
#End Region

#Region "Event Handlers"
    Private Sub ListBox_OnTargetUpdated(sender As Object, e As System.Windows.Data.DataTransferEventArgs)
        Dim listBox As ListBox = TryCast(sender, ListBox)
        'Scroll to the first result item when the list is updated
        If listBox IsNot Nothing AndAlso listBox.Items.Count > 0 Then
            listBox.ScrollIntoView(listBox.Items(0))
        End If
    End Sub

    Private Sub TwitterUserItem_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        ' The user comes from the clicked item's DataContext, and a DataContext that is not a
        ' TwitterUserItemClass is ignored.
        Dim twitterUserItem As TwitterUserItemClass = TryCast(TryCast(sender, ListBoxItem).DataContext, TwitterUserItemClass)
        If twitterUserItem IsNot Nothing Then
            SelectedTwitterUser = twitterUserItem

            ' Setting DialogResult closes a window shown with ShowDialog and returns True, with
            ' the double-clicked user as the selection.
            DialogResult = True
        End If
    End Sub

    Private Sub OkButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles OkButton.Click
        ' Without a selection the dialog stays open. An empty or never-filled result list gets the
        ' suggestion to search again; otherwise the user is told to select one.
        If SelectedTwitterUser Is Nothing Then
            If TwitterUserSearchResults Is Nothing OrElse TwitterUserSearchResults.Count = 0 Then
                MessageBox.Show("There are no Twitter accounts listed, try entering a different search term in the textbox at the top and clicking the Search button", ___BRGeneral.GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Else
                MessageBox.Show("You must select the correct Twitter User", ___BRGeneral.GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)

            End If
            Exit Sub
        End If

        _WindowWatcher.UserClickedOk()

        DialogResult = True
    End Sub

    Private Sub CancelButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles CancelButton.Click
        ' Only records the cancel; this handler does not set DialogResult itself.
        _WindowWatcher.UserClickedCancel()
    End Sub
#End Region

#Region "Constructors"
    Private Sub New()
        InitializeComponent()
    End Sub

    Friend Sub New(ByVal handler As TwitterHandler, ByVal artist As String)
        InitializeComponent()

        Me.TwitterHandler = handler
        Me.ArtistName = artist
    End Sub
#End Region

#Region "Window Methods"
    Private _UsersLoaded As Boolean = False
    ''' <summary>
    ''' Activated fires each time the window regains focus, so _UsersLoaded limits the automatic
    ''' search to the first activation. For example, after a failed search the results stay Nothing,
    ''' but switching away and back does not search again.
    ''' </summary>
    Private Sub SearchForTwitterUser_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        If _TwitterUserSearchResults Is Nothing And Not _UsersLoaded Then
            _UsersLoaded = True

            SearchForArtist()
        End If
    End Sub

    Private Sub ArtistNameTextBox_PreviewKeyDown(sender As System.Object, e As System.Windows.Input.KeyEventArgs) Handles ArtistNameTextBox.PreviewKeyDown
        ' Marking the key handled keeps Enter from going any further, then a search runs with the
        ' current name.
        If e.Key = Key.Enter Or e.Key = Key.Return Then
            e.Handled = True

            SearchForArtist()
        End If
    End Sub

    Private Sub SearchForTwitterUserWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' The window takes the current thread culture as its XAML language, so bindings format
        ' values by that culture instead of the WPF default.
        Language = XmlLanguage.GetLanguage(Thread.CurrentThread.CurrentCulture.Name)
        HelperWpf.RemoveWindowControlBoxes(Me)

    End Sub

    Private Async Sub SearchTwitterForArtistAsync(ct As CancellationToken, silentMode As Boolean)
        ' Old results are cleared first, so the list empties as soon as a new search starts.
        TwitterUserSearchResults = Nothing
        ' VB string comparison treats Nothing as equal to "", so a missing or empty name sets
        ' NotStarted and skips the search, leaving the results Nothing.
        If ArtistName = "" Then
            TwitterInfoLevel = SmartInfoItem.InformationLevelEnum.NotStarted
        Else
            TwitterInfoLevel = SmartInfoItem.InformationLevelEnum.InProgress

            ' The token is not passed to TwitterHandler, so a superseded search still runs to
            ' completion and its result is only discarded afterwards.
            Dim searchList = Await TwitterHandler.GetUserSearchResultsAsync(ArtistName, 40, silentMode)

            ' A cancelled search leaves the window to the newer search. A null list and an empty
            ' list are shown as RetrievalFailed. The token is only checked after the search has
            ' returned.
            If ct.IsCancellationRequested Then Exit Sub
            If searchList Is Nothing OrElse searchList.Count = 0 Then
                TwitterInfoLevel = SmartInfoItem.InformationLevelEnum.RetrievalFailed
            Else
                ' Dispatcher.Invoke runs the builder synchronously on the application's UI thread,
                ' where the bound collection and properties are changed.
                Application.Current.Dispatcher.Invoke(Function()
                                                          Dim updateList As New ObservableCollection(Of TwitterUserItemClass)
                                                          Try
                                                              For Each item In searchList
                                                                  Dim twitterName As New TwitterUserItemClass(item)
                                                                  updateList.Add(twitterName)

                                                              Next
                                                          Catch ex As Exception
                                                              ' If building any item throws, the partial list is
                                                              ' dropped. The results then stay Nothing and
                                                              ' TwitterInfoLevel stays at InProgress.
                                                              Return False
                                                          End Try

                                                          ' The list is filled before it is assigned, so
                                                          ' bindings see one property change instead of one
                                                          ' notification per added item.
                                                          TwitterUserSearchResults = updateList
                                                          TwitterInfoLevel = SmartInfoItem.InformationLevelEnum.RetrievalSucceeded

                                                          ' The first result is preselected so OK works
                                                          ' without an explicit choice. The list cannot be
                                                          ' empty here because searchList had at least one
                                                          ' item.
                                                          SelectedTwitterUser = TwitterUserSearchResults.FirstOrDefault
                                                          Return True
                                                      End Function)

            End If
        End If

    End Sub

#End Region

End Class
