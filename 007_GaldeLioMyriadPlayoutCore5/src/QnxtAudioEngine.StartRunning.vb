Imports GaldeLio.Common5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadDatabaseCore5
Imports System.Windows
Imports HelperWpf


Partial Public Class QnxtAudioEngine
    Inherits QaeBase
    Implements IQae

#Region "Start and Stop Log playback"

    ''' <summary>
    ''' Returns False when the start item is missing, the operator cancels, no player is free or the
    ''' log has nothing further to play; True once playback has been set up.
    ''' </summary>
    Private Async Function StartRunningAsync(itemSequence As LogItemSequence, startAfterPlayer As Integer, adoptExistingRunningQaeItems As Boolean, reason As IQae.ChangeModeReasonEnum, silentMode As Boolean) As Task(Of Boolean)
#If DebugVersion Then
        EnterMethod($"itemSequence:{itemSequence.ToString},startAfterPlayer:{startAfterPlayer}")
#End If

        'itemSequence is in the SequenceBase of a valid LogItem

        'we should now just remove any markers or autofade
        'left at some other start point

        Dim highlitItem As QaeBaseItem = Nothing

        Dim highlitLogItem As LogItem = Me._Log.ReadItem(itemSequence.Reference, LogItem.AdditionalInfoEnum.MediaItem)

        If highlitLogItem Is Nothing Then
#If DebugVersion Then
            ExitMethod("Cannot find logItem, no idea where to start")
#End If
            Return False
        End If

        'Make a list of loaded players which are performing an action 
        Dim loadedPlayers = (From p In Me._MediaEngine.MediaPlayers.Players.Values
                             Where p.State.Status <> MediaPlayerState.StatusEnum.Closed AndAlso p.MediaId <> -99 'ignore the Mic
                             Select p).ToList



        'Firstly, see if we have the required item already playing on any player which we can transition into
        If adoptExistingRunningQaeItems Then

            ' Pass 1 searches forward from the chosen item, and pass 2 looks only at the item just
            ' before it. Exit For means a forward match always wins over the previous item.
            For searchDirection = 1 To 2
                Dim searchItem = highlitLogItem

                'We need to start either with the item selected, or the next (or previous) media item      
                If searchDirection = 1 Then
                    Do Until searchItem Is Nothing
                        Select Case searchItem.ItemType
                            Case MyriadItemTypes.Break, MyriadItemTypes.WaitingForGo 'ignore these, carry on down the list
                            Case Else
                                Exit Do
                        End Select
                        searchItem = Me._Log.ReadNextItem(searchItem.Reference, LogItem.AdditionalInfoEnum.MediaItem)
                    Loop
                Else
                    ' This looks back a single item only. A Break or WaitingForGo here ends the
                    ' backward search rather than being skipped over.
                    searchItem = Me._Log.ReadPreviousItem(searchItem.Reference, LogItem.AdditionalInfoEnum.MediaItem)

                    'Never pick up a previous Item which is already playing just past its outro
                    If searchItem IsNot Nothing Then
                        Select Case searchItem.ItemType
                            Case MyriadItemTypes.Break, MyriadItemTypes.WaitingForGo 'ignore these, carry on down the list
                                searchItem = Nothing
                        End Select
                    End If
                End If

                If searchItem Is Nothing Then
                    'not found search in the opposite direction
                Else
                    If MediaEngCoreShared.IsMyriadTypeMediaItem(searchItem.ItemType) Then

                        'is the track playing already
                        Dim validPlayerIndex As Short = Me._MediaEngine.MediaPlayers.GetPlayerIndexByMediaId(0, searchItem.Reference, MediaPlayerState.StatusEnum.OutroStarted)

                        ' An index of 0 is treated as no player found. When the reason is
                        ' EndAtHour, a playing player is only taken over once its status has
                        ' reached OutroStarted.
                        If validPlayerIndex = 0 OrElse (reason = IQae.ChangeModeReasonEnum.EndAtHour AndAlso Me._MediaEngine.MediaPlayers.Players(validPlayerIndex).State.Status < MediaPlayerState.StatusEnum.OutroStarted) Then
                            'No try the opposite direction

                        Else
                            ' The adopted log item takes the media item held by the player rather
                            ' than the one read from the log.
                            searchItem.MediaItem = Me._MediaEngine.MediaPlayers.Players(validPlayerIndex).State.MediaItem?.DeepCopy()

                            Dim qaeItem As QaeMediaItem = QaeBaseItem.GetNewQaeItem(searchItem, QaeBaseItem.QaeItemTypeEnum.MediaItem, Me)
                            Await qaeItem.AdoptPlayerAsync(Me._MediaEngine.MediaPlayers.Players(validPlayerIndex))

                            'we can use this player
                            highlitItem = qaeItem
                            Exit For
                        End If
                    End If
                End If
            Next
        End If

        If highlitItem Is Nothing Then
            '/* this track is not currently playing in a suitable way 
