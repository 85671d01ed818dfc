Imports System.Data.SqlClient
Imports System.Windows
Imports GaldeLio.Common5
Imports GaldeLio.MyriadCore5.Splits
Imports GaldeLio.MyriadMediaEngineCore5

Partial Public Class DbCoreShared

  ' ***************************************************************************
  '
  ' Name:         BrowseForSplitItemAsync
  '
  ' Description:  This function takes care of the display of items in a splits
  '               group as a media browser.
  ' 
  '               It returns the Split Group selected by the user or null if cancelled.
  '
  ' Parameters:   parentElement - the UI element to be used as a parent for MessageBoxes
  '               database - the database to use to fetch items
  '               stationId - the ID of the station we are to work with
  '               currentUser - the person running the software
  '               initialGroupId - the group ID to focus on initially
  '
  ' Returns:      SplitGroup - The selected split group
  '
  ' Notes:
  '
  ' ***************************************************************************
  Public Shared Async Function BrowseForSplitItemAsync(parentElement As FrameworkElement, database As MyriadDatabase, stationId As Integer, currentUser As MyriadUser, Optional initialGroupId As Integer = 0) As Task(Of SplitGroup)

    'Read the library of available splits
    Dim groups = Await database.ReadSplitGroupsAsync(stationId, False)

    ' Make sure there is something to browse
    If groups Is Nothing OrElse groups.Count = 0 Then
      ' A missing or empty list stops here before any dialog is built, and the caller gets
      ' Nothing, just as it would on cancel.
      MessageBox.Show("There are no Split Groups in the database to display", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
      Return Nothing
    End If

    ' Create the list of items from groups
    Dim items = New MediaItems()

    ' Create all the items
    For groupId = 1 To 400

      ' See if we have a group for this guy
      Dim group = (From grp In groups Where grp.GroupId = groupId).FirstOrDefault()

      ' Generate the appropriate item
      If group Is Nothing Then

        ' Add an empty group
        items.Add(New MediaItem(groupId))

      Else

        Dim theGroup = group

        ' Add a group with a title
        items.Add(New MediaItem(theGroup.GroupId, theGroup.GroupTitle, theGroup.EffectiveLength))
        theGroup = Nothing

      End If

    Next

    ' Create the browser
    Dim browser = New MediaBrowserDialog(items)
    browser.MediaBrowserControl.CurrentUser = currentUser

    ' Set the owner if possible
    Dim target = TryCast(parentElement, Window)
    ' A control inside a window is not itself a Window, so the hosting window is looked up
    ' instead. With no parent element, the dialog gets no owner.
    If target Is Nothing AndAlso parentElement IsNot Nothing Then
      target = Window.GetWindow(parentElement)
    End If
    If target IsNot Nothing Then browser.Owner = target

    ' Read in the dimensions if possible
    If currentUser?.Preferences?.Layout IsNot Nothing Then
      ' The saved size is applied before the dialog is centred, so centring uses the restored
      ' size.
      browser.Width = currentUser.Preferences.Layout.Value("SplitItemBrowser.Width", browser.Width)
      browser.Height = currentUser.Preferences.Layout.Value("SplitItemBrowser.Height", browser.Height)
    End If

    ' Center the dialog on its owner
    HelperWpf.CenterOverElement(browser, parentElement)

    ' Show the dialog
    Dim result = browser.ShowDialog(initialGroupId)

    ' Write these values back too
    If currentUser?.Preferences?.Layout IsNot Nothing Then
      ' This runs before the result is checked, so the size is kept even when the user cancels.
      ' CInt drops the fraction from WPF's Double sizes, e.g. 812.6 is saved as 813.
      currentUser.Preferences.Layout.Value("SplitItemBrowser.Width", 0) = CInt(browser.Width)
      currentUser.Preferences.Layout.Value("SplitItemBrowser.Height", 0) = CInt(browser.Height)
    End If

    ' Did we select anything?
    If result <> True Then
      Return Nothing
    End If

    ' Check the item we are returning
    Dim returnGroup = groups.FirstOrDefault(Function(grp) grp.GroupId = browser.DialogResultMediaId)
    ' Slots 1 to 400 with no group in the database are still selectable, so an empty slot comes
    ' back as a new SplitGroup with that ID rather than as Nothing.
    If returnGroup Is Nothing Then
      returnGroup = New SplitGroup(browser.DialogResultMediaId)
    End If

    ' Return something
    Return returnGroup

  End Function

  ' ***************************************************************************
  '
  ' Name:         CopyAdvertLinesToStationAsync
  '
  ' Description:  This function exists to copy the advert locations from one
  '               station to another.
  '
  ' Parameters:   database - the database to use
  '               sourceStation - the source station from which to copy
  '               destStations - the stations to copy to
  '               multiProgress - the progress reporter
  '               silentMode - whether we show a progress window or not
  '
  ' Returns:      Boolean - the result of the copy, False on error
  '
  ' Notes:
  '
  ' ***************************************************************************
  Public Shared Async Function CopyAdvertLinesToStationAsync(
                                    database As MyriadDatabase,
                                    sourceStation As StationInfo,
                                    destStations As List(Of StationInfo),
                                    multiProgress As ProgressClass,
                                    silentMode As Boolean) As Task(Of Boolean)

    ' Call the storage helper to get the job done
    Try

      ' Any exception from the copy is reported below and turned into False, so callers get a
      ' Boolean rather than an exception.
      Return Await database.AdvertsStorage.CopyAdvertLinesToStationsAsync(
        database,
        sourceStation,
        destStations,
        multiProgress,
        silentMode)

    Catch ex As Exception

      ReportError("copying Advert Scheduling information", ex, False)

    End Try

    ' Failed
    Return False

  End Function

End Class
