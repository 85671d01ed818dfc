' Adds one new item to the log directly above the highlighted row, with the item's type chosen by
' the caller. The single method first records a metrics event, then reads the highlighted log item
' and the user's mass-edit permission, and branches on the type. Each branch gathers details from
' a dialog or browser, builds a LogItem, asks _Log for an insert sequence before the highlighted
' item, writes it with WriteNewItem and, on success, awaits RefreshDisplayAsync. A cancelled
' dialog, no highlighted row, or a sequence whose SequenceBase is zero ends the call without
' writing. Media and video items may also write a bound companion item next to the new one.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.HardwareServiceCore5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.SocialMedia
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5.Hardware
Imports GongSolutions.Wpf.DragDrop
Imports GongSolutions.Wpf.DragDrop.Utilities
Imports Newtonsoft.Json

Partial Public Class LogView
    Inherits UserControl
    Implements INotifyPropertyChanged
    Implements IDragSource
    Implements IDropTarget
    Implements IViewTileSmartInfoSource
    Implements IViewTileDatabase
    Implements IViewTileDatabaseBasic
    Implements IViewTileStation
    Implements IViewTilePlayout
    Implements IViewTileEngine
    Implements IViewTileQae
    Implements IViewTileHardware
    Implements IViewTileScheduledLog
    Implements IViewTileNotification
    Implements IViewTilePreferences
    Implements IJogable