#If DebugVersion Then
            Append($"Highlit item is not found already running anywhere, Loaded Player Count :{loadedPlayers.Count}")
#End If
            ' startAfterPlayer 0 means start from the log without asking, -1 means offer to start
            ' after the longest-running player, and any other value is the MediaId of the player
            ' to follow.
            Dim excludeLoadedPlayers = (startAfterPlayer <> 0) And loadedPlayers.Count > 0
            If excludeLoadedPlayers Then
                'ask the user if they want to start after the longest item in the first player

                If startAfterPlayer = -1 Then
                    'it's the last valid loaded item in the log
                    Dim longestActivePlayer = (From p In loadedPlayers Order By p.State.RemainingTimeToExtro Descending Select p).FirstOrDefault
                    ' If the longest player has no media item, no prompt is shown and playback
                    ' starts fresh from the log.
                    If longestActivePlayer?.State?.MediaItem IsNot Nothing Then
                        Append($"Prompting user if they want to start after longest item")

                        Dim response = TopMostMessageBox.Show($"Do you want to start after '{longestActivePlayer.State.MediaItem.SimpleTitle(True)}' has finished?", "Start Log Playback", MessageBoxButton.YesNoCancel, MessageBoxImage.Question)
                        Select Case response
                            Case MessageBoxResult.Cancel
#If DebugVersion Then
                                ExitMethod("User cancelled choice of starting after current item")
