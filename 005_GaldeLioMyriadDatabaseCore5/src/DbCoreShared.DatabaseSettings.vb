' Shows the database settings dialog, then reacts when two options have gone from off to on.
' Turning on per-station attributes can copy attributes and advert lines to every top-level
' playout station. Turning on enhanced scheduling checks the category decks of each playout
' station. The dialog function compares values captured before the window opens with the settings
' reloaded after it closes, so the capture must come first. The write function saves every group
' of a DatabaseSettings object over one new connection, one named key and default per value, and
' reports any exception through its BooleanResult instead of throwing it.
Imports System.Data.SqlClient
Imports System.Windows
Imports System.Windows.Input

Imports GaldeLio.Common5
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadCore5.Extensions
Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadMediaEngineCore5.MasterControl
Imports GaldeLio.MyriadMediaEngineCore5.Scheduling


Partial Public Class DbCoreShared

#Region "Database Settings Dialog"

    ''' <summary>
    ''' Returns True only when ShowDialog returns True; a False or Nothing dialog result skips all
    ''' follow-up work and returns False. showSplitOptions is only handed on to the window.
    ''' </summary>
    Public Shared Async Function DisplayDatabaseSettingsAsync(database As MyriadDatabase, showSplitOptions As Boolean) As Task(Of Boolean)
        'Open a Database Settings window
        Dim dbSettingsWindow As New DatabaseSettingsWindow(database, showSplitOptions)

        ' Snapshots taken before the dialog can change anything; without them the checks below
        ' could not tell which options were newly switched on.
        Dim oldPerStationAttributes As Boolean = database.DatabaseSettings.Media.EnablePerStationAttributes
        Dim oldEnhancedMode As Boolean = database.DatabaseSettings.Scheduling.EnhancedMode

        If dbSettingsWindow.ShowDialog Then
            ' The reload refreshes database.DatabaseSettings, and the comparisons below read that
            ' refreshed object rather than the window's copy.
            Await database.ReloadSettingsAsync(False)

            'Check if Per Station Attributes have been changed
            Dim newDatabaseSettings As DatabaseSettings = database.DatabaseSettings
            ' Only an off-to-on change triggers the copy; switching the option off, or leaving it
            ' on, does nothing here.
            If Not oldPerStationAttributes AndAlso newDatabaseSettings.Media.EnablePerStationAttributes Then
                Dim stations As List(Of StationInfo) = Await database.ReadStationInfosAsync(StationInfo.StationTypeEnum.Playout, True, False)
                If stations IsNot Nothing Then
                    ' Keeps stations with a positive StationId and no parent station. Because
                    ' `And` is used, both conditions are evaluated for every station.
                    stations = stations.
                        Where(Function(s) s.StationId > 0 And Not s.ParentStationId.HasValue).ToList
                    ' Count > 0 is checked first and AndAlso short-circuits, so no question is
                    ' asked when no top-level station is left. Any answer other than Yes leaves
                    ' attributes untouched.
                    If stations.Count > 0 AndAlso MessageBox.Show("You have turned on the option for each station to have its own Category/Tags etc." & vbNewLine & vbNewLine & "Do you want the existing Category (and other Attribute) names to be copied to all stations," &
                                                                        " and for each Media Item to be assigned those attributes (and Restrictions) in every existing station as well?", GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                        ' A single progress object is shared by the window and both copy calls, so
                        ' their messages appear together in one multi-line display.
                        Dim copyCompleteProgress As New ProgressClass("Copying Attributes", True)
                        copyCompleteProgress.MultiLine = True
                        copyCompleteProgress.ShowSuccess = True
                        Dim copyProgressWindow As New ProgressBarWindow(copyCompleteProgress)
                        copyProgressWindow.Show()
                        'Need to name a station, so use the first one.
                        Await CopyAttributesToStationAsync(database, database.Stations(0), stations, copyCompleteProgress, False)
                        ' Runs only after the attribute copy has completed, because of the Await.
                        ' It uses the same source station, target list and progress object.
                        Await CopyAdvertLinesToStationAsync(database, database.Stations(0), stations, copyCompleteProgress, False)
                        ' Closed only once both awaited copies have returned.
                        copyProgressWindow.Close()
                    End If
                End If
            End If

            ' Checked independently of the block above, so one call can run both the attribute
            ' copy and the deck checks.
            If Not oldEnhancedMode AndAlso newDatabaseSettings.Scheduling.EnhancedMode Then
                MessageBox.Show("You have turned on Enhanced Scheduling mode, so the Category Decks for all Media Items will now be checked to ensure they are up to date. " & vbNewLine & vbNewLine & "This may take a few moments depending on the number of Media items and Stations.", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                ' The wait cursor lasts for the whole loop and ends at End Using.
                Using wait As New WaitCursor
                    'Need to check the integrity of each Station's Category Decks
                    Dim playoutStations As List(Of StationInfo) = Await database.ReadStationInfosAsync(StationInfo.StationTypeEnum.Playout, True, False)
                    If playoutStations IsNot Nothing Then
                        ' Unlike the attribute copy, this list is not filtered, so stations with a
                        ' parent or a non-positive id are checked too. Each station gets two
                        ' checks whose media-type masks are built with Or: one covering audio and
                        ' advert breaks, one covering audio, adverts and voicetracks.
                        For Each station In playoutStations
                            Await database.ScheduleStorage.CheckDeckIntegrityAsync(station.StationId, MediaItemTypes.Audio Or MediaItemTypes.AdvertBreak, False)
                            Await database.ScheduleStorage.CheckDeckIntegrityAsync(station.StationId, MediaItemTypes.Audio Or MediaItemTypes.Advert Or MediaItemTypes.Voicetrack, False)
                        Next
                    End If
                End Using
                ' Shown even when the station read returns Nothing and nothing was checked.
                MessageBox.Show("Your Category Decks have now been checked.", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
            End If

            ' True signals that the dialog was accepted, whether or not any follow-up work ran.
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Each value is written under a "Group.Name" key together with a default. A Nothing settings
    ''' or database argument returns a failed result before any connection is opened.
    ''' </summary>
    Public Shared Async Function WriteDatabaseSettingsAsync(settings As DatabaseSettings, database As MyriadDatabase) As Task(Of BooleanResult)
        ' Paired with an ExitMethod2 call on every return path below.
        EnterMethod2(DebugMode.Normal, "")

        If settings Is Nothing Then
            ExitMethod2(DebugMode.Normal, "No settings object")
            Return New BooleanResult(False, "No settings object")
        End If

        If database Is Nothing Then
            ExitMethod2(DebugMode.Normal, "No MyriadDatabase object")
            Return New BooleanResult(False, "No MyriadDatabase object")
        End If

        Try
            ' One connection serves every write, and Using disposes it even when a write throws.
            Using dbConnection As SqlConnection = Await database.GetNewDbConnectionAsync(False)
                ' Set once and never changed, so every write below receives True.
                Dim allowUpdates As Boolean = True
                With settings.Media
                    ' The key name differs from the property: MaxMediaId is stored as
                    ' Media.LastMediaId.
                    DatabaseFn.WriteNumericSettingToDatabase(dbConnection, "Media.LastMediaId", .MaxMediaId, 99999, allowUpdates)
                    DatabaseFn.WriteSettingToDatabase(dbConnection, "Media.EnablePerStationAttributes", .EnablePerStationAttributes, False, allowUpdates)
                    DatabaseFn.WriteSettingToDatabase(dbConnection, "Media.ExternalReferencesMustBeUnique", .ExternalReferencesMustBeUnique, False, allowUpdates)
                    DatabaseFn.WriteSettingToDatabase(dbConnection, "Media.ImportSetExtRefToFileTitle", .ImportSetExtRefToFileTitle, False, allowUpdates)
                    DatabaseFn.WriteSettingToDatabase(dbConnection, "Media.NewItemsAutoSetExtRef", .NewItemsAutoSetExtRef, False, allowUpdates)
                    DatabaseFn.WriteSettingToDatabase(dbConnection, "Media.NewVoiceLinksPromptForExtRef", .NewVoiceLinksPromptForExtRef, False, allowUpdates)
                    DatabaseFn.WriteSettingToDatabase(dbConnection, "Media.ImportSplitFilenameTitleFirst", .ImportSplitFilenameTitleFirst, True, allowUpdates)
                    DatabaseFn.WriteNumericSettingToDatabase(dbConnection, "Media.AutoExtroThresholdPercent", .AutoExtroThresholdPercent, 20, allowUpdates)
                    DatabaseFn.WriteSettingToDatabase(dbConnection, "Media.AutoExtroRecordings", .AutoExtroRecordings, True, allowUpdates)
                    DatabaseFn.WriteSettingToDatabase(dbConnection, "Media.AlwaysAutoExtroOnImport", .AlwaysAutoExtroOnImport, True, allowUpdates)
                    DatabaseFn.WriteSettingToDatabase(dbConnection, "Media.CDDBEnabled", .CDDBEnabled, True, allowUpdates)
                    DatabaseFn.WriteSettingToDatabase(dbConnection, "Media.CDDBServer", .CDDBServer, "freedb.freedb.org", allowUpdates)
                    DatabaseFn.WriteSettingToDatabase(dbConnection, "Media.CDDBEmailAddress", .CDDBEmailAddress, "cddbsearch@radioplayout.example", allowUpdates)

                    DatabaseFn.WriteSettingToDatabase(dbConnection, "Media.CDRipAutoTop", .CDRipAutoTop, True, allowUpdates)

                    ' The loop runs from 1 to Count, so keys are 1-based while the list is
                    ' 0-based. With three captions, keys .1, .2 and .3 come from indexes 0 to 2.
                    ' The call's return value, converted with CStr, is stored back into the
                    ' caption list. An empty list writes nothing.
                    For arrayIndex As Integer = 1 To .CopyrightCustomCaptions.Count
                        .CopyrightCustomCaptions(arrayIndex - 1) = CStr(DatabaseFn.WriteSettingToDatabase(dbConnection, "Media.CopyrightCustomCaptions." & arrayIndex.ToInvariantString, .CopyrightCustomCaptions(arrayIndex - 1), "", allowUpdates))
                    Next

                    DatabaseFn.WriteSettingToDatabase(dbConnection, "Media.ExportFilenameDefaultFormat", .ExportFilenameDefaultFormat, .DEF_EXPORTFILENAMEFORMAT, allowUpdates)
                    DatabaseFn.WriteSettingToDatabase(dbConnection, "Media.ExportCueSheetInformation", .ExportCueSheetInformation, True, allowUpdates)
                    DatabaseFn.WriteSettingToDatabase(dbConnection, "Media.UseExportTransportFileFormat", .UseExportTransportFileFormat, False, allowUpdates)
                    ' Audio formats are written as their LegacySerialisation string, with an
                    ' empty-string default, as are the formats at the later lines.
                    DatabaseFn.WriteSettingToDatabase(dbConnection, "Media.ExportTransportFileAudioFormat", .ExportTransportFileAudioFormat.LegacySerialisation, "", allowUpdates)
                    DatabaseFn.WriteSettingToDatabase(dbConnection, "Media.ImageSearchDisplayWarning", .ImageSearchDisplayWarning, True, allowUpdates)
                    DatabaseFn.WriteSettingToDatabase(dbConnection, "Media.ImportAudioAutoTop", .ImportAudioAutoTop, True, allowUpdates)

                    DatabaseFn.WriteSettingToDatabase(dbConnection, "Media.SetNewItemsToAllowedToSchedule", .SetNewItemsToAllowedToSchedule, True, allowUpdates)
                    DatabaseFn.WriteSettingToDatabase(dbConnection, "Media.PeakFilesEnabled", .PeakFilesEnabled, True, allowUpdates)
                    DatabaseFn.WriteSettingToDatabase(dbConnection, "Media.PeakFilesCreateOnImport", .PeakFilesCreateOnImport, True, allowUpdates)
                    DatabaseFn.WriteSettingToDatabase(dbConnection, "Media.PeakFilesCreateWhileRecording", .PeakFilesCreateWhileRecording, True, allowUpdates)
                    DatabaseFn.WriteSettingToDatabase(dbConnection, "Media.WriteMetadateOnMassChange", .WriteMetadateOnMassChange, True, allowUpdates)
                    ' Thumbnail sizes are passed as Size values, with square defaults of 64 and
                    ' 256.
                    DatabaseFn.WriteSettingToDatabase(dbConnection, "Media.SmallImageThumbnailSize", .SmallImageThumbnailSize, New Size(64, 64), allowUpdates)
                    DatabaseFn.WriteSettingToDatabase(dbConnection, "Media.MediumImageThumbnailSize", .MediumImageThumbnailSize, New Size(256, 256), allowUpdates)
                    DatabaseFn.WriteSettingToDatabase(dbConnection, "Media.SmoothEditAllowTimeStretch", .SmoothEditAllowTimeStretch, False, allowUpdates)
                    DatabaseFn.WriteSettingToDatabase(dbConnection, "Media.DefaultImageFileExtension", .DefaultImageFileExtension, "jpg", allowUpdates)
                    DatabaseFn.WriteSettingToDatabase(dbConnection, "Media.RecycleDeletedMedia", .RecycleDeletedMedia, True, allowUpdates)
                    DatabaseFn.WriteSettingToDatabase(dbConnection, "Media.UseDeleteRecycledItemsAfterDays", .UseDeleteRecycledItemsAfterDays, True, allowUpdates)
                    DatabaseFn.WriteSettingToDatabase(dbConnection, "Media.DeleteRecycledItemsAfterDays", .DeleteRecycledItemsAfterDays, 30, allowUpdates)
                    DatabaseFn.WriteSettingToDatabase(dbConnection, "Media.AutomaticallyDeleteExpiredMedia", .AutomaticallyDeleteExpiredMedia, False, allowUpdates)
                    DatabaseFn.WriteSettingToDatabase(dbConnection, "Media.NewAudioFormat", .NewAudioFormat.LegacySerialisation, "", allowUpdates)
                    DatabaseFn.WriteSettingToDatabase(dbConnection, "Media.PreviewAudioFormat", .PreviewAudioFormat.LegacySerialisation, "", allowUpdates)
                    DatabaseFn.WriteSettingToDatabase(dbConnection, "Media.RemoteHighQualityAudioFormat", .RemoteHighQualityAudioFormat.LegacySerialisation, "", allowUpdates)
                    ' The preview lead times are passed as TimeSpan values, defaulting to 20
                    ' seconds each.
                    DatabaseFn.WriteSettingToDatabase(dbConnection, "Media.PreviewIntroLeadOut", .PreviewIntroLeadOut, TimeSpan.FromSeconds(20), allowUpdates)
                    DatabaseFn.WriteSettingToDatabase(dbConnection, "Media.PreviewExtroLeadIn", .PreviewExtroLeadIn, TimeSpan.FromSeconds(20), allowUpdates)
                    ' One key is written per dictionary entry, named from the entry's key. The
                    ' default comes from that entry's own DefaultUrl rather than a constant.
                    For Each pair In .SearchUrls
                        DatabaseFn.WriteSettingToDatabase(dbConnection, "Media.SearchUrls." & pair.Key.ToString, pair.Value.Url, pair.Value.DefaultUrl, allowUpdates)
                    Next
                End With

                With settings.Scheduling
                    ' This is the value that DisplayDatabaseSettingsAsync compares after reloading
                    ' to decide whether to run the deck checks.
                    DatabaseFn.WriteSettingToDatabase(dbConnection, "Scheduling.EnhancedMode", .EnhancedMode, False, allowUpdates)
                End With

                With settings.Security
                    DatabaseFn.WriteSettingToDatabase(dbConnection, "Security.LogRemoveLogItemInUserHistory", .LogRemoveLogItemInUserHistory, False, allowUpdates)
                End With

                With settings.Commands
                    DatabaseFn.WriteSettingToDatabase(dbConnection, "Commands.ExternalCommandsEnabled", .ExternalCommandsEnabled, False, allowUpdates)
                End With

                With settings.PlayerVolumes
                    ' Volumes use the numeric writer, like the other percentage and threshold
                    ' values.
                    DatabaseFn.WriteNumericSettingToDatabase(dbConnection, "PlayerVolumes.General", .GeneralVolume, 100, allowUpdates)
                    DatabaseFn.WriteNumericSettingToDatabase(dbConnection, "PlayerVolumes.Ducked", .DuckedVolume, 75, allowUpdates)
                    DatabaseFn.WriteNumericSettingToDatabase(dbConnection, "PlayerVolumes.FadeFirePercent", .FadeFirePercent, 65, allowUpdates)
                End With

                With settings.InternetServices
                    ' Follows the same per-entry pattern as Media.SearchUrls, under the
                    ' InternetServices prefix.
                    For Each pair In .Urls
                        DatabaseFn.WriteSettingToDatabase(dbConnection, "InternetServices.Urls." & pair.Key.ToString, pair.Value.Url, pair.Value.DefaultUrl, allowUpdates)
                    Next
                End With

                With settings.SmartInfo
                    DatabaseFn.WriteSettingToDatabase(dbConnection, "SmartInfo.AutoDownloadImages", .AutoDownloadImages, True, allowUpdates)
                    DatabaseFn.WriteSettingToDatabase(dbConnection, "SmartInfo.AutoUpdateDatabase", .AutoUpdateDatabase, True, allowUpdates)
                    ' The default here is fractional, so this numeric writer receives a
                    ' non-integer value.
                    DatabaseFn.WriteNumericSettingToDatabase(dbConnection, "SmartInfo.SearchMinimumCertainty", .SearchMinimumCertainty, 0.7, allowUpdates)
                End With

            End Using

            ' Reached only when every write above has completed without an exception.
            ExitMethod2(DebugMode.Normal, "Success")
            Return BooleanResult.TrueResult
        Catch ex As Exception
            ' Any exception is caught here, including those from individual writes, not just from
            ' opening the connection. The message returned by ReportError becomes the result's
            ' FailMessage.
            Dim errorMessage As String = ReportError("opening a connection to the database to save the settings", ex, True)
            ExitMethod2(DebugMode.Normal, "Failed")
            ' Only FailMessage is set on this result.
            Return New BooleanResult With {.FailMessage = errorMessage}
        End Try
    End Function

#End Region


End Class
