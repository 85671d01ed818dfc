' A dialog that searches a Wikipedia suggestion service for an artist name and lets the user pick
' one result page. The first activation runs a search automatically, and later searches come from
' the command or the Enter key. Each search cancels the previous token and starts an async method
' that fetches XML from the lookup URL in the database settings. That method parses the XML into
' result items and updates WikipediaInfoLevel and WikipediaSearchResults, and the bound view
' follows through PropertyChanged. A double-click on a result, or OK once WikipediaPage is
' non-blank, sets DialogResult to True so the caller can read WikipediaPage.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports System.Runtime.Serialization
Imports System.Threading
Imports System.Windows.Markup
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadPlayoutCore5.SmartInfo
Imports GaldeLio.MyriadPlayoutCore5.SmartInfo.SmartInfoItem
Imports Prism.Commands
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input

Friend Class SearchForWikiPageWindow
    Implements INotifyPropertyChanged

#Region "Data Members"

    ''' <summary>
    ''' Receives the tracking events for searches and for the OK and Cancel clicks.
    ''' </summary>
    Private ReadOnly _WindowWatcher As WindowWatcher = New WindowWatcher(Me)

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propName))
    End Sub

    Private _MyriadDatabase As MyriadDatabase

    Private _ArtistName As String
    Public Property ArtistName As String
        Get
            Return _ArtistName
        End Get
        Set
            ' While the field is Nothing, any assignment stores and notifies, even Nothing again;
            ' after that an equal string is ignored and raises no event.
            If _ArtistName Is Nothing OrElse Not _ArtistName.Equals(Value) Then
                _ArtistName = Value
                NotifyPropertyChanged("ArtistName")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Starts at Loading so the view shows the loading state before the first search has run.
    ''' </summary>
    Private _WikipediaInfoLevel As InformationLevelEnum = InformationLevelEnum.Loading
    <DataMember(EmitDefaultValue:=False)>
    Public Property WikipediaInfoLevel As InformationLevelEnum
        Get
            Return _WikipediaInfoLevel
        End Get
        Set
            If Not _WikipediaInfoLevel.Equals(Value) Then
                _WikipediaInfoLevel = Value
                NotifyPropertyChanged("WikipediaInfoLevel")
            End If
        End Set
    End Property

    Private _WikipediaPage As String
    <DataMember(EmitDefaultValue:=False)>
    Public Property WikipediaPage As String
        Get
            Return _WikipediaPage
        End Get
        Set
            If _WikipediaPage Is Nothing OrElse Not _WikipediaPage.Equals(Value) Then
                _WikipediaPage = Value
                NotifyPropertyChanged("WikipediaPage")
            End If
        End Set
    End Property


    Private _WikipediaSearchResults As ObservableCollection(Of WikipediaResultItemClass)
    <DataMember(EmitDefaultValue:=False)>
    Public Property WikipediaSearchResults As ObservableCollection(Of WikipediaResultItemClass)
        Get
            Return _WikipediaSearchResults
        End Get
        Set
            ' ObservableCollection does not override Equals, so this compares references:
            ' assigning a new collection, or Nothing over an existing one, always notifies.
            If _WikipediaSearchResults Is Nothing OrElse Not _WikipediaSearchResults.Equals(Value) Then
                _WikipediaSearchResults = Value
                NotifyPropertyChanged("WikipediaSearchResults")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Belongs to the latest search; older sources are cancelled when a new search starts.
    ''' </summary>
    Private _CancelSource As CancellationTokenSource

    Private _SearchForArtistCommand As New DelegateCommand(AddressOf SearchForArtist)
    Public ReadOnly Property SearchForArtistCommand As DelegateCommand
        Get
            Return _SearchForArtistCommand
        End Get
    End Property

    ''' <summary>
    ''' The old source must be cancelled before it is replaced, so that the old request's
    ''' continuation sees cancellation and does not overwrite the newer search's results.
    ''' </summary>
    Private Sub SearchForArtist()
        _WindowWatcher.TrackEvent("SearchWikipediaForUser", GetPropertiesFromPairsArray({"artistName", ArtistName}), Nothing)
        If _CancelSource IsNot Nothing Then
            _CancelSource.Cancel()
        End If
        _CancelSource = New CancellationTokenSource
        SearchWikipediaForArtistAsync(_CancelSource.Token, False)
    End Sub

    ''' <summary>
    ''' After a binding update to the list, for example a new result set, scrolls back to the first
    ''' item; an empty list is left alone.
    ''' </summary>
    Private Sub ListBox_OnTargetUpdated(sender As Object, e As DataTransferEventArgs)
        Dim listBox As ListBox = TryCast(sender, ListBox)
        If listBox IsNot Nothing Then
            If listBox.Items.Count > 0 Then
                listBox.ScrollIntoView(listBox.Items(0))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Ensures the automatic search runs on the first activation only, not each time the window
    ''' regains focus.
    ''' </summary>
    Private _UsersLoaded As Boolean = False

#End Region

#Region "Results"

    ''' <summary>
    ''' The chosen page is the item's Url, which holds only the last path segment of the result URL.
    ''' Choosing it closes the dialog as accepted.
    ''' </summary>
    Private Sub WikipediaItem_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        Dim clickedListBoxItem = TryCast(sender, ListBoxItem)
        Dim clickedItem = TryCast(clickedListBoxItem.DataContext, WikipediaResultItemClass)
        If clickedItem IsNot Nothing Then
            WikipediaPage = clickedItem.Url
            DialogResult = True
        End If
    End Sub

    Private Sub ArtistNameTextBox_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles ArtistNameTextBox.PreviewKeyDown
        ' In WPF, Enter and Return are the same key value. Marking the key handled stops the text
        ' box from processing it again.
        If e.Key = Key.Enter Or e.Key = Key.Return Then
            e.Handled = True
            SearchForArtist()
        End If
    End Sub

    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        ' Refuses to close without a page and words the warning by whether any results are listed
        ' at all.
        If String.IsNullOrWhiteSpace(WikipediaPage) Then
            If WikipediaSearchResults Is Nothing OrElse WikipediaSearchResults.Count = 0 Then
                MessageBox.Show("There are no Wikipedia Pages listed, try entering a different search term in the textbox at the top and clicking the Search button", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Else
                MessageBox.Show("You must select the correct Wikipedia page to use", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
            End If
        Else
            _WindowWatcher.UserClickedOk()
            DialogResult = True
        End If
    End Sub

    ''' <summary>
    ''' Only reports the cancellation to the watcher; nothing here sets DialogResult.
    ''' </summary>
    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
        _WindowWatcher.UserClickedCancel()
    End Sub

