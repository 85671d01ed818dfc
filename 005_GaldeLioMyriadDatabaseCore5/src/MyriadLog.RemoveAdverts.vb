' Removes the scheduled advert breaks from a range of log hours for a station. RemoveAdvertsAsync
' rounds the range to whole hours, opens one database connection and walks the range hour by hour,
' handing each hour to PrvRemoveAdvertsFromHourAsync and then marking that hour edited. Within an
' hour, adverts are grouped into breaks by their reference time. Each removable break keeps its
' first item, which is blanked to a Bad entry, and its other items are deleted. The first failed
' hour stops the run; once every hour succeeds, rejected adverts may be purged and listeners, the
' history log and a notification are told.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports GaldeLio.Common5
Imports GaldeLio.Directory5.EventItem
Imports GaldeLio.LicensingCore5
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadDatabaseCore5.Notifications
Imports GaldeLio.MyriadMediaEngineCore5
Imports MyriadLogItem = GaldeLio.MyriadDatabaseCore5.LogItem


Partial Public Class MyriadLog
	Implements ILog, INotifyPropertyChanged



    ''' <summary>
    ''' Returns a failed result as soon as one hour fails, and hours already processed stay
    ''' processed. The progress item, history log and debug output are updated on both the success
    ''' and the failure path.
    ''' </summary>
    Public Async Function RemoveAdvertsAsync(ByVal params As RemoveAdvertsParams, ByVal progress As ProgressItem, ByVal silentMode As Boolean) As Task(Of RemoveAdvertsResult)

        Dim DebugMsg As New DebugMessage($"stationId {StationId},FirstHourUtc {params.FirstHourUtc}, LastHourUtc {params.LastHourUtc}, forceBreakRemoval {params.ForceBreakRemoval}",
                                               "RemoveAdvertsAsync")

        ' Truncates the start to the top of its hour and stretches the end to the last second of
        ' its hour. For example, 10:25 to 12:40 becomes 10:00:00 to 12:59:59, so the loop covers
        ' hours 10, 11 and 12, and the history, event and notification report whole hours.
        params.FirstHourUtc = params.FirstHourUtc.Date.AddHours(params.FirstHourUtc.Hour)
        params.LastHourUtc = params.LastHourUtc.Date + New TimeSpan(params.LastHourUtc.Hour, 59, 59)

        If progress IsNot Nothing Then
            progress.Caption = "Getting connection to the database"
            progress.Progress = 0
        End If

        Dim cn As SqlConnection
        Try
            ' Any exception from opening the connection or from the work inside the Using block
            ' lands in the single Catch below, which reports it and returns a failed result.
            cn = Await _MyriadDatabase.GetNewDbConnectionAsync(False)

            '-------- Use connection ------------
            Using cn

                Dim localTime As Date
                ' The loop variable stays at minute zero and steps one hour at a time, so it
                ' passes LastHourUtc (hh:59:59) only after the last hour's start has been handled.
                localTime = params.FirstHourUtc.ToUniversalTime

                'Parse each hour 
                Do While localTime <= params.LastHourUtc

                    Dim DebugMsg2 As New DebugMessage($"CurrentHour '{localTime}'")

                    If progress IsNot Nothing Then
                        ' Gives percent done by elapsed hours. For 10:00 to 12:59:59 the span is
                        ' just under 3 hours, so 11:00 shows about 33. Max keeps the divisor at
                        ' least 1, so a single-hour range, whose span is just under one hour,
                        ' shows 0 instead of dividing by a fraction.
                        progress.Progress = 100 * ((localTime - params.FirstHourUtc).TotalHours / Max((params.LastHourUtc - params.FirstHourUtc).TotalHours, 1))
                    End If

                    If progress IsNot Nothing Then progress.Caption = $"Removing Adverts for {localTime.ToLocalTime.ToString("g")}"
                    ' Passes no preloaded items, no transaction and no progress object, so the
                    ' helper reads the hour's adverts itself and reports no sub-progress.
                    If Await PrvRemoveAdvertsFromHourAsync(localTime, Nothing, cn, Nothing, params.ForceBreakRemoval, Nothing, silentMode) = False Then
                        If progress IsNot Nothing Then progress.Success = ProgressItem.SuccessEnum.Failed
                        ' Records the whole requested range as failed, not only the hour that
                        ' failed.
                        LogActionWithDatesToHistory(SecurityLogging.ScheduledLogEventIdsEnum.LogAdvertsRemoved, params.FirstHourUtc, params.LastHourUtc, "Failed to remove adverts", DirectoryEventStatusEnum.Failed)

                        DebugMsg.Append("failed to remove")
                        DebugMsg.ToOutput(DebugMode.Normal, "RemoveAdvertsAsync")
                        Return New RemoveAdvertsResult(False)
                    End If
                    '--------- Mark the hour as edited by the CB ------------------------
                    Dim sequence = GetSequenceWithHourStartIndex(localTime)
                    ' Reached only after the hour succeeded. It flags the hour, addressed by its
                    ' start sequence, as edited.
                    ItemEditedUpdateTimes(sequence, Nothing, False, False, silentMode)

                    '--- Increment the hour, and clean up variables ---
                    localTime = localTime.AddHours(1)
                Loop
                '--------------------- Remove any rejected items -----------------------------
                If params.PreserveRejectedItems = False Then
                    ' Runs once after all hours succeed, over the whole rounded range, and is
                    ' limited to advert items.
                    Await _MyriadDatabase.RemoveRejectedItemsAsync(StationId, params.FirstHourUtc.ToUniversalTime, params.LastHourUtc.ToUniversalTime,
                                   MyriadItemTypes.Advert, silentMode)
                End If

                If progress IsNot Nothing Then
                    progress.Progress = 100
                    progress.Success = ProgressItem.SuccessEnum.Success
                End If
                ' The event and the success history entry are raised only after every hour and the
                ' optional rejected-item purge have finished.
                RaiseEvent HoursChangedEvent(Me, params.FirstHourUtc, params.LastHourUtc, ILog.HoursChangeTypeEnum.AdvertsRemoved)
                LogActionWithDatesToHistory(SecurityLogging.ScheduledLogEventIdsEnum.LogAdvertsRemoved, params.FirstHourUtc, params.LastHourUtc, "", DirectoryEventStatusEnum.Success)

                Dim nType As NotificationTypeEnum
                nType = NotificationTypeEnum.ScheduleUserRemovedHoursAdverts
                Dim nparams As NotificationParams

                ' Falls back to the station id when there is no StationInfo and to "(Unknown)"
                ' when there is no current user. The range is shown in local time.
                nparams = Notifications.Manager.GetNotificationParams(nType,
                             If(StationInfo IsNot Nothing, StationInfo.StationName, StationId), If(params.CurrentUser Is Nothing, "(Unknown)", params.CurrentUser.Name),
                             params.FirstHourUtc.ToLocalTime.ToString, params.LastHourUtc.ToLocalTime.ToString)

                ' Sends the notification only when StationInfo exists, addressed to its
                ' family-settings station id. The returned task is not awaited, so this method
                ' returns without waiting for it.
                If StationInfo IsNot Nothing Then _MyriadDatabase.NotificationManager.TriggerNotificationAsync(nType, StationInfo.FamilySettingsStationId, nparams)

                DebugMsg.Append("Success")
                DebugMsg.ToOutput(DebugMode.Normal, "RemoveAdvertsAsync")
                Return New RemoveAdvertsResult(True)

            End Using

        Catch ex As Exception
            If progress IsNot Nothing Then progress.Success = ProgressItem.SuccessEnum.Failed
            ' The message speaks of opening the connection, but this Catch also receives errors
            ' raised while processing the hours.
            ReportError("opening a connection to the database to remove adverts ", ex, silentMode)
            DebugMsg.Append("Failed")
            DebugMsg.ToOutput(DebugMode.Normal, "RemoveAdvertsAsync")
            Return New RemoveAdvertsResult(False)

        End Try

    End Function

    ''' <summary>
    ''' Returns True without doing any work when the hour has no adverts. It returns False only for
    ''' an invalid hour, a missing connection or a failed deletion. Errors while blanking the kept
    ''' items are reported, but the method still ends in True.
    ''' </summary>
    Private Async Function PrvRemoveAdvertsFromHourAsync(ByVal hourDateUtc As Date, ByVal advertItems As LogItems, ByVal cn As SqlConnection, ByVal tn As SqlTransaction, ByVal forceBreakRemoval As Boolean, ByVal progress As ProgressClass, ByVal silentMode As Boolean) As Task(Of Boolean)
        '	-------------------------------------------------------------------------------------
        ' This function deletes all the adverts if 
        '	1. The Advert Break is empty of items
        ' or
        '	2. the advert break is not empty but no items have been played in the break
        '	The second option is available only if forceBreakRemoval = false
        ' When forceBreakRemoval = true we delete all the adverts regardless.
        ' Result
        '	True for success. will return also true if the advert breaks are already 
        '	deleted.
        '	false in failure.
        ' IMPORTANT:
        ' Caller is responsible for opening and the closing the connection.
        ' Note that the imported advertItems may not have event entries.
        ' 
        '-------------------------------------------------------------------------------------

        Dim dDebugMsg As New DebugMessage _
         ($"stationId {StationId},hourDateUtc {hourDateUtc.ToString},forceRemoval {forceBreakRemoval}")

        '-------------------Check if hour is valid -------------------------
        If hourDateUtc <= Nothing Then
            ' Hit for the default Date (Nothing), which the comparison treats as Date.MinValue.
            dDebugMsg.ToOutput(DebugMode.Normal, "PrvRemoveAdvertsFromHourAsync", "Invalid HourDateUtc")
            Return False
        End If


        If cn Is Nothing Then
            dDebugMsg.ToOutput(DebugMode.Normal, "PrvRemoveAdvertsFromHourAsync", "no connection object")
            Return False
        End If

        '-------------------------- Read all the adverts in the hour ------------------
        Dim items As LogItems
        ' Caller-supplied items are used as given and kept in step with the database. Deleted
        ' items are removed from that list and kept items are blanked in it.
        If advertItems IsNot Nothing Then
            items = advertItems
        Else
            If progress IsNot Nothing Then
                progress.CurrentActionCaption = $"Removing adverts for {hourDateUtc.ToLocalTime.ToString("g")}"
                progress.CurrentActionProgress = 0
            End If

            ' Otherwise reads only Advert-type items between the hour's first and last sequence.
            items = ReadItems(GetSequenceWithHourStartIndex(hourDateUtc),
                             GetSequenceWithLastIndex(hourDateUtc), LogItem.AdditionalInfoEnum.None, "ItemType=" & MyriadItemTypes.Advert.ToInvariantString, silentMode)

        End If

        ' A Nothing result from ReadItems counts as an empty hour and as success.
        If items Is Nothing Then
            dDebugMsg.ToOutput(DebugMode.Normal, "PrvRemoveAdvertsFromHourAsync", "Success: No adverts in hour, so no work to do ")
            Return True
        End If

        If progress IsNot Nothing Then
            progress.CurrentActionProgress = 10
        End If

        '--------------------------- Get Distinct breaks ------------------------
        Dim breaks = (From a As MyriadLogItem In items
                     Order By a.ReferenceDateTimeUtc).Select(Function(a) (a.ReferenceDateTimeUtc)).Distinct

        Dim lstAdvertToKeep As New List(Of MyriadLogItem) 'The adverts to keep.
        Dim lstAdvertToRemove As New List(Of MyriadLogItem) 'All to remove

        '------------------------- Process each break --------------------
        If breaks.Count > 0 Then
            Dim remove As Boolean
            Dim breakitems As List(Of MyriadLogItem)
            Dim advertToKeep As MyriadLogItem

            For Each onebreak In breaks

                ' Items sharing one ReferenceDateTimeUtc form a break. For example, three adverts
                ' at 10:15 and two at 10:45 give two breaks of three and two items.
                breakitems = (From a As LogItem In items
                             Where a.ReferenceDateTimeUtc = onebreak
                             Select a).ToList

                remove = True 'until proven otherwise

                ' With forceBreakRemoval every break is removed. Otherwise a break is left
                ' untouched if any of its items has played or has a playing state other than None.
                If forceBreakRemoval Then
                    remove = True
                Else
                    '--------------- (see previous note) check if any item is played ----------
                    If (From i As MyriadLogItem In breakitems
                             Where i.HasPlayed Or i.PlayingState <> LogItemPlayingStateEnum.None
                             Select i).Count > 0 Then
                        remove = False
                    End If
                End If

                If remove Then
                    ' First cannot fail here, because each break value came from at least one
                    ' item. For a three-item break, item one is kept and items two and three are
                    ' deleted.
                    advertToKeep = breakitems.First 'assumed that this is the first since its list of hours is sorted from the database
                    ' A first item that is already Bad is not updated again, but the other items
                    ' in its break are still deleted.
                    If advertToKeep IsNot Nothing AndAlso
                            advertToKeep.ItemStatus <> LogItemStatusEnum.Bad Then
                        '----------- its not bad, add to keep list
                        '(if already bad, no need to add to break list since it is reset later)
                        lstAdvertToKeep.Add(advertToKeep)
                    End If

                    lstAdvertToRemove.AddRange(breakitems.Skip(1).ToList)

                End If

            Next
        End If
        '----------------------- remove the adverts to be removed  ---------
        If lstAdvertToRemove.Count > 0 Then
            ' Moves progress from 10 to 75 across the deletions. With four deletions it reports
            ' 10, 26.25, 42.5 and 58.75.
            For index = 1 To lstAdvertToRemove.Count
                If progress IsNot Nothing Then
                    progress.CurrentActionProgress = 10 + 65 * ((index - 1) / lstAdvertToRemove.Count)
                End If

                ' Stops at the first failed delete and returns False. Deletions made before it are
                ' not undone here.
                If PrvDeleteItem(lstAdvertToRemove(index - 1).Reference, cn, tn, silentMode) = False Then
                    dDebugMsg.ToOutput(DebugMode.Normal, "PrvRemoveAdvertsFromHourAsync", "Failed to delete item from break, so exit")
                    Return False
                End If
                'Remove item from item list

                If advertItems IsNot Nothing Then advertItems.Remove(lstAdvertToRemove(index - 1))
            Next

            If progress IsNot Nothing Then
                progress.CurrentActionProgress = 75
            End If

        End If
        '------------- Reset the kept advert in each break ---------------------
        '-----set the first item of the break to empty ---
        'so that it covers all the break till its end.
        If lstAdvertToKeep.Count > 0 Then
            'Use a simple command instead of over head of readng whole row first.
            Dim xxelement = <sql>UPDATE [LOG] Set ItemStatus=@ItemStatus,MediaId=NULL,MediaExternalReference=NULL
                                ,ItemTitle=NULL, ItemTitleId=NULL
                                ,ArtistName1=NULL,ArtistId1=NULL
                                ,ArtistName2=NULL,ArtistId2=NULL
                                ,ArtistName3=NULL,ArtistId3=NULL
                                ,AlbumTitle=NULL, AlbumId=NULL
                                ,Information1=NULL
                                ,InformationString1=NULL
                                ,StartOffset=NULL,ExtroOffSet=NULL,VolumePoints=NULL
                                ,AutoTrimMode=NULL,AutoTrim=NULL,AutoTrimPlayRate=NULL
                                ,ActualLength=NULL
                                ,LastModifiedDateUtc=GETUTCDATE()
                                ,LastEditLocationId=@LastEditLocationId
                                WHERE Reference=@Reference
                           </sql>

            Dim sSQL As String
            sSQL = ProcessSqlString(xxelement.Value)

            Try
                ' Uses one command for every kept item, and only the parameter values change on
                ' each pass. The command joins the caller's transaction when one is given.
                Using cmd As New SqlCommand(sSQL, cn, tn)

                    cmd.Parameters.Add("@ItemStatus", SqlDbType.Int).Value = LogItemStatusEnum.Bad
                    cmd.Parameters.Add("@Reference", SqlDbType.Int).Value = 0
                    cmd.Parameters.Add("@LastEditLocationId", SqlDbType.Int).Value = _MyriadDatabase.LocationId

                    Dim iTotalItems As Integer = lstAdvertToKeep.Count
                    Dim iIndex As Integer
                    For iIndex = 1 To iTotalItems
                        If progress IsNot Nothing Then
                            ' Moves progress from 75 to 100 across the kept items.
                            progress.CurrentActionProgress = 75 + 25 * ((iIndex - 1) / lstAdvertToKeep.Count)
                        End If

                        cmd.Parameters("@ItemStatus").Value = LogItemStatusEnum.Bad
                        cmd.Parameters("@Reference").Value = lstAdvertToKeep(iIndex - 1).Reference

                        Try

                            ' The returned row count is not checked, so a Reference that matches
                            ' no row still counts as done.
                            Dim iResult As Integer = Await DatabaseFn.ExecuteNonQueryRetryAsync(cmd, 5, 250)

                            '--- Reset the item in the item list if provided
                            Dim nItem As MyriadLogItem
                            If advertItems IsNot Nothing Then
                                ' Finds the kept item in the caller's list by Reference and
                                ' mirrors the SQL reset in memory, so the list matches the
                                ' database without a reread.
                                nItem = advertItems(advertItems.IndexOfLogReference(lstAdvertToKeep(iIndex - 1).Reference))

                                nItem.ItemStatus = LogItemStatusEnum.Bad
                                nItem.MediaId = 0

                                nItem.ItemTitle = ""
                                nItem.ItemTitleId = 0

                                nItem.Artists.Clear()


                                ' Clears Information and InformationString for indexes 1 through
                                ' 6.
                                For i As Integer = 1 To 6
                                    nItem.Information(i) = 0

                                    nItem.InformationString(i) = ""
                                Next

                                nItem.StartOffset = Nothing

                                nItem.ExtroOffset = TimeSpan.Zero

                                nItem.VolumePoints = New List(Of MediaVolumePoint)

                                nItem.ActualLength = TimeSpan.Zero

                                nItem = Nothing
                            End If

                        Catch ex As Exception
                            ' Reports with silentMode forced to False, then carries on with the
                            ' next kept item.
                            ReportError(
                            $"resetting the advert break {lstAdvertToKeep(iIndex - 1).ReferenceDateTimeUtc.ToLocalTime.ToString}",
                            ex, False)
                        End Try

                    Next
                End Using
            Catch ex As Exception
                ' Reported without stopping the method, which still clears the hour's
                ' HourAdvertsMerged flag on the same connection and transaction and returns True.
                ReportError("creating the SQL Command to reset the advert breaks", ex, silentMode)
            End Try
            If progress IsNot Nothing Then
                progress.CurrentActionProgress = 100
            End If
        End If
        '----------
        Await ClearHourEditFlagsAsync(LogItemSequence.GetSequenceBaseFromUtcDateTime(hourDateUtc), LogItemFlagsEnum.HourAdvertsMerged, cn, tn, silentMode)

        ' Reached whether or not every kept item was reset.
        dDebugMsg.ToOutput(DebugMode.Normal, "PrvRemoveAdvertsFromHourAsync", "Success")
        Return True

    End Function


End Class