#End If
                                Return False

                            Case MessageBoxResult.Yes
                                'Yes, we want to start after this item
                                'fill the nextItem from the previously loadedid length of the current active item already in progress

                                Dim completeItem = New LogItem(0)
                                If longestActivePlayer?.State?.MediaItem IsNot Nothing Then
                                    MyriadLog.FillLogItemFromMediaItem(completeItem, longestActivePlayer.State.MediaItem, longestActivePlayer.State.MediaItem.ItemType,
                                                               MyriadLog.FillLogItemChainTypeEnum.None, Me._MyriadDatabase, Me._StationId, Me._MyriadDatabase.GetStationAttributesId(Me._StationId))

                                    highlitItem = QaeBaseItem.GetNewQaeItem(completeItem, QaeBaseItem.QaeItemTypeEnum.MediaItem, Me)

                                    Await CType(highlitItem, QaeMediaItem).AdoptPlayerAsync(longestActivePlayer)
                                End If


                            ' Leaving highlitItem as Nothing sends playback down the path that
                            ' needs a free player.
                            Case MessageBoxResult.No
                                'No, we want to start outside of current status
                        End Select
                    End If
                Else
                    ' If no loaded player has this MediaId, nothing is adopted and playback starts
                    ' fresh from the log.
                    Dim activeItem = (From p In loadedPlayers Where p.MediaId = startAfterPlayer).FirstOrDefault


                    If activeItem?.State?.MediaItem IsNot Nothing Then

                        Dim completeItem = New LogItem(0)
                        If activeItem?.State?.MediaItem IsNot Nothing Then
                            MyriadLog.FillLogItemFromMediaItem(completeItem, activeItem.State.MediaItem, activeItem.State.MediaItem.ItemType,
                                                               MyriadLog.FillLogItemChainTypeEnum.None, Me._MyriadDatabase, Me._StationId, Me._MyriadDatabase.GetStationAttributesId(Me._StationId))


                            Dim mediaItem As QaeMediaItem = QaeBaseItem.GetNewQaeItem(completeItem, QaeBaseItem.QaeItemTypeEnum.MediaItem, Me)

                            Await mediaItem.AdoptPlayerAsync(activeItem)
                            highlitItem = mediaItem
                        End If

                    End If
                End If
            End If
        End If

        Me.ClearActiveItems(False, True) 'clear active items from ui

        'set the current hour start time
        Dim startDateTimeUtc As Date = LogItemSequence.GetUtcDateTimeFromSequenceBase(itemSequence.SequenceBase)
        Me._QaeState.CurrentHourDateTimeUtc = startDateTimeUtc

        'add the highlit to the ActiveItemsCollection
        'if the log is playing out properly, this track will already be playing

        'Is the highlit item already playing?

        'all players are stopped (this is now a failure practice by the user)

        Dim startAfterCurrentItem As Boolean = False
        If highlitItem IsNot Nothing Then

            ' Items built from New LogItem(0) keep Reference 0, which is how a follow-on item is
            ' told apart from an adopted log item.
            If highlitItem.LogItem.Reference <> 0 Then
                'its an adopted running item
                Await UpdateQaeItemPlayingStateAsync(highlitItem, LogItemPlayingStateEnum.Playing, True).ConfigureAwait(False)
            Else
                'this is a newly created Qae item - not to be confused with a new LogItem that needs creation
                highlitItem.LogItem.SequenceBase = highlitLogItem.ItemSequence.SequenceBase
                ' Index minus one puts the created item just ahead of the chosen item in the hour,
                ' so the chosen item comes next. For example, chosen index 5 gives the created
                ' item index 4.
                highlitItem.LogItem.SequenceIndex = highlitLogItem.ItemSequence.SequenceIndex - 1
            End If

            Me.AddItemToActiveItems(highlitItem)
            Me.SetQaeStateMainItem(highlitItem)
            Await Me.UpdateActiveItemsListFromDatabaseAsync(True)
        Else
            ' A free player is needed only here, where nothing already playing was adopted.
            If Me._MediaEngine.MediaPlayers.GetAvailablePlayerCount(MediaPlayerState.StatusEnum.Closed) < 1 Then
                MessageBox.Show("There are no empty Players available to use", "Start Log Playback", MessageBoxButton.OK, MessageBoxImage.Warning)
#If DebugVersion Then
                ExitMethod("No available players")
#End If
                Return False
            End If
#If DebugVersion Then
            Append($"Clear Active Events OK")
#End If

            ' Play markers and autofade for the hour are cleared only when this instance is the
            ' on-air controller.
            If Me._OnAirControl IsNot Nothing AndAlso Me._OnAirControl.IsController Then


                'Remove any playMarkers for this hour
                Me.RemoveAllPlayMarkersForHour(itemSequence.SequenceBase)

                'We need to remove any autoFade aspects of this item
                Me.RemoveAutoFadeAndRestoreDropped(itemSequence, silentMode)

#If DebugVersion Then
                Append($"Remove AutoFade OK")