#End Region

    Private Sub New()

        InitializeComponent()

    End Sub

    ''' <summary>
    ''' The database is kept because the search reads its lookup URL from the database settings.
    ''' Setting ArtistName after InitializeComponent raises PropertyChanged for the bound text box.
    ''' </summary>
    Friend Sub New(database As MyriadDatabase, artistName As String)

        InitializeComponent()

        _MyriadDatabase = database

        Me.ArtistName = artistName
    End Sub

    Private Sub Window_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' Activated fires on every focus gain, so the flag and the results check limit the
        ' automatic search to one run.
        If _WikipediaSearchResults Is Nothing And _UsersLoaded = False Then
            _UsersLoaded = True
            SearchForArtist()
        End If
    End Sub

    Private Sub SearchForWikiPageWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        ' Without this, WPF bindings format numbers and dates as en-US instead of using the
        ' current culture.
        Language = XmlLanguage.GetLanguage(Thread.CurrentThread.CurrentCulture.Name)
        HelperWpf.RemoveWindowControlBoxes(Me)

    End Sub

    ''' <summary>
    ''' Moves WikipediaInfoLevel from Loading to None for a blank name, to NoResults for an empty,
    ''' unexpected or unparsable response, or to Results. The first two assignments run before the
    ''' first Await, so the old results clear at once.
    ''' </summary>
    Private Async Sub SearchWikipediaForArtistAsync(ct As CancellationToken, silentMode As Boolean)

        WikipediaSearchResults = Nothing
        WikipediaInfoLevel = InformationLevelEnum.Loading

        ' In VB this comparison is also true when ArtistName is Nothing.
        If ArtistName = "" Then
            WikipediaInfoLevel = InformationLevelEnum.None
            Exit Sub

        End If

        ' The URL-encoded name is added to the end of the configured lookup URL; for example "Foo
        ' Fighters" is added as "Foo+Fighters".
        Dim result = Await WebUtilitiesShared.GetURLContentsAsStringAsync(_MyriadDatabase.DatabaseSettings.InternetServices.Urls(DatabaseSettings.InternetServicesSettings.UrlsEnum.WikipediaLookup).Url & WebUtility.UrlEncode(ArtistName), ct)
        ' A cancelled request leaves the newer search's state alone; an empty response is reported
        ' as no results, not as an error.
        If ct.IsCancellationRequested Then
            Exit Sub

        End If

        If result = "" Then
            WikipediaInfoLevel = InformationLevelEnum.NoResults
            Exit Sub

        End If

        Try
            Dim xmlDocument As XDocument = XDocument.Parse(result)
            ' Only the root's local name is checked, ignoring case, so a namespaced
            ' SearchSuggestion root is accepted.
            If Not xmlDocument.Root.Name.LocalName.Equals("SearchSuggestion", StringComparison.InvariantCultureIgnoreCase) Then
                WikipediaInfoLevel = InformationLevelEnum.NoResults
                Exit Sub

            End If

            ' Each child element of Section becomes one result item.
            Dim xmlItems As List(Of XElement) = xmlDocument.Root.ElementAnyNs("Section").Elements.ToList

            If xmlItems.Count = 0 Then
                WikipediaInfoLevel = InformationLevelEnum.NoResults
                Exit Sub

            End If

            Dim resultItems As New ObservableCollection(Of WikipediaResultItemClass)

            For Each articleElement In xmlItems
                Dim resultItem = New WikipediaResultItemClass

                With resultItem
                    Dim element As XElement = articleElement.ElementAnyNs("Description")
                    If element IsNot Nothing Then
                        .Description = element.Value
                    End If

                    element = articleElement.ElementAnyNs("Text")
                    If element IsNot Nothing Then
                        .Text = element.Value
                    End If

                    element = articleElement.ElementAnyNs("Url")
                    If element IsNot Nothing Then
                        ' GetFileName keeps the text after the last slash, so
                        ' ".../wiki/Foo_Fighters" gives "Foo_Fighters".
                        .Url = Path.GetFileName(element.Value)
                    End If

                    element = articleElement.ElementAnyNs("Image")
                    If element IsNot Nothing Then
                        ' The image address comes from the source attribute; an Image element
                        ' without that attribute leaves Image unset.
                        Dim attribute = element.Attributes("source").FirstOrDefault
                        If attribute IsNot Nothing Then
                            .Image = attribute.Value
                        End If
                    End If

                End With

                resultItems.Add(resultItem)

            Next

            ' The list is assigned only once it is complete, so the view gets a single change
            ' notification instead of one per item.
            WikipediaSearchResults = resultItems
            WikipediaInfoLevel = InformationLevelEnum.Results

        Catch ex As Exception
            ' Any parse or read failure is shown to the user as no results rather than as an
            ' error.
            WikipediaInfoLevel = InformationLevelEnum.NoResults

        End Try

    End Sub

End Class
