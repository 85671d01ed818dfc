Imports System.IO
Imports System.Windows

Imports Newtonsoft.Json

Imports GaldeLio.Common5
Imports GaldeLio.MyriadMediaEngineCore5

Imports CsvHelper

Imports MailKit
Imports MailKit.Net.Imap
Imports MailKit.Net.Smtp
Imports MailKit.Security

Imports HtmlAgilityPack
Imports GaldeLio.MyriadDatabaseCore5.SocialMedia
Imports System.Web

Partial Public Class DbCoreShared
    ''' <summary>
    ''' Process-wide switch shared by every caller of this class, defaulting to True.
    ''' </summary>
    Public Shared UseDFSCompatibility As Boolean = True

    ''' <summary>
    ''' Turning debugging off only changes the mode and does not re-initialise logging. Any other
    ''' mode initialises the debug log with the caller's file part and then writes a start-up line,
    ''' so the log is ready before other shared code appends to it.
    ''' </summary>
    Public Shared Sub SetDebugMode(customFilePart As String, debugMode As DebugMode)
        If debugMode = Global.GaldeLio.MyriadDatabaseCore5.DebugMode.Off Then
            ___BRDebug.DebugMode = Global.GaldeLio.MyriadDatabaseCore5.DebugMode.Off
        Else
            ___BRDebug.InitDebug(customFilePart, Nothing, debugMode)
            ___BRDebug.Append("Myriad Shared Debug Initialised", Global.GaldeLio.MyriadDatabaseCore5.DebugMode.Normal, DebugIndent.None)
        End If
    End Sub


    Public Const QAE_RECALC_THRESHOLD = 0.15F
    Public Const QAE_RECALC_IT_THRESHOLD = 2F

    ''' <summary>
    ''' Returns a string to be concatenated for bulk export
    ''' </summary>
    Public Shared Function GetLogItemsLegacySerialisation(items As List(Of LogItem)) As String
        ' A null list gives an empty string rather than Nothing, so callers can concatenate the
        ' result without checking it.
        If items Is Nothing Then Return ""
        Dim serialisation = ""
        ' Items are joined with commas and no comma is added before the first one. If the second
        ' of three items throws, it is logged and skipped, and the result is the first and third
        ' serialisations joined as "a,c".
        For p = 0 To items.Count - 1
            Dim item = items(p)
            Try
                Dim itemSerialisation = item.GetLegacySerialisation(False)
                ' Items that carry a media item get two extra key=value sections: the intro end in
                ' seconds and the ending type as its integer enum value. Both are added through
                ' AddStringSection2 with "=" and " " as separators.
                If item.MediaItem IsNot Nothing Then
                    itemSerialisation = AddStringSection2(itemSerialisation, "HDInEn", item.MediaItem.Intro.End.TotalSeconds.ToString, "=", False, " ")
                    itemSerialisation = AddStringSection2(itemSerialisation, "HDEnType", CInt(item.MediaItem.Ending).ToString, "=", False, " ")
                End If
                ' IIf evaluates both branches; that is harmless here because both are constant
                ' strings.
                serialisation &= IIf(serialisation.Length > 0, ",", "") & itemSerialisation
            Catch ex As Exception
                ' Catching per item keeps one bad item from stopping the export. The reference is
                ' logged so the skipped item can be traced.
                ___BRDebug.Append($"Error Reading Legacy Serialisation for LogItem '{item.Reference}': {ex.ToString}", DebugMode.Normal, DebugIndent.None)
            End Try
        Next
        Return serialisation
    End Function

    ''' <summary>
    ''' Checks if current user, if appropriate, has permissions to edit media item Id
    ''' </summary>
    Public Shared Function CanEditMediaItem(mediaId As Integer, currentUser As MyriadUser) As Boolean
        If currentUser Is Nothing Then Return True ' Unrestricted (i.e. automatic action)
        ' The personal range is checked first and only applies when personal editing is allowed.
        ' The write ranges are then tried, and any one match is enough.
        With currentUser.MyriadPermissions.MediaItems
            ' Can the user edit this specific item?
            If .AllowEditPersonalMedia AndAlso IsInRange(mediaId, .PersonalMediaRangeStartId, .PersonalMediaRangeEndId) Then Return True
            ' If not, check if the user can edit any of the writeable media ranges
            If .WriteRanges IsNot Nothing AndAlso .WriteRanges.Any(Function(t) IsInRange(mediaId, t)) Then Return True
            Return False
        End With
    End Function

    ''' <summary>
    ''' This overload wraps the permission check. When silentMode is False it also shows a top-most
    ''' warning naming the media id, and it returns the same Boolean either way.
    ''' </summary>
    Public Shared Function CanEditMediaItem(mediaId As Integer, currentUser As MyriadUser, silentMode As Boolean) As Boolean
        If CanEditMediaItem(mediaId, currentUser) Then Return True
        If silentMode = False Then TopMostMessageBox.Show(String.Format("You do not have the correct permissions to edit Media Item {0}", mediaId.ToString), ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
        Return False
    End Function

    ''' <summary>
    ''' Returns False only for a null view model. Otherwise it fills or clears the item's lookup
    ''' properties and returns True, including when there is no database or media item.
    ''' </summary>
    Public Shared Function SetMediaItemViewModelFromDatabase(item As MediaItemViewModel, databaseBase As MyriadDatabaseBase, stationId As Integer, attributeStationId As Integer) As Boolean
        If item Is Nothing Then Return False
        If databaseBase IsNot Nothing AndAlso item.MediaItem IsNot Nothing Then
            ' Negative ids are normalised. For example, stationId -5 with attributeStationId -1
            ' becomes station 0, and the attribute station is then whatever GetStationAttributesId
            ' reports for station 0.
            If stationId < 0 Then stationId = 0
            If attributeStationId < 0 Then attributeStationId = databaseBase.GetStationAttributesId(stationId)
            ' The item type details are only set when station settings are found; otherwise
            ' ItemTypeInfo keeps its previous value.
            Dim stationSettings = databaseBase.GetStationSettings(stationId, True)
            If stationSettings IsNot Nothing Then item.ItemTypeInfo = stationSettings.GetMyriadItemTypeDetails(item.MediaItem.ItemType)
            item.CategoryAttribute = databaseBase.GetStationAttribute(attributeStationId, item.MediaItem.ItemType, AttributeTypeInfo.AttributesTypeEnum.Category, item.MediaItem.GetFirstAttribute(attributeStationId, AttributeTypeInfo.AttributesTypeEnum.Category))
            ' The second category uses the attribute at index 2 rather than the first one.
            item.SecondCategoryAttribute = databaseBase.GetStationAttribute(attributeStationId, item.MediaItem.ItemType, AttributeTypeInfo.AttributesTypeEnum.Category, item.MediaItem.GetAttribute(attributeStationId, AttributeTypeInfo.AttributesTypeEnum.Category, 2))
            item.TypeAttribute = databaseBase.GetStationAttribute(attributeStationId, item.MediaItem.ItemType, AttributeTypeInfo.AttributesTypeEnum.Type, item.MediaItem.GetFirstAttribute(attributeStationId, AttributeTypeInfo.AttributesTypeEnum.Type))
            item.GenderAttribute = databaseBase.GetStationAttribute(attributeStationId, item.MediaItem.ItemType, AttributeTypeInfo.AttributesTypeEnum.Gender, item.MediaItem.GetFirstAttribute(attributeStationId, AttributeTypeInfo.AttributesTypeEnum.Gender))
            item.EraAttribute = databaseBase.GetStationAttribute(attributeStationId, item.MediaItem.ItemType, AttributeTypeInfo.AttributesTypeEnum.Era, item.MediaItem.GetFirstAttribute(attributeStationId, AttributeTypeInfo.AttributesTypeEnum.Era))
            Dim tags = item.MediaItem.GetAttributes(attributeStationId, AttributeTypeInfo.AttributesTypeEnum.Tag)
            ' Each tag id is resolved separately and unresolved ids (Nothing) are dropped, so
            ' TagAttributes can be shorter than the tag list. If the media item has no tags the
            ' property is cleared.
            If tags IsNot Nothing Then item.TagAttributes = (From t In (From id In tags Select databaseBase.GetStationAttribute(attributeStationId, item.MediaItem.ItemType, AttributeTypeInfo.AttributesTypeEnum.Tag, id)).ToList Where t IsNot Nothing).ToList Else item.TagAttributes = Nothing
        Else
            ' With no database or media item, every derived attribute is reset so the view model
            ' does not keep values from an earlier item.
            item.ItemTypeInfo = Nothing
            item.CategoryAttribute = Nothing
            item.SecondCategoryAttribute = Nothing
            item.TypeAttribute = Nothing
            item.GenderAttribute = Nothing
            item.EraAttribute = Nothing
            item.TagAttributes = Nothing
        End If
        Return True
    End Function


    ''' <summary>
    ''' Same contract as the media version: False only for a null item. Only the category is
    ''' resolved, using the view model's CategoryNumber and the log item's type.
    ''' </summary>
    Public Shared Function SetLogItemViewModelFromDatabase(item As LogItemViewModel, databaseBase As MyriadDatabaseBase, attributeStationId As Integer) As Boolean
        If item Is Nothing Then Return False
        With item
            If databaseBase Is Nothing OrElse .LogItem Is Nothing Then
                .CategoryAttribute = Nothing
            Else
                ' A negative attribute station falls back to station 0 here instead of being
                ' derived from a station id.
                If attributeStationId < 0 Then attributeStationId = 0
                .CategoryAttribute = databaseBase.GetStationAttribute(attributeStationId, .LogItem.ItemType, AttributeTypeInfo.AttributesTypeEnum.Category, .CategoryNumber)
            End If
        End With
        Return True
    End Function

    ''' <summary>
    ''' Holds the most recently opened non-modal browser; every call to ShowSharedMediaBrowser
    ''' replaces it.
    ''' </summary>
    Private Shared _SharedMediaBrowser As MediaBrowserDialog

    Public Shared Function ShowSharedMediaBrowser(database As MyriadDatabase, stationId As Integer, currentUser As MyriadUser, parentElement As FrameworkElement,
                                                  Optional initialMediaId As Integer = 0,
                                                  Optional requiredContentType As MediaItem.ContentTypesEnum = MediaItem.ContentTypesEnum.AudioFile) As MediaBrowserDialog
        ' Unlike BrowseForMediaItem, this opens the browser modelessly with Show and returns the
        ' window, so the caller interacts with it while it stays open.
        _SharedMediaBrowser = New MediaBrowserDialog(database, stationId, currentUser)
        With _SharedMediaBrowser
            Dim initialLoad As Integer = 1
            ' The owner is set only when the parent is itself a Window; other elements are used
            ' just for centring.
            If TypeOf parentElement Is Window Then .Owner = DirectCast(parentElement, Window)
            CenterOverElement(_SharedMediaBrowser, parentElement)
            If initialLoad <> 0 Or initialMediaId <> 0 Then .Show(initialMediaId) Else .Show()
        End With
        Return _SharedMediaBrowser
    End Function

    ''' <summary>
    ''' Returning Nothing from an Integer function yields 0, so a cancelled browse gives 0 to the
    ''' caller.
    ''' </summary>
    Public Shared Function BrowseForMediaId(database As MyriadDatabaseBase, stationId As Integer, currentUser As MyriadUser, parentElement As FrameworkElement,
                                            Optional initialMediaId As Integer = 0,
                                            Optional requiredContentType As MediaItem.ContentTypesEnum = MediaItem.ContentTypesEnum.AudioFile) As Integer
        Dim browsedItem = BrowseForMediaItem(database, stationId, currentUser, parentElement, initialMediaId, requiredContentType)
        If browsedItem Is Nothing Then Return Nothing
        Return browsedItem.MediaId
    End Function

    Public Shared Function BrowseForMediaItem(database As MyriadDatabaseBase, stationId As Integer, currentUser As MyriadUser, parentElement As FrameworkElement,
                                              Optional initialMediaId As Integer = 0,
                                              Optional requiredContentType As MediaItem.ContentTypesEnum = MediaItem.ContentTypesEnum.AudioFile) As MediaItem
        ' With no explicit id (0 or negative), the user's last browsed id is used as the starting
        ' point. With no user preferences the id stays as passed.
        If initialMediaId <= 0 And currentUser?.Preferences?.MediaItems IsNot Nothing Then initialMediaId = currentUser.Preferences.MediaItems.LastBrowsedMediaId
        Dim browser = New MediaBrowserDialog(database, stationId, currentUser, initialMediaId)
        With browser
            Dim parentWindow = TryCast(parentElement, Window)
            ' A child element is resolved to its hosting window so the dialog still gets an owner
            ' when the parent is a control.
            If parentWindow Is Nothing AndAlso parentElement IsNot Nothing Then parentWindow = Window.GetWindow(parentElement)
            If parentWindow IsNot Nothing Then .Owner = parentWindow
            If currentUser?.Preferences?.Layout IsNot Nothing Then
                ' The stored width and height are read with the current size as the default, so a
                ' missing key keeps the dialog's own size.
                .Width = currentUser.Preferences.Layout("MediaBrowser.Width", .Width)
                .Height = currentUser.Preferences.Layout("MediaBrowser.Height", .Height)
            End If
            CenterOverElement(browser, parentElement)
            Dim result = .ShowDialog(initialMediaId)
            ' The size is written back before the result is checked, so it is remembered even when
            ' the user cancels.
            If currentUser?.Preferences?.Layout IsNot Nothing Then
                currentUser.Preferences.Layout("MediaBrowser.Width") = .Width
                currentUser.Preferences.Layout("MediaBrowser.Height") = .Height
            End If
            ' Only a True dialog result goes on. Cancelling neither updates the last browsed id
            ' nor reads the database.
            If result <> True Then Return Nothing
            If currentUser?.Preferences?.MediaItems IsNot Nothing Then currentUser.Preferences.MediaItems.LastBrowsedMediaId = .DialogResultMediaId
            ' The chosen item is read fresh through MediaBasic using the id the dialog reports.
            Return database.MediaBasic.ReadItem(.DialogResultMediaId)
        End With
    End Function

    ''' <summary>
    ''' Accepts a LogItem, a LogItemViewModel, or a drag-and-drop DataObject wrapping either, and
    ''' returns Nothing for anything else.
    ''' </summary>
    Public Shared Function GetLogItemFromObject(sender As Object) As LogItem
        If sender Is Nothing Then Return Nothing
        Dim o = sender
        If TypeOf o Is DataObject Then
            Dim draggedData = DirectCast(o, DataObject)
            ' Drag data is unwrapped only when it is in the drag-drop library's own format. If
            ' reading it throws, the DataObject itself is tested below and gives Nothing.
            If draggedData.GetDataPresent(GongSolutions.Wpf.DragDrop.DragDrop.DataFormat.Name) Then
                Try
                    o = draggedData.GetData(GongSolutions.Wpf.DragDrop.DragDrop.DataFormat.Name)
                Catch ex As Exception
                End Try
            End If
        End If
        Dim t = TryCast(o, LogItem)
        If t IsNot Nothing Then Return t
        Dim vm = TryCast(o, LogItemViewModel)
        If vm IsNot Nothing Then Return vm.LogItem
        Return Nothing
    End Function


    ''' <summary>
    ''' Accepts a media item directly or one reached through the view models and list items below,
    ''' with the same drag-data unwrapping as GetLogItemFromObject.
    ''' </summary>
    Public Shared Function GetMediaItemFromObject(sender As Object) As MediaItem
        If sender Is Nothing Then Return Nothing
        Dim o = sender
        If TypeOf o Is DataObject Then
            Dim draggedData = DirectCast(o, DataObject)
            If draggedData.GetDataPresent(GongSolutions.Wpf.DragDrop.DragDrop.DataFormat.Name) Then
                Try
                    o = draggedData.GetData(GongSolutions.Wpf.DragDrop.DragDrop.DataFormat.Name)
                Catch ex As Exception
                End Try
            End If
        End If
        If TypeOf o Is MediaItem Then Return o
        Dim m = TryCast(o, MediaItemViewModel)
        If m IsNot Nothing Then Return m.MediaItem
        Dim d = TryCast(o, MediaListItem)
        If d IsNot Nothing Then Return d.MediaItem
        Dim l = TryCast(o, LogItemViewModel)
        ' A log view model with no log item gives Nothing rather than throwing.
        If l IsNot Nothing Then Return l.LogItem?.MediaItem
        Dim i = TryCast(o, FavouriteItemViewModel)
        If i IsNot Nothing Then Return i.MediaItem
        Return Nothing
    End Function


    ''' <summary>
    ''' The expected code is the MD5 hash of the UTC time formatted as month, hour, day, year,
    ''' minute. The previous, current and next minute are all accepted, which tolerates small clock
    ''' differences and minute boundaries.
    ''' </summary>
    Public Shared Function CheckValidationCode(validationCode As String) As Boolean
        If String.IsNullOrEmpty(validationCode) Then Return False
        For offset = -1 To 1
            Dim code = Directory5.DirectoryShared.CreateMd5Hash(Format(DateTime.UtcNow.AddMinutes(offset), "MMHHddyyyymm"))
            ' The comparison ignores case, so upper- or lower-case hex forms of the hash both
            ' match.
            If validationCode.Equals(code, StringComparison.CurrentCultureIgnoreCase) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' A null params is replaced with a default instance so the window always has an object to
    ''' edit. The function returns True only when the dialog closes with a True result.
    ''' </summary>
    Public Shared Function EditAutoHook(parentElement As FrameworkElement, database As MyriadDatabaseBase, params As AutoHookParams) As Boolean
        If params Is Nothing Then params = New AutoHookParams
        Dim autoHookWindow = New EditAutoHookWindow(database, params)
        With autoHookWindow
            Dim owningWindow = TryCast(parentElement, Window)
            If owningWindow Is Nothing AndAlso parentElement IsNot Nothing Then owningWindow = Window.GetWindow(parentElement)
            If owningWindow IsNot Nothing Then
                .Owner = owningWindow
                If TypeOf owningWindow Is Schedule.EditClockWindow Then .Background = owningWindow.Background    ' For better visibility
            End If
            CenterOverElement(autoHookWindow, parentElement)
            Dim result = .ShowDialog
            If result <> True Then Return False
            Return True
        End With
    End Function


    ''' <summary>
    ''' Each unset option is resolved in order: caller value, then the user's saved editor
    ''' preference, then a built-in default. For example, with no caller value and no preferences,
    ''' Facebook and Twitter become True and in-app notification becomes False.
    ''' </summary>
    Public Shared Function EditSocialMediaPost(parentElement As FrameworkElement, database As MyriadDatabaseBase, socialFilesLocation As String, currentUser As MyriadUser, params As SocialMediaPostParams) As Boolean
        If params Is Nothing Then params = New SocialMediaPostParams
        With params
            Dim e = currentUser?.Preferences?.SocialMedia
            If e IsNot Nothing Then
                If Not .PostToFacebook.HasValue Then .PostToFacebook = e.EditorPostToFacebook
                If Not .PostToTwitter.HasValue Then .PostToTwitter = e.EditorPostToTwitter
                If Not .InAppNotification.HasValue Then .InAppNotification = e.EditorInAppNotification
            End If
            If Not .PostToFacebook.HasValue Then .PostToFacebook = True
            If Not .PostToTwitter.HasValue Then .PostToTwitter = True
            If Not .InAppNotification.HasValue Then .InAppNotification = False
        End With
        Dim socialWindow = New SocialMedia.SocialMediaMessageWindow(socialFilesLocation, params)
        With socialWindow
            Dim owningWindow = TryCast(parentElement, Window)
            If owningWindow Is Nothing AndAlso parentElement IsNot Nothing Then owningWindow = Window.GetWindow(parentElement)
            If owningWindow IsNot Nothing Then
                .Owner = owningWindow
                If TypeOf owningWindow Is Schedule.EditClockWindow Then .Background = owningWindow.Background    ' For better visibility
            End If
            CenterOverElement(socialWindow, parentElement)
            Dim result = .ShowDialog
            If result <> True Then Return False
            ' Only after OK are the final choices saved as the user's editor preferences, so they
            ' become the defaults for the next call.
            If currentUser?.Preferences?.SocialMedia IsNot Nothing Then
                With currentUser?.Preferences?.SocialMedia
                    .EditorPostToFacebook = params.PostToFacebook
                    .EditorPostToTwitter = params.PostToTwitter
                    .EditorInAppNotification = params.InAppNotification
                End With
            End If
            Return True
        End With
    End Function


    ''' <summary>
    ''' A public note may be shown read-only instead of edited. Every read-only path returns False,
    ''' and True means the editor was confirmed.
    ''' </summary>
    Public Shared Function EditLogItemNotes(parentElement As FrameworkElement, database As MyriadDatabaseBase, editable As Boolean, theItem As LogItem) As Boolean
        If theItem Is Nothing Then Return False
        Dim owningWindow = TryCast(parentElement, Window)
        If owningWindow Is Nothing AndAlso parentElement IsNot Nothing Then owningWindow = Window.GetWindow(parentElement)
        Dim publicNote = theItem.Notes.FirstOrDefault(Function(i) i.NoteType = NoteType.NotesTypeEnum.Note_PublicNote)
        If publicNote IsNot Nothing Then
            ' A note beginning with a file URI is loaded into the HTML viewer from that file.
            If publicNote.Notes.StartsWith("file://", StringComparison.InvariantCultureIgnoreCase) Then
                Dim htmlWindow = New SimpleHtmlWindow()
                If owningWindow IsNot Nothing Then CenterOverElement(htmlWindow, owningWindow) : htmlWindow.Owner = owningWindow
                htmlWindow.Title = "Log Notes"
                htmlWindow.Show()
                htmlWindow.LoadFromFile(publicNote.Notes)
                Return False
            ElseIf publicNote.Notes.IndexOf(vbCr, StringComparison.InvariantCultureIgnoreCase) < 0 And publicNote.Notes Like "*.???*" Then
                ' Assume name of file on which notes are based
                If database Is Nothing Then GoTo endif1
                Dim liveReadText = database.ReadLiveReadScript(publicNote.Notes)
                ' If there is no database or the script cannot be read, control jumps to the
                ' editor path instead of showing anything.
                If liveReadText Is Nothing Then GoTo endif1
                Dim htmlWindow = New SimpleHtmlWindow
                If owningWindow IsNot Nothing Then CenterOverElement(htmlWindow, owningWindow) : htmlWindow.Owner = owningWindow
                htmlWindow.Title = "Log Notes"
                htmlWindow.Show()
                htmlWindow.FileTitle = publicNote.Notes
                htmlWindow.SetText(liveReadText)
                Return False
            ElseIf editable = False Then
                Dim htmlWindow = New SimpleHtmlWindow
                If owningWindow IsNot Nothing Then CenterOverElement(htmlWindow, owningWindow) : htmlWindow.Owner = owningWindow
                htmlWindow.Title = "Log Notes"
                htmlWindow.Show()
                htmlWindow.SetText(publicNote.Notes)
                Return False
            End If
        End If
' Reached when there is no public note, when the note is editable plain text, or when a script
' lookup failed.
endif1:
        ' A non-editable item with nothing to display returns without showing any window.
        If editable = False Then Return False
        ' With no database, Nothing is passed in place of the script list.
        Dim itemNotesWindow = New EditLogItemNotesWindow(theItem, database?.ReadLiveReadScripts)
        With itemNotesWindow
            If owningWindow IsNot Nothing Then .Owner = owningWindow
            CenterOverElement(itemNotesWindow, parentElement)
            Dim result = .ShowDialog
            If result <> True Then Return False
            With theItem
                ' The public note is looked up again after the dialog, so the title is built from
                ' the notes as they are now.
                publicNote = .Notes.FirstOrDefault(Function(i) i.NoteType = NoteType.NotesTypeEnum.Note_PublicNote)
                ' With no public note left, the item title is cleared.
                If publicNote Is Nothing Then
                    .ItemTitle = ""
                Else
                    Dim t = publicNote.Notes
                    ' Line endings are normalised to LF before the first line is taken. CRLF is
                    ' replaced first so it does not turn into two breaks.
                    t = Replace(t, vbCrLf, vbLf)
                    t = Replace(t, Chr(13), vbLf)
                    ' Text longer than 254 characters is cut to 250 plus "...", so a 300-character
                    ' note becomes 253 characters before ParseLine is called with index 1 and vbLf
                    ' as the separator.
                    If Len(t) > 254 Then t = Left(t, 250) & "..."
                    .ItemTitle = ParseLine(t, 1, vbLf, 0, True, True)
                End If
            End With
            Return True
        End With
    End Function

    ''' <summary>
    ''' Shows the fixed help text for the notification recipient field, owned by no window; the
    ''' parent argument is not used.
    ''' </summary>
    Public Shared Sub NotificationSubscriberHelp(parent As FrameworkElement)
        MessageBox.Show("Myriad can send Notifications to email addresses, Twitter Users as Direct Messages ('DMs') and also as http/://pushover.net/ notifications." & vbCrLf & vbCrLf &
"To send a notification via email, enter the destination email address." & vbCrLf & vbCrLf &
"To send a notification via Twitter DM, enter the users Twitter username starting with the @ symbol." & vbCrLf & vbCrLf &
"To send a Pushover notification, enter pushover: followed by the alphanumeric User ID from pushover.net." & vbCrLf &
"(You can also set a Pushover Priority from -2 (lowest) to 2 (emergency) by appending another : followed by the priority - e.g. pushover:ABCDEFG:-2" & vbCrLf & vbCrLf &
"To send to multiple recipients, just separate the details with commas." & vbCrLf & vbCrLf &
"For example: " & vbCrLf & vbCrLf &
"engineering@examplestation.com, @exampleEngineers, pushover:ABCDEFGHIJKLMNOP123" & vbCrLf, ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

    ''' <summary>
    ''' Exposes DownloadTeamViewerClient as a Prism command so UI elements can bind to it.
    ''' </summary>
    Public Shared Property DownloadTVClientCommand As New Prism.Commands.DelegateCommand(AddressOf DownloadTeamViewerClient)

    Public Shared Sub DownloadTeamViewerClient()
        ___BRDebug.EnterMethod2(DebugMode.Normal, "")
        ' The dialog offers only Yes or No, so anything other than No continues to the download.
        If MessageBox.Show("This will download the TeamViewer Client to allow GaldeLio Support engineers to assist you." & vbCrLf & vbCrLf &
                  "Are you sure you want to continue?", ___BRGeneral.GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.No Then Exit Sub
        ' The remote-support client download is opened through the shared URL helper rather than
        ' directly.
        Helpers.ExecuteOpenUrl("https://remote-support.example/tv")
    End Sub

End Class
