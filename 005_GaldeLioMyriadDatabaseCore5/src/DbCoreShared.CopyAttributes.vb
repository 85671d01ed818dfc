Imports HtmlAgilityPack
Imports System.Data.SqlClient
Imports System.Windows
Imports GaldeLio.Common5
Imports GaldeLio.MyriadCore5._Tracks
Imports System.ComponentModel
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadCore5._IPC
Imports GaldeLio.Licensing5

Partial Public Class DbCoreShared

#Region "Ancilliary methods"


    ''' <summary>
    ''' Copy the supplied Attributes (categories, inhibits, etc.) to the specified destination station(s)
    ''' </summary>
    ''' <param name="database">The database object</param>
    ''' <param name="sourceStation">The source Station (the one from which to copy the attributes)</param>
    ''' <param name="destStations">The destination Station (the Station(s) to which the attributes are to be written)</param>
    ''' <param name="multiProgress">An optional multiprogress dialogue</param>
    ''' <param name="silentMode">TRUE to stop warning messages</param>
    ''' <returns>TRUE if successful</returns>
    Public Shared Async Function CopyAttributesToStationAsync(database As MyriadDatabase, sourceStation As StationInfo, destStations As List(Of StationInfo), multiProgress As ProgressClass, silentMode As Boolean) As Task(Of Boolean)

        Const debugModeL As DebugMode = DebugMode.Normal
        EnterMethod2(debugModeL)

        If database Is Nothing Then
            ExitMethod2(debugModeL, "No DB object")
            Return False
        End If

        If sourceStation Is Nothing Then
            ExitMethod2(debugModeL, "No source Station")
            Return False
        End If

        If destStations Is Nothing OrElse destStations.Count = 0 Then
            ExitMethod2(debugModeL, "No dest Stations")
            Return False
        End If

        Dim databaseLocal As MyriadDatabase = database

        'First, load all of the attributes from the source station.  We will then check them and write them
        If multiProgress IsNot Nothing Then multiProgress.CurrentActionCaption = String.Format("Reading Attributes from '{0}' ", sourceStation.StationName)
        ' Every media type and attribute type is read, so one pass copies categories, inhibits and
        ' the rest.
        Dim attributesL As List(Of StationAttribute) = Await databaseLocal.ReadStationAttributesAsync(sourceStation.StationId, MediaItemTypes.All, AttributeTypeInfo.AttributesTypeEnum.All, silentMode)

        ' An empty or missing list is reported but execution carries on.
        If attributesL Is Nothing OrElse attributesL.Count = 0 Then
            If Not silentMode Then
                MessageBox.Show("There are no Categories or other Attributes set in the source station, so there is nothing to copy", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            End If
            If multiProgress IsNot Nothing Then multiProgress.CurrentActionSuccess = ProgressItem.SuccessEnum.Failed
            ExitMethod2(debugModeL, "No attributes found")
            If attributesL Is Nothing Then attributesL = New List(Of StationAttribute)
            'We need to continue here, because we want to remove any existing attributes from the other stations if we are copying the ones from this station.
            'If there aren't any, the code will just abort later, which I think is fine
        End If

        'Now, if we have got this far, then we can write it to the database.
        'We don't ask the database write function to prompt, nor do we get it to check him license (because I have necessarily already done that)
        Try
            ' One connection serves both the station attribute pass and the media item pass, and
            ' it is disposed in the outer Finally.
            Dim dbc As SqlConnection = Await databaseLocal.GetNewDbConnectionAsync(False)
            Try
                For Each stationL As StationInfo In destStations
                    ' The source station is skipped so its own attributes are not rewritten onto
                    ' itself.
                    If stationL.StationId <> sourceStation.StationId Then
                        If multiProgress IsNot Nothing Then multiProgress.CurrentActionCaption = String.Format("Copying attributes details to '{0}'", stationL.StationName)
                        For i As Integer = 0 To attributesL.Count - 1
                            ' VB's "/" gives a Double, so the fraction is not truncated to zero.
                            ' For example, attribute 5 of 20 shows 25 percent.
                            If multiProgress IsNot Nothing Then multiProgress.CurrentActionProgress = 100 * (i / attributesL.Count)
                            Dim attributeL As StationAttribute = attributesL(i)
                            ' The same attribute objects are reused for every destination. Only
                            ' StationId is changed before each write, so after the loop they carry
                            ' the last destination's ID.
                            attributeL.StationId = stationL.StationId ' We simply change the station ID and we have the attribute we want to write
                            Dim successL As Boolean = databaseLocal.WriteStationAttributeByCn(dbc, attributeL, silentMode)
                            If Not successL Then
                                If multiProgress IsNot Nothing Then multiProgress.CurrentActionSuccess = ProgressItem.SuccessEnum.Failed
                                ExitMethod2(debugModeL, "Failed to write attribute")
                                Return False
                            End If
                        Next
                    End If
                Next

                'Add a second pass to cope with any media item level attributes, e.g. STEALABLE or SOLUs, which need to have their MediaItem record re-written, and the attributes saved
                If multiProgress IsNot Nothing Then
                    'If we've already done one pass, flag up that that is done, and change the caption
                    If destStations.Count > 1 Then
                        ' With a single destination the earlier caption already names it, so it is
                        ' kept.
                        multiProgress.CurrentActionCaption = "Copying attribute details to all stations"
                    End If
                    multiProgress.CurrentActionProgress = 100
                    multiProgress.CurrentActionSuccess = ProgressItem.SuccessEnum.Success
                    multiProgress.AddAction("Copying Media Item's attributes")
                    multiProgress.CurrentActionCaption = "Reading Media Items"
                End If
                Dim searchParamsL As New SearchMediaParams
                ' Setting the source station ID limits the search to items that have attributes
                ' for that station.
                searchParamsL.AttributesStationId = sourceStation.StationId ' This will force it to filter for Media Items with attributes for the source station - and by default shows only Music, Solus, Jingles, jukebox and standalone attributes
                searchParamsL.AdditionalInfo = MediaItem.AdditionalInfoEnum.FullAttributes Or MediaItem.AdditionalInfoEnum.ItemScheduling
                ' Without this, items outside their allowed dates or hours would be missed and
                ' their attributes left uncopied.
                searchParamsL.BypassDateHourRestrictions = True
                ' Only music, solus and jingle items are copied.
                searchParamsL.ForceItemTypes = New List(Of MediaItemTypes)({MediaItemTypes.Music, MediaItemTypes.Solus, MediaItemTypes.Jingle})
                Dim mediaItemsL As IMedia.SearchMediaResults = Await databaseLocal.Media.SearchMediaAsync(searchParamsL)
                If mediaItemsL IsNot Nothing AndAlso mediaItemsL.Items.Count > 0 Then
                    If multiProgress IsNot Nothing Then
                        multiProgress.CurrentActionProgress = 100
                        multiProgress.CurrentActionSuccess = ProgressItem.SuccessEnum.Success
                        multiProgress.AddAction("Copying Media Item attributes")
                    End If

                    ' The transaction covers only the media item pass, and it is started only when
                    ' the search returned items.
                    Dim transL As SqlTransaction = dbc.BeginTransaction()

                    Try
                        For i As Integer = 0 To mediaItemsL.Items.Count - 1
                            If multiProgress IsNot Nothing Then multiProgress.CurrentActionProgress = 100 * (i / mediaItemsL.Items.Count)
                            Dim mediaItemL As MediaItem = mediaItemsL.Items(i)
                            Dim attributesListL As List(Of ItemAttribute) = mediaItemL?.ItemAttributes?.ToList
                            Dim anyInhibitsCopiedL As Boolean = False
                            ' These are declared per media item, so values from one item never
                            ' carry over to the next.
                            Dim mediaItemSchedulingL As MediaItemScheduling, mediaItemSchedulingForSourceStationL As MediaItemScheduling

                            ' This stays False when no destination got a scheduling record, and
                            ' then the scheduling write is skipped.
                            Dim writeOutItemSchedulingL As Boolean = False ' We will set this to true if we found a source scheduling and we had to change the station ID (so that we re-write the item scheduling at the end)

                            For Each stationL As StationInfo In destStations

                                ' Get rid of the existing attributes in the object, and then add in the processed ones
                                If Not attributesListL Is Nothing AndAlso attributesListL.Count > 0 Then
                                    ' The source station is skipped here as well. Its scheduling
                                    ' is not touched below either, because the loop moves to the
                                    ' next station.
                                    If stationL.StationId = sourceStation.StationId Then Continue For

                                    For Each attributeL As ItemAttribute In attributesListL
                                        attributeL.StationId = stationL.StationId
                                    Next

                                    ' Scheduling is allowed when the source station has no
                                    ' scheduling record for the item, or has one that is not
                                    ' inhibited.
                                    mediaItemSchedulingForSourceStationL = mediaItemL.GetScheduling(sourceStation.StationId, False)
                                    Dim schedulingAllowedL As Boolean = mediaItemSchedulingForSourceStationL Is Nothing OrElse Not mediaItemSchedulingForSourceStationL.SchedulingInhibited

                                    ' A False result rolls back every media item write made so far
                                    ' under this transaction, not just this item's.
                                    Dim hasInhibitsL = Await databaseLocal.Media.WriteItemAttributesAsync(mediaItemL.MediaId, stationL.StationId, mediaItemL.ItemType, attributesListL, schedulingAllowedL, dbc, transL, silentMode)

                                    If Not hasInhibitsL Then
                                        transL.Rollback()
                                        ExitMethod2(debugModeL, "Failed to write media item attributes")
                                        Return False

                                    End If
                                    ' This is set once any destination took attributes, so the
                                    ' last-updated date is written once per item rather than once
                                    ' per station.
                                    anyInhibitsCopiedL = True 'indicate that the Station attributes changed for this Media Item (for this station and others), so that, when we finish writing all the details to this item we then re-write the date/time and hour last updated
                                End If

                                ' We can't just copy the scheduling, because then this station is likely not in the FIRST hour.  Therefore, we need to cope with what children there are for the source station by removing the record for the source station, and
                                ' copying that record for each child, with different station

                                Dim mediaItemSchedulingStationCheckL As MediaItemScheduling = Nothing ' This is just for checking if the object is there to stop code errors.  At the moment, as this code is being developed, the Media Item scheduling isn't getting read properly.  We need it here, though, before we change the station attributes

                                ' Before we write out the inhibits for this station, we need to change the Scheduling (placement info.  This gets read with the inhibits, etc.
                                ' So we take the existing details here, and then edit them to apply to this Media Item
                                ' And finally update the items in the database

                                If mediaItemL.ItemScheduling IsNot Nothing AndAlso
                                        mediaItemL?.ItemScheduling?.TryGetValue(sourceStation.StationId, mediaItemSchedulingStationCheckL) Then
                                    'It's OK, the object is valid
                                    mediaItemL.ItemScheduling.Remove(stationL.StationId) 'Remove the record for the destination station, so that we can instate one based on the one from the source, but with the dest station ID
                                    ' The source record is cloned through its XML, so the
                                    ' destination record is a separate object and editing its
                                    ' StationId leaves the source record unchanged.
                                    mediaItemSchedulingL = New MediaItemScheduling
                                    mediaItemSchedulingL.SetXml(mediaItemSchedulingStationCheckL.GetXml) ' Carry on editing the scheduling for the source station
                                    mediaItemSchedulingL.StationId = stationL.StationId ' Now we have distilled the details for the source station, and changed to use the station ID for the dest, write out the scheduling for this item
                                    ' The destination key was removed just above, so this Add
                                    ' cannot hit a duplicate key.
                                    mediaItemL.ItemScheduling.Add(stationL.StationId, mediaItemSchedulingL)
                                    writeOutItemSchedulingL = True
                                End If
                            Next

                            ' This is written once per item, after every destination's record has
                            ' been added to ItemScheduling.
                            If writeOutItemSchedulingL Then databaseLocal.Media.WriteItemSchedulingInternal(mediaItemL, dbc, transL, silentMode)

                            ' If we need to change any details to write out, then we need to update the item last changed date.
                            If anyInhibitsCopiedL Or writeOutItemSchedulingL Then
                                Await databaseLocal.Media.WriteItemLastUpdatedAsync(mediaItemL.MediaId, Date.UtcNow, silentMode)
                            End If

                        Next
                        transL.Commit()
                        If multiProgress IsNot Nothing Then
                            multiProgress.CurrentActionProgress = 100
                            multiProgress.CurrentActionSuccess = ProgressItem.SuccessEnum.Success
                        End If
                    Finally
                        ' Disposing a transaction that was neither committed nor rolled back rolls
                        ' it back, so an exception in the loop leaves no partial media item
                        ' writes.
                        If transL IsNot Nothing Then transL.Dispose()
                    End Try
                End If

            Finally
                If dbc IsNot Nothing Then dbc.Dispose()
            End Try

        Catch ex As Exception
            ' Any exception from either pass, not only a failed connection, ends here and returns
            ' False.
            ReportError("getting a connection to the database to copy the media item attributes ", ex, silentMode)
            ExitMethod("Failed")
            Return False
        End Try

        ' The local reference is cleared before the method returns True.
        databaseLocal = Nothing

        ExitMethod2(debugModeL)
        Return True

    End Function

    Public Shared Async Function PromptForClockSettingsAsync(parentElement As FrameworkElement, database As MyriadDatabase, station As StationInfo, destinationHourUtc As Date?) As Task(Of Schedule.Clock)
        ' The reference 0 and the All flags are passed as the defaults.
        Return Await PromptForClockSettingsAsync(parentElement, database, station, destinationHourUtc, 0, Schedule.EditClockWindow.EnableClockSettingsFlags.All)
    End Function

    ''' <summary>
    ''' Returns Nothing when the database or the station is missing. A flags value of 0 is treated
    ''' as All.
    ''' </summary>
    Public Shared Async Function PromptForClockSettingsAsync(parentElement As FrameworkElement, database As MyriadDatabase, station As StationInfo, destinationHourUtc As Date?, defaultClockReference As Integer, flags As Schedule.EditClockWindow.EnableClockSettingsFlags) As Task(Of Schedule.Clock)

        If database Is Nothing Or station Is Nothing Then Return Nothing


        'We will prompt the user to change the settings, unless they set PromptBeforeCopyingClocks to FALSE.  That may be foolish, but may help save a second if the user always wants to change the clock duration to something specific in advance
        If flags = 0 Then flags = Schedule.EditClockWindow.EnableClockSettingsFlags.All

        ' The dialog is created on the UI thread through the dispatcher. The task it returns is
        ' then awaited here.
        Return Await Application.Current.Dispatcher.Invoke(Function() GetClockCoreAsync(parentElement, database, station, destinationHourUtc, defaultClockReference, flags))

    End Function

#End Region

End Class