#End If

            End If

            'Cue the next item 
            'if we reorder items - e.g. move something to 2 items after the current item
            'Then this appears in _activeItems - 2 items after the highlit
            'If we replace the current track with something else,. this should appear after the current highlit item

            'we want to update the logitem playing state to playing, but dont want to immediately 
            'update it in the db as we dont complete the outoro until something else starts
            'and only then update that event as completing its outro

            If reason <> IQae.ChangeModeReasonEnum.EndAtHour AndAlso highlitLogItem.ItemType = MyriadItemTypes.Media Then

                ' A plain media item is played directly at the end of the method. Any other item,
                ' or an EndAtHour start, is held behind a Waiting for Go placeholder.
                startAfterCurrentItem = True
                Me.SetQaeStateMainItem(highlitLogItem.ItemSequence)

            Else
                Dim waitingForGoLogItem = New LogItem(0) With {.ItemTitle = "Waiting for Go"}
                Dim newQaeWaitingItem As QaeWaitingForGoItem = CType(QaeBaseItem.GetNewQaeItem(waitingForGoLogItem, QaeBaseItem.QaeItemTypeEnum.WaitingForGoItem, Me), QaeWaitingForGoItem)
                With newQaeWaitingItem
                    ' For EndAtHour the placeholder carries the reason and a different title.
                    If reason = IQae.ChangeModeReasonEnum.EndAtHour Then
                        .Reason = reason
                        .LogItem.ItemTitle = "Waiting for Smart Transfer"
                    End If
                End With

                newQaeWaitingItem.LogItem.SequenceBase = highlitLogItem.ItemSequence.SequenceBase
                ' Like the adopted case, the placeholder sits one index before the chosen item so
                ' the chosen item follows it.
                newQaeWaitingItem.LogItem.SequenceIndex = highlitLogItem.ItemSequence.SequenceIndex - 1

                Me.SetQaeStateMainItem(newQaeWaitingItem)

                Await newQaeWaitingItem.PlayAsync
                Me.AddItemToActiveItems(newQaeWaitingItem)

            End If

            Select Case Await Me.UpdateActiveItemsListFromDatabaseAsync(True)
                ' Results rank in order, so any value from RemainingItemsUnchanged upward counts
                ' as having items to cue. Lower values abort the start.
                Case Is >= UpdateActiveItemsListResultEnum.RemainingItemsUnchanged


#If DebugVersion Then
                    Append($"Cue Next Item OK")
#End If

                Case Else
                    MessageBox.Show("Myriad could not find any further valid items in the Log to use", "Start Log Playback", MessageBoxButton.OK, MessageBoxImage.Warning)
#If DebugVersion Then
                    ExitMethod("Nothing further in the log")
#End If
                    Return False
            End Select
        End If

        With Me._QaeState

            Dim hourStartItem As ILog.HourStartItem = Me._Log.ReadHourStartItem(itemSequence.SequenceBase, silentMode)

            ' With no hour start item, the previous show reference and title stay as they were. A
            ' null field becomes an empty string.
            If hourStartItem IsNot Nothing Then
                .CurrentHourShowReference = If(hourStartItem.ShowReference, "")
                .CurrentHourShowTitle = If(hourStartItem.ShowTitle, "")
            End If


            'before we do this we need to flag the FFWD the controller to the same point so it is ready to take over if we go off the air
            'And that effectively is "Start Log Playback" is about to become "Play"

        End With

        'play the highlightedItem

        If startAfterCurrentItem And Me._ActiveItems.ItemsCount() > 0 Then
            ' This plays only in the direct-media path and only when the active list is not empty.
            ' Otherwise only the timings are refreshed.
            Await Me._ActiveItems.Values.FirstOrDefault.PlayAsync()
        Else
            ' These calls are not awaited, so the method can return True before timing and
            ' now-playing updates finish.
            Call Me.UpdateLogItemTimingAsync(New UpdateLogItemTimingParamsStruct(True, True, silentMode), False)
        End If

        Call Me.UpdateNowPlayingInformationAsync(True, True)

#If DebugVersion Then
        ExitMethod("Success")
#End If

        Return True
    End Function
#End Region

End Class
