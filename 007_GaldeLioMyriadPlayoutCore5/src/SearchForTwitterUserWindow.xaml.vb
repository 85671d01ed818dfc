' A dialog for finding and picking the Twitter account of an artist, which binds to its own
' properties through INotifyPropertyChanged. A search starts on the first activation, on Enter in
' the name box, or through the command. Each new search cancels the previous token and hands a new
' one to the async search in the partial class. The dialog closes with a true result only after a
' user is selected, by OK or by double-click. The window watcher records the search and the OK and
' Cancel clicks.
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports Prism.Commands

Partial Friend Class SearchForTwitterUserWindow
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Private ReadOnly _WindowWatcher As New Common5.Metrics.WindowWatcher(Me)
    Friend Property TwitterHandler As TwitterHandler

    Private _ArtistName As String

    Public Property ArtistName As String
        Get
            Return _ArtistName
        End Get
        Set(value As String)
            ' While the stored value is Nothing, any assignment raises the change, even another
            ' Nothing. Otherwise an equal string, compared case-sensitively, is skipped.
            If _ArtistName Is Nothing OrElse Not _ArtistName.Equals(value) Then
                _ArtistName = value
                NotifyPropertyChanged("ArtistName")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Starts at Loading, so the dialog shows a loading state until the first search sets a real
    ''' status.
    ''' </summary>
    Private _TwitterInfoLevel As SmartInfo.SmartInfoItem.InformationLevelEnum = SmartInfo.SmartInfoItem.InformationLevelEnum.Loading

    <Runtime.Serialization.DataMember(EmitDefaultValue:=False)> _
    Public Property TwitterInfoLevel As SmartInfo.SmartInfoItem.InformationLevelEnum
        Get
            Return _TwitterInfoLevel
        End Get
        Set(value As SmartInfo.SmartInfoItem.InformationLevelEnum)
            If Not _TwitterInfoLevel.Equals(value) Then
                _TwitterInfoLevel = value
                NotifyPropertyChanged("TwitterInfoLevel")
            End If
        End Set
    End Property

    Private _SelectedTwitterUser As SmartInfo.TwitterUserItemClass

    <Runtime.Serialization.DataMember(EmitDefaultValue:=False)> _
    Public Property SelectedTwitterUser As SmartInfo.TwitterUserItemClass
        Get
            Return _SelectedTwitterUser
        End Get
        Set(value As SmartInfo.TwitterUserItemClass)
            ' TwitterScreenName is also raised here, because it is computed from the selection.
            If _SelectedTwitterUser Is Nothing OrElse Not _SelectedTwitterUser.Equals(value) Then
                _SelectedTwitterUser = value
                NotifyPropertyChanged("SelectedTwitterUser")
                NotifyPropertyChanged("TwitterScreenName")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns an empty string rather than Nothing when no user is selected.
    ''' </summary>
    Public ReadOnly Property TwitterScreenName As String
        Get
            If _SelectedTwitterUser IsNot Nothing Then
                Return _SelectedTwitterUser.ScreenName
            End If

            Return ""
        End Get
    End Property

    Private _TwitterUserSearchResults As ObjectModel.ObservableCollection(Of SmartInfo.TwitterUserItemClass)

    <Runtime.Serialization.DataMember(EmitDefaultValue:=False)> _
    Public Property TwitterUserSearchResults As ObjectModel.ObservableCollection(Of SmartInfo.TwitterUserItemClass)
        Get
            Return _TwitterUserSearchResults
        End Get
        Set(value As ObjectModel.ObservableCollection(Of SmartInfo.TwitterUserItemClass))
            ' The collection has reference equality, so assigning the same instance again raises
            ' nothing, while any new collection always notifies.
            If _TwitterUserSearchResults Is Nothing OrElse Not _TwitterUserSearchResults.Equals(value) Then
                _TwitterUserSearchResults = value
                NotifyPropertyChanged("TwitterUserSearchResults")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Holds the source for the newest search and is replaced on every search.
    ''' </summary>
    Private _CancelSource As CancellationTokenSource

    Private _SearchForArtistCommand As New DelegateCommand(AddressOf SearchForArtist)

    Public ReadOnly Property SearchForArtistCommand As DelegateCommand
        Get
            Return _SearchForArtistCommand
        End Get
    End Property


    Private Sub SearchForArtist()
        _WindowWatcher.TrackEvent("SearchTwitterForUser", Common5.Metrics.GetPropertiesFromPairsArray({"artistName", ArtistName}), Nothing)

        ' Cancelling the earlier token makes that search discard its outcome when its lookup
        ' returns, so only the newest search updates the window. The call below is not awaited, so
        ' this method returns while the lookup runs.
        If _CancelSource IsNot Nothing Then _CancelSource.Cancel()
        _CancelSource = New CancellationTokenSource
        SearchTwitterForArtistAsync(_CancelSource.Token)
    End Sub

    Private Sub ListBox_OnTargetUpdated(sender As Object, e As DataTransferEventArgs)
        Dim lst = TryCast(sender, ListBox)
        ' Scrolls back to the first entry when a binding target update is reported, so a new
        ' result set starts at the top.
        If lst IsNot Nothing AndAlso lst.Items.Count > 0 Then
            lst.ScrollIntoView(lst.Items(0))
        End If
    End Sub

    Private Sub TwitterUserItem_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        ' A double-click takes the item's data context as the selection and closes with a true
        ' result in one step, without the checks the OK button makes.
        Dim userItem = TryCast(TryCast(sender, ListBoxItem).DataContext, SmartInfo.TwitterUserItemClass)
        If userItem IsNot Nothing Then
            SelectedTwitterUser = userItem

            DialogResult = True
        End If
    End Sub

    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        ' The message depends on whether there is anything to pick: no results at all, or results
        ' with none selected. In both cases the dialog stays open.
        If SelectedTwitterUser Is Nothing Then
            If TwitterUserSearchResults Is Nothing OrElse TwitterUserSearchResults.Count = 0 Then
                MessageBox.Show("There are no Twitter accounts listed, try entering a different search term in the textbox at the top and clicking the Search button", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Else
                MessageBox.Show("You must select the correct Twitter User", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
            End If

            Return
        End If

        _WindowWatcher.UserClickedOk()

        DialogResult = True
    End Sub
    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
        ' Only records the click and does not set a dialog result here.
        _WindowWatcher.UserClickedCancel()
    End Sub

    Private Sub New()
        InitializeComponent()
    End Sub
    ''' <summary>
    ''' Outside callers must supply the handler and the artist name, because the parameterless
    ''' constructor is private.
    ''' </summary>
    Friend Sub New(twitterHandler As TwitterHandler, artistName As String)
        InitializeComponent()

        Me.TwitterHandler = twitterHandler
        Me.ArtistName = artistName
    End Sub

    Private _UsersLoaded As Boolean = False

    Private Sub SearchForTwitterUser_Activated(sender As Object, e As EventArgs) Handles MyBase.Activated
        ' Searches automatically only on the first activation while no results exist. The flag
        ' stops a new search each time the window regains focus.
        If _TwitterUserSearchResults Is Nothing And Not _UsersLoaded Then
            _UsersLoaded = True
            SearchForArtist()
        End If
    End Sub

    Private Sub ArtistNameTextBox_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles ArtistNameTextBox.PreviewKeyDown
        ' Enter and Return are the same WPF key. Marking the key handled stops its further
        ' routing.
        If e.Key = Key.Enter Or e.Key = Key.Return Then
            e.Handled = True
            SearchForArtist()
        End If
    End Sub

    Private Sub SearchForTwitterUserWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        ' Sets the window's Language to the current thread culture, which WPF bindings use when
        ' formatting values.
        Language = Markup.XmlLanguage.GetLanguage(Thread.CurrentThread.CurrentCulture.Name)

        HelperWpf.RemoveWindowControlBoxes(Me)
    End Sub
End Class