#Region "Add, move, delete and so on"

    ''' <summary>
    ''' Async Sub, so callers cannot await it or learn whether anything was added; every exit path
    ''' simply returns. A Nothing item type does nothing at all, not even the metrics event.
    ''' </summary>
    Private Async Sub AddNewItemAsync(itemType As MyriadItemTypes?)

        If itemType IsNot Nothing Then

            'track metrics event
            Dim calledFrom As PlayoutCoreShared.DelegateCommandCallerTypeEnum = PlayoutCoreShared.GetDelegateCommandCallerType(New StackTrace())
            ' The caller type comes from a fresh StackTrace classified by
            ' GetDelegateCommandCallerType, so the event records how the command was invoked
            ' alongside the requested item type name.
            Dim dict = New Dictionary(Of String, String) From {{"callerType", calledFrom.ToString()}, {"itemType", itemType.Value.ToString()}}
            MetricsWatcher.TrackEvent("AddNewItem", dict, Nothing)

            ' A row must be highlighted, since a HighlitIndex below zero means none is. Every
            ' branch inserts the new item immediately before that row's log item.
            If _VisibleLogViewItems IsNot Nothing AndAlso _VisibleLogViewItems.HighlitIndex >= 0 Then

                ' Any missing link in the user, permissions or log chain leaves this False. It is
                ' passed to every GetInsertSequenceBefore call for the main item.
                Dim canMassEditLog = If(CurrentUser?.MyriadPermissions?.Log?.CanMassEditLog, False)

                Dim logItem = _VisibleLogViewItems(_VisibleLogViewItems.HighlitIndex).LogItem

                ' A highlighted row with no LogItem adds nothing.
                If logItem IsNot Nothing Then

                    Select Case itemType.Value

                        ' Timed item types carry no media, only a reference time the user picks.
                        ' The suggestion offered is one minute after the highlighted item's start.
                        Case MyriadItemTypes.Music, MyriadItemTypes.RadioGroupAt,
                             MyriadItemTypes.Stopset, MyriadItemTypes.EndOfHour,
                             MyriadItemTypes.SoftTime

                            '- get the estimated start datetime of the item before this one,
                            '  or calculate, if the preceding item is not present
                            '  (or if it has no estimated start time)

                            Dim earlyDuration = TimeSpan.FromSeconds(90)

                            ' A Date above DateTime.MinValue means an estimate has been set;
                            ' otherwise the item's reference time is used. Only the local time of
                            ' day is kept here; the date is rebuilt later from the new item's
                            ' sequence base.
                            Dim estimatedPreviousStartTime As TimeSpan = If(logItem.EstimatedStartDateTimeUtc.Date > DateTime.MinValue,
                                                                            logItem.EstimatedStartDateTimeUtc.ToLocalTime().TimeOfDay,
                                                                            logItem.ReferenceDateTimeUtc.ToLocalTime().TimeOfDay)
                            ' Truncates to whole minutes and adds one. For example, 14:37:42
                            ' becomes 14:38:00, while 23:59:10 becomes 24:00:00, which the check
                            ' below catches.
                            estimatedPreviousStartTime = New TimeSpan(estimatedPreviousStartTime.Hours, estimatedPreviousStartTime.Minutes, 0) + TimeSpan.FromMinutes(1)
                            estimatedPreviousStartTime = ModGeneral.Min(estimatedPreviousStartTime, New TimeSpan(0, estimatedPreviousStartTime.Hours, 59, 59, 999))

                            ' Once added to the base date, a value of a whole day or more would
                            ' push referenceDateTime into another day. For example, a highlighted
                            ' item estimated at 23:59:40 gives 24:00:00 above, which is replaced
                            ' here by 23:59:59.500.
                            If estimatedPreviousStartTime >= New TimeSpan(1, 0, 0, 0) Then
                                'always go into the day's last seconds to prevent moving to the following/previous days
                                estimatedPreviousStartTime = New TimeSpan(0, 23, 59, 59, 500)
                            End If

                            '- For a soft time, use the "EditSoftTimeWindow" to get the start and early time.
                            '  For all others, use the "SelectTimeWindow" to get the start time

                            If itemType.Value = MyriadItemTypes.SoftTime Then
                                ' The soft time dialog starts from the suggested time and the 90
                                ' second early duration; the user's choices are read back from the
                                ' same param object afterwards.
                                Dim param = New EditSoftTimeWindow.EditSoftTimeWindowParams() With {
                                    .SelectedTime = estimatedPreviousStartTime,
                                    .EarlyDuration = earlyDuration
                                }

                                ' Cancelling either dialog exits before any LogItem is built, so
                                ' nothing is written and nothing refreshes.
                                If Not EditSoftTimeWindow.Show(Me, param, "", "Edit Soft Time") Then Exit Sub

                                estimatedPreviousStartTime = param.SelectedTime
                                earlyDuration = param.EarlyDuration
                            Else
                                ' Hours and minutes only, matching the whole-minute suggestion
                                ' built above.
                                Dim param = New Common5.SelectTimeWindow.SelectTimeWindowParams() With {
                                    .TimeParts = Common5.SelectTimeWindow.SelectTimeWindowParams.TimePartsEnum.HoursAndMinutes
                                }

                                If Not Common5.SelectTimeWindow.Show(Me, estimatedPreviousStartTime,
                                                                     $"Add new {MediaEngCoreShared.GetItemTypeName(itemType.Value, ItemDescriptionTypeEnum.Full)}",
                                                                     "Select date/time",
                                                                     param) Then Exit Sub
                            End If

                            ' Built by hand with no media behind it; the type, reference time,
                            ' status and chain set below are all it carries.
                            Dim newItem = New LogItem()

                            With newItem
                                ' Asks the log for a sequence that sorts before the highlighted
                                ' item. A SequenceBase of 0 means no slot was given, and the add
                                ' is abandoned silently.
                                .ItemSequence = _Log.GetInsertSequenceBefore(logItem.ItemSequence, canMassEditLog, False)
                                If .ItemSequence.SequenceBase = 0 Then Exit Sub

                                ' Takes the local calendar day of the new sequence's base and adds
                                ' the chosen time of day, for example that day plus 14:38:00, then
                                ' converts back to UTC. The reference time therefore lands on the
                                ' day the sequence belongs to, not the current day.
                                Dim referenceDateTime = .SequenceBaseDateTimeUtc.ToLocalTime().Date + estimatedPreviousStartTime

                                .ItemType = itemType.Value
                                .ReferenceDateTimeUtc = referenceDateTime.ToUniversalTime()

                                If .ItemType = MyriadItemTypes.SoftTime Then
                                    ' Information(1) holds the soft time's early window in
                                    ' seconds; the default 90 seconds is stored as 90.0. Other
                                    ' timed types leave it untouched.
                                    .Information(1) = CSng(earlyDuration.TotalSeconds)
                                End If

                                ' The new item takes the highlighted item's estimated start, since
                                ' it is inserted just before that item.
                                .EstimatedStartDateTimeUtc = logItem.EstimatedStartDateTimeUtc
                                ' An end of hour marker is added in Preview status, while music,
                                ' radio group, stopset and soft time items start as Waiting. All
                                ' of them chain with Continue, whatever the station's
                                ' NewItemsStopAtEnd setting.
                                .ItemStatus = If(.ItemType = MyriadItemTypes.EndOfHour, LogItemStatusEnum.Preview, LogItemStatusEnum.Waiting)
                                .ChainType = LogItemChainTypeEnum.Continue
                            End With

                            ' When the write fails, nothing is refreshed and the method just ends.
                            If _Log.WriteNewItem(newItem, False) Then

                                'after a new item is written, unshelve the watchers
                                Select Case newItem.ItemType
                                    ' In this branch only RadioGroupAt can reach here. When the
                                    ' Qae is running, the refresh waits half a second first;
                                    ' otherwise Exit Select skips the delay and the refresh still
                                    ' follows.
                                    Case MyriadItemTypes.RadioGroupAt, MyriadItemTypes.RadioGroupDown
                                        If Qae?.QaeState IsNot Nothing AndAlso Qae.QaeState.IsRunning Then
                                            ' Task.Delay 500 milliseconds.
                                            Await Task.Delay(500)
                                        Else
                                            Exit Select
                                        End If
                                End Select

                                Await RefreshDisplayAsync()
                            End If

                        ' Media items come from the audio-file browser, which opens at the user's
                        ' last browsed media id.
                        Case MyriadItemTypes.Media
                            'get the new media item, which will be shown and played
                            Dim newMedia = DbCoreShared.BrowseForMediaItem(_MyriadDatabaseBasic, StationId, CurrentUser, Me, _CurrentUser.Preferences.MediaItems.LastBrowsedMediaId, MediaItem.ContentTypesEnum.AudioFile)
                            ' A closed browser returns Nothing and ends the add.
                            If newMedia Is Nothing Then Exit Sub

                            'remember this one
                            _CurrentUser.Preferences.MediaItems.LastBrowsedMediaId = newMedia.MediaId

                            'create a log-item
                            Dim newItem = _Log.GetNewLogItemFromMediaItem(newMedia)
                            ' GetNewLogItemFromMediaItem can return Nothing for a media item. The
                            ' browse position remembered just above is kept even then.
                            If newItem Is Nothing Then Exit Sub

                            With newItem
                                ' The same insert-before rule applies as for the timed items, and
                                ' a zero SequenceBase abandons the add silently.
                                .ItemSequence = _Log.GetInsertSequenceBefore(logItem.ItemSequence, canMassEditLog, False)
                                If .ItemSequence.SequenceBase = 0 Then Exit Sub

                                .EstimatedStartDateTimeUtc = logItem.EstimatedStartDateTimeUtc
                            End With

                            'write it, do not refresh
                            'then refresh the display, preserving the highlit index
                            If Not _Log.WriteNewItem(newItem, False) Then Exit Sub

                            ' A media item may name a bound companion item. It is read from the
                            ' database by BoundItemMediaId and positioned relative to the new
                            ' item, not the highlighted row.
                            If newMedia.HasBoundItem Then
                                'write any bound item for the new item

                                'create a log-item
                                Dim boundItem = _MyriadDatabaseBasic.MediaBasic.ReadItem(newMedia.BoundItemMediaId, True)
                                ' If the bound id does not read back, or cannot become a log item,
                                ' it is skipped silently; the main item stays written.
                                If boundItem IsNot Nothing Then
                                    Dim newBoundLogItem = _Log.GetNewLogItemFromMediaItem(boundItem)
                                    If newBoundLogItem IsNot Nothing Then

                                        newBoundLogItem.EstimatedStartDateTimeUtc = newItem.EstimatedStartDateTimeUtc

                                        ' Before asks for a slot ahead of the new item, and After
                                        ' for one behind it. Both calls pass False for the mass
                                        ' edit flag, whatever the user's permission.
                                        Select Case newMedia.BoundItemPosition
                                            Case MediaItem.BoundItemPositionEnum.Before
                                                newBoundLogItem.ItemSequence = _Log.GetInsertSequenceBefore(newItem.ItemSequence, False, False)

                                            Case MediaItem.BoundItemPositionEnum.After
                                                newBoundLogItem.ItemSequence = _Log.GetInsertSequenceAfter(newItem.ItemSequence, False, False)
                                        End Select
                                        ' A zero SequenceBase skips the bound write. Its result is
                                        ' not checked, and the display refreshes either way.
                                        If newBoundLogItem.ItemSequence.SequenceBase > 0 Then _Log.WriteNewItem(newBoundLogItem, False)

                                    End If
                                End If
                            End If

                            ' The refresh runs once, after the main item and any bound item are
                            ' written.
                            Await RefreshDisplayAsync()

                        ' Video items use the library browser instead. It is given the item type,
                        ' the highlighted item's local estimated start, the log tile's library
                        ' preferences and the station.
                        Case MyriadItemTypes.Video, MyriadItemTypes.VideoAudio
                            'get the new media item, which will be shown and played
                            Dim newMedia = Await PlayoutCoreShared.BrowseForLibraryItemAsync(Me,
                                                                                             Me.MyriadDatabaseBasic,
                                                                                             Me.CurrentUser,
                                                                                             Me.MediaEngine,
                                                                                             Me.Qae,
                                                                                             Me.AppCallback,
                                                                                             Me.StationRecentInfo,
                                                                                             New PlayoutCoreShared.BrowseForLibraryItemParams() With {
                                                                                                 .MyriadItemType = itemType.Value,
                                                                                                 .LogItemDateTimeLocal = logItem.EstimatedStartDateTimeUtc.ToLocalTime(),
                                                                                                 .LibraryTilePreferences = Me.LogTilePreferences?.LibraryViewPreferences,
                                                                                                 .StationId = Me.StationId
                                                                                             })
                            ' The rest mirrors the media branch: create the log item, insert it
                            ' before the highlighted row, write it, then add any bound companion.
                            If newMedia Is Nothing Then Exit Sub

                            'create a log-item
                            Dim newItem = _Log.GetNewLogItemFromMediaItem(newMedia)
                            If newItem Is Nothing Then Exit Sub

                            With newItem
                                .ItemSequence = _Log.GetInsertSequenceBefore(logItem.ItemSequence, canMassEditLog, False)
                                If .ItemSequence.SequenceBase = 0 Then Exit Sub

                                .EstimatedStartDateTimeUtc = logItem.EstimatedStartDateTimeUtc
                            End With

                            'write it, do not refresh
                            If Not _Log.WriteNewItem(newItem, False) Then Exit Sub

                            ' Bound companion handling is the same as in the media branch,
                            ' including passing False for mass editing and ignoring the bound
                            ' write result.
                            If newMedia.HasBoundItem Then
                                'write any bound item for the new item

                                'create a log-item
                                Dim boundItem = _MyriadDatabaseBasic.MediaBasic.ReadItem(newMedia.BoundItemMediaId, True)
                                If boundItem IsNot Nothing Then
                                    Dim newBoundLogItem = _Log.GetNewLogItemFromMediaItem(boundItem)
                                    If newBoundLogItem IsNot Nothing Then

                                        newBoundLogItem.EstimatedStartDateTimeUtc = newItem.EstimatedStartDateTimeUtc

                                        Select Case newMedia.BoundItemPosition
                                            Case MediaItem.BoundItemPositionEnum.Before
                                                newBoundLogItem.ItemSequence = _Log.GetInsertSequenceBefore(newItem.ItemSequence, False, False)

                                            Case MediaItem.BoundItemPositionEnum.After
                                                newBoundLogItem.ItemSequence = _Log.GetInsertSequenceAfter(newItem.ItemSequence, False, False)
                                        End Select
                                        If newBoundLogItem.ItemSequence.SequenceBase > 0 Then _Log.WriteNewItem(newBoundLogItem, False)

                                    End If
                                End If
                            End If

                            'then refresh the display - it's basically a new item and needs to be redrawn
                            Await RefreshDisplayAsync()

                        ' Auto hooks start from the station's default auto hook settings, which
                        ' are shown for editing. Declining the editor writes nothing.
                        Case MyriadItemTypes.AutoHook
                            'show the auto hook
                            Dim autoHookParams = DevComponents.WPF.Controls.CloneObject.Clone(_Log.StationSettings.AutoHooks.Defaults)

                            If DbCoreShared.EditAutoHook(Me, _MyriadDatabaseBasic, autoHookParams) Then

                                Dim newItem = New LogItem()

                                With newItem
                                    .ItemType = MyriadItemTypes.AutoHook
                                    .ItemSequence = _Log.GetInsertSequenceBefore(logItem.ItemSequence, canMassEditLog, False)
                                    If .ItemSequence.SequenceBase = 0 Then Exit Sub

                                    .EstimatedStartDateTimeUtc = logItem.EstimatedStartDateTimeUtc
                                    ' The edited settings are kept as JSON text in
                                    ' InformationString(1) rather than in separate fields.
                                    .InformationString(1) = JsonConvert.SerializeObject(autoHookParams)
                                    ' NewItemsStopAtEnd selects Start, otherwise Continue. Every
                                    ' hand-built item uses this same rule except the timed types
                                    ' above and sweeper split groups.
                                    .ChainType = If(_Log.StationSettings.LogEditing.NewItemsStopAtEnd, LogItemChainTypeEnum.Start, LogItemChainTypeEnum.Continue)
                                    .ItemStatus = LogItemStatusEnum.Waiting
                                End With

                                'write it, do not refresh
                                If _Log.WriteNewItem(newItem, False) Then

                                    'then refresh the display - it happens!
                                    Await RefreshDisplayAsync()
                                End If
                            End If

                        ' Jingle items go through the library browser restricted to audio files.
                        ' Unlike media and video, no bound companion is added.
                        Case MyriadItemTypes.JingleBoth
                            Dim newMedia = Await PlayoutCoreShared.BrowseForLibraryItemAsync(Me,
                                                                                             Me.MyriadDatabaseBasic,
                                                                                             Me.CurrentUser,
                                                                                             Me.MediaEngine,
                                                                                             Me.Qae,
                                                                                             Me.AppCallback,
                                                                                             Me.StationRecentInfo,
                                                                                             New PlayoutCoreShared.BrowseForLibraryItemParams() With {
                                                                                                 .MyriadItemType = MyriadItemTypes.JingleBoth, 'the item type of the parameter must be present
                                                                                                 .RequiredContentType = MediaItem.ContentTypesEnum.AudioFile,
                                                                                                 .LogItemDateTimeLocal = logItem.EstimatedStartDateTimeUtc.ToLocalTime(),
                                                                                                 .LibraryTilePreferences = Me.LogTilePreferences?.LibraryViewPreferences,
                                                                                                 .StationId = Me.StationId
                                                                                             })
                            If newMedia Is Nothing Then Exit Sub

                            'create a log-item
                            Dim newItem = _Log.GetNewLogItemFromMediaItem(newMedia)
                            If newItem Is Nothing Then Exit Sub

                            With newItem
                                .ItemSequence = _Log.GetInsertSequenceBefore(logItem.ItemSequence, canMassEditLog, False)
                                If .ItemSequence.SequenceBase = 0 Then Exit Sub

                                .EstimatedStartDateTimeUtc = logItem.EstimatedStartDateTimeUtc
                            End With

                            'write it, do not refresh
                            If _Log.WriteNewItem(newItem, False) Then

                                'then refresh the display - it's a new item
                                Await RefreshDisplayAsync()
                            End If

                        ' A track change item has no media; its content comes from the notes
                        ' editor, which edits newItem directly.
                        Case MyriadItemTypes.VirtualTrackChange
                            'this was AddItemAnnounce, now replaced to allow hints to be added!

                            Dim newItem = New LogItem()

                            With newItem
                                .ItemType = MyriadItemTypes.VirtualTrackChange
                                .ItemSequence = _Log.GetInsertSequenceBefore(logItem.ItemSequence, canMassEditLog, False)
                                If .ItemSequence.SequenceBase = 0 Then Exit Sub

                                .EstimatedStartDateTimeUtc = logItem.EstimatedStartDateTimeUtc
                                .ItemReference = ""
                                ' The sequence is computed before the editor opens. Cancelling the
                                ' editor exits, so the item is never written.
                                If Not DbCoreShared.EditLogItemNotes(Me, _MyriadDatabaseBasic, True, newItem) Then Exit Sub

                                .ChainType = If(_Log.StationSettings.LogEditing.NewItemsStopAtEnd, LogItemChainTypeEnum.Start, LogItemChainTypeEnum.Continue)
                                .ItemStatus = LogItemStatusEnum.Waiting
                            End With

                            'write it, do not refresh
                            If _Log.WriteNewItem(newItem, False) Then

                                'then refresh the display - it happens!
                                Await RefreshDisplayAsync()
                            End If

                        ' The post is edited first, so nothing touches the log if the user
                        ' cancels.
                        Case MyriadItemTypes.PostSocialMedia
                            'edit the social media post
                            Dim newSocialMediaPost = New SocialMediaPostParams()

                            Dim socialScriptsFileLocation As String = Nothing

                            ' The social scripts folder location is available only from a full
                            ' MyriadDatabase. With only the basic interface, Nothing is passed to
                            ' the editor.
                            If TypeOf _MyriadDatabaseBasic Is MyriadDatabase Then
                                socialScriptsFileLocation = CType(_MyriadDatabaseBasic, MyriadDatabase).FileLocations.Social
                            End If

                            If Not DbCoreShared.EditSocialMediaPost(Me, _MyriadDatabaseBasic, socialScriptsFileLocation, CurrentUser, newSocialMediaPost) Then

                                Exit Sub

                            End If

                            Dim newItem = New LogItem()

                            With newItem
                                .ItemType = MyriadItemTypes.PostSocialMedia
                                .ItemSequence = _Log.GetInsertSequenceBefore(logItem.ItemSequence, canMassEditLog, False)
                                If .ItemSequence.SequenceBase = 0 Then Exit Sub

                                .EstimatedStartDateTimeUtc = logItem.EstimatedStartDateTimeUtc
                                .ItemReference = ""

                                ' Each platform flag is a nullable Boolean, and Nothing counts as
                                ' not selected. Selected targets append fixed tags in this order:
                                ' Twitter plus in-app gives "twitapp", and all three give
                                ' "twitfaceapp".
                                If newSocialMediaPost.PostToTwitter IsNot Nothing Then

                                    If CType(newSocialMediaPost.PostToTwitter, Boolean) Then .ItemReference &= "twit"
                                End If
                                If newSocialMediaPost.PostToFacebook IsNot Nothing Then

                                    If CType(newSocialMediaPost.PostToFacebook, Boolean) Then .ItemReference &= "face"
                                End If
                                If newSocialMediaPost.InAppNotification IsNot Nothing Then
                                    If CType(newSocialMediaPost.InAppNotification, Boolean) Then .ItemReference &= "app"
                                End If

                                ' The message is stored twice, as the item's title and in
                                ' InformationString(1).
                                .ItemTitle = newSocialMediaPost.MessageToPost
                                .InformationString(1) = newSocialMediaPost.MessageToPost
                                .ChainType = If(_Log.StationSettings.LogEditing.NewItemsStopAtEnd, LogItemChainTypeEnum.Start, LogItemChainTypeEnum.Continue)
                                .ItemStatus = LogItemStatusEnum.Waiting
                            End With

                            'write it, do not refresh
                            If _Log.WriteNewItem(newItem, False) Then

                                'then refresh the display - it happens!
                                Await RefreshDisplayAsync()
                            End If


                        Case MyriadItemTypes.RadioGroupDown
                            ' Split groups cannot be added in remote mode.
                            If RemoteMode Then Exit Sub

                            Dim splitGroup = Await DbCoreShared.BrowseForSplitItemAsync(Me, CType(_MyriadDatabaseBasic, MyriadDatabase), StationId, CurrentUser, 0)
                            ' A cancelled split group browser ends the add.
                            If splitGroup Is Nothing Then Exit Sub

                            'write it, do not refresh
                            Dim newItem = New LogItem()
                            With newItem
                                .ItemSequence = _Log.GetInsertSequenceBefore(logItem.ItemSequence, canMassEditLog, False)
                                If .ItemSequence.SequenceBase = 0 Then Exit Sub

                                .EstimatedStartDateTimeUtc = logItem.EstimatedStartDateTimeUtc
                                .ItemType = itemType.Value
                                .ItemTitle = splitGroup.GroupTitle
                                ' Information(1) holds the group id, and Information(2) and (3)
                                ' hold its shortest and longest lengths in seconds, for example
                                ' 28.5 and 31.0. ActualLength takes the effective length.
                                .Information(1) = splitGroup.GroupId
                                .ActualLength = splitGroup.EffectiveLength
                                .Information(2) = CSng(splitGroup.ShortestLength.TotalSeconds)
                                .Information(3) = CSng(splitGroup.LongestLength.TotalSeconds)

                                ' A sweeper group always chains as SweeperSplit, ignoring the
                                ' station's NewItemsStopAtEnd setting.
                                If splitGroup.IsSweeper Then
                                    .ChainType = LogItemChainTypeEnum.SweeperSplit
                                Else
                                    .ChainType = If(_Log.StationSettings.LogEditing.NewItemsStopAtEnd, LogItemChainTypeEnum.Start, LogItemChainTypeEnum.Continue)
                                End If

                                ' A group with an effective length of 0 seconds is added as
                                ' Preview; anything longer is added as Waiting.
                                .ItemStatus = If(splitGroup.EffectiveLength.TotalSeconds > 0, LogItemStatusEnum.Waiting, LogItemStatusEnum.Preview)
                                .EstimatedStartDateTimeUtc = logItem.EstimatedStartDateTimeUtc
                            End With

                            ' This uses the same post-write wait as the timed branch: with the Qae
                            ' running, the refresh comes half a second later.
                            If _Log.WriteNewItem(newItem, False) Then

                                'after a new item is written, unshelve the watchers.
                                Select Case newItem.ItemType
                                    Case MyriadItemTypes.RadioGroupAt, MyriadItemTypes.RadioGroupDown
                                        If Qae?.QaeState IsNot Nothing AndAlso Qae.QaeState.IsRunning Then
                                            ' Task.Delay 500 milliseconds.
                                            Await Task.Delay(500)
                                        Else
                                            Exit Select
                                        End If
                                End Select

                                Await RefreshDisplayAsync()
                            End If


                        Case MyriadItemTypes.Hardware ' Add Hardware line.
                            ' Hardware lines cannot be added in remote mode.
                            If RemoteMode Then Exit Sub

                            ' Only playout lines are offered. After the dialog, this object
                            ' supplies the device connection, line index and line state used
                            ' below.
                            Dim myriadLine As New SelectHardwareLineWindow.HardwareLineParams() With {
                                .RequiredLineType = HardwareLineTypeEnum.Playout
                            }

                            If Not PlayoutCoreShared.SelectHardwareLine(Me,
                                                                        _MyriadDatabaseBasic,
                                                                        HardwareManager,
                                                                        CurrentUser,
                                                                        myriadLine) Then Exit Sub

                            ' Unlike the other branches, this one is wrapped, so a failure while
                            ' building or writing is reported instead of escaping the Async Sub.
                            Try
                                Dim newItem = New LogItem()

                                With newItem
                                    .ItemType = MyriadItemTypes.Hardware
                                    .ItemSequence = _Log.GetInsertSequenceBefore(logItem.ItemSequence, canMassEditLog, False)
                                    ' Exit Try leaves without writing or refreshing, the same
                                    ' outcome as Exit Sub in the other branches.
                                    If .ItemSequence.SequenceBase = 0 Then Exit Try

                                    .EstimatedStartDateTimeUtc = logItem.EstimatedStartDateTimeUtc
                                    Dim description As String = ""
                                    Dim line As Line = HardwareManager.GetLineInformation(myriadLine.DeviceConnectionIndex, myriadLine.LineIndex)

                                    ' If the line cannot be found, the description is only the
                                    ' state, for example " On". A line found as "Mic 1" gives "Mic
                                    ' 1 On".
                                    If line IsNot Nothing Then description &= line.Description
                                    Select Case myriadLine.LineState
                                        Case HardwareLineStateEnum.Off
                                            description &= " Off"
                                        Case HardwareLineStateEnum.On
                                            description &= " On"
                                        Case Else
                                            ' States other than Off and On use the enum's
                                            ' description text.
                                            description &= " " & EnumFunctions.EnumDescription(myriadLine.LineState)
                                    End Select
                                    .ItemTitle = description
                                    .Information(1) = myriadLine.DeviceConnectionIndex * 100 + myriadLine.LineIndex
                                    ' The line state is stored as its integer enum value.
                                    .Information(2) = CInt(myriadLine.LineState)
                                    .ChainType = If(_Log.StationSettings.LogEditing.NewItemsStopAtEnd, LogItemChainTypeEnum.Start, LogItemChainTypeEnum.Continue)
                                    .ItemStatus = LogItemStatusEnum.Waiting
                                End With

                                'write it, refresh
                                If _Log.WriteNewItem(newItem, False) Then
                                    Await RefreshDisplayAsync()
                                End If

                            Catch ex As Exception
                                ' The error is reported, and the add ends without a refresh.
                                ___BRDebug.ReportError("adding the Hardware Line to the Log", ex, False)
                            End Try

                    End Select

                End If
            End If
        End If

    End Sub

#End Region
End Class
