Imports GaldeLio.MyriadMediaEngineCore5
''' <summary>
''' Browses the media items of a database (or a given list of items, such as split groups) and
''' gives back the one chosen: OK, Enter on the selected id, or a double-click.
''' </summary>
Public Class MediaBrowserDialog

    ''' <summary>The media id chosen when the dialog closed with OK.</summary>
    Public Property DialogResultMediaId As Integer

    Public Sub New(database As MyriadDatabaseBase, stationId As Integer, currentUser As MyriadUser, Optional initialMediaId As Integer = 0)
        InitializeComponent()
        With MediaBrowserControl
            .MyriadDatabaseBasic = database
            .StationId = stationId
            .CurrentUser = currentUser
        End With
        If initialMediaId > 0 Then MediaBrowserControl.ViewModel?.BrowseToId(initialMediaId)
    End Sub

    ''' <summary>Browses a given list of items instead of the database.</summary>
    Public Sub New(items As MediaItems)
        InitializeComponent()
        MediaBrowserControl.ViewModel = New MediaBrowserViewModel(items, 0)
    End Sub

    ''' <summary>Shows the browser without waiting, at an item.</summary>
    Public Overloads Sub Show(initialMediaId As Integer)
        MediaBrowserControl.ViewModel?.BrowseToId(initialMediaId)
        Show()
    End Sub

    ''' <summary>Shows the browser at an item and waits; True when an item was chosen.</summary>
    Public Overloads Function ShowDialog(initialMediaId As Integer) As Boolean?
        MediaBrowserControl.ViewModel?.BrowseToId(initialMediaId)
        _IsModal = True
        Return ShowDialog()
    End Function

    Private _IsModal As Boolean

    Private Sub Choose(mediaId As Integer)
        If mediaId <= 0 Then Return
        DialogResultMediaId = mediaId
        ' Only a dialog shown with ShowDialog has a result to give; a shown browser stays open.
        If _IsModal Then DialogResult = True
    End Sub

    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        Choose(If(MediaBrowserControl.ViewModel?.SelectedMediaId, 0))
    End Sub

    Private Sub MediaBrowserControl_MediaItemLeftDoubleClicked(item As MediaItemViewModel, e As EventArgs) Handles MediaBrowserControl.MediaItemLeftDoubleClicked
        Choose(If(item?.MediaId, 0))
    End Sub

End Class
