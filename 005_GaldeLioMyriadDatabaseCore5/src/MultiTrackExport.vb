' Turns a list of log items into a multitrack session. Each playable item is resolved into a track
' of media items, and every track is placed on one timeline with segue, sweeper and fade volume
' points. The finished tracks go to an export provider that writes the output file, and the
' now-playing entries can also be written as a cue sheet. CreateSession is the only public entry
' and fixes the order: ReadSettings, CreateAudioLayout, ValidateAudioFormats, FinaliseAudioLayout,
' then the provider's CreateOutputFile. Inside CreateAudioLayout, UpdateSegueItemTimings sets
' every track's SessionOffset and volume points before AddTrackToLayout chains that track's items
' from it. The instance hands itself to the provider as its Exporter, with TrackColour,
' DatabaseSettings and SessionFrequency readable from it.
Imports System.Windows.Media
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.MyriadMediaEngineCore5

''' <summary>
''' Each CreateSession call recreates the track and now-playing lists, so an instance holds only the
''' layout of its latest call.
''' </summary>
Public Class MultiTrackExport
    ''' <summary>
    ''' Opaque dark blue, returned by TrackColour for any item type that ReadSettings did not give a
    ''' station colour.
    ''' </summary>
    Public Shared ReadOnly DEFAULT_TRACK_COLOUR As Color = Color.FromArgb(255, 0, 0, 102)

    ''' <summary>
    ''' Tracks in the order AddTrackToLayout appends them; read afterwards by FinaliseAudioLayout,
    ''' by the provider's CreateOutputFile and by the telemetry sums.
    ''' </summary>
    Private _SessionTracks As List(Of MultiTrackTrack)
    ''' <summary>
    ''' Cue-sheet entries for non-sweep Myriad media tracks, written beside the output file when the
    ''' media settings ask for cue sheet information.
    ''' </summary>
    Private _NowPlaying As List(Of MediaNowPlayingItem)
    Private _OutputFile As String
    Private _Title As String
    Private _DbSettings As DatabaseSettings
    Private _Progress As ProgressClass
    Private _MyriadLog As MyriadLog
    Private _baseHour As Date
    Private _Provider As IMultiTrackExportProvider
    ''' <summary>
    ''' Fraction of full level; a general volume setting of 80 gives 0.8, and it is multiplied by
    ''' 100 again where volume points need a percentage.
    ''' </summary>
    Private _SessionVolume As Single = 1
    ''' <summary>
    ''' Share of the normal fade, in percent, that plays before the extro start; at 65 the fade
    ''' begins 35% of its length before the extro.
    ''' </summary>
    Private _FadeFirePercent As Single = 65
    Private _duckedVolume As Single = 100
    ''' <summary>
    ''' Fallback fade length until ReadSettings loads the station's normal fade duration.
    ''' </summary>
    Private _NormalFadeDuration As TimeSpan = TimeSpan.FromSeconds(4)
    ''' <summary>
    ''' Keyed by item type; only the types ReadSettings fills have entries, and the rest fall back
    ''' to DEFAULT_TRACK_COLOUR.
    ''' </summary>
    Private _TrackColours As New Dictionary(Of MyriadItemTypes, Color)
    Private _database As MyriadDatabase
    Private _MetricsWatcher As ObjectWatcher = New ObjectWatcher(Me)
    ''' <summary>
    ''' Sample rate in Hz reported through SessionFrequency; it stays 44100 until ReadSettings reads
    ''' the database's new audio format.
    ''' </summary>
    Private _sessionFrequency As Integer = 44100

    ''' <summary>
    ''' Only stores the title and output path; nothing is checked until CreateSession runs.
    ''' </summary>
    Public Sub New(sessionTitle As String, outputFile As String)
        _Title = sessionTitle
        _OutputFile = outputFile
    End Sub

    ''' <summary>
    ''' Runs the whole export synchronously. Any failure, including a rejected argument, is logged,
    ''' clears the stored settings and progress, and is rethrown to the caller.
    ''' </summary>
    Public Sub CreateSession(logItems As LogItems, myriadLog As MyriadLog, baseHour As Date, progress As ProgressClass, provider As IMultiTrackExportProvider)
        EnterMethod2(DebugMode.Normal)
        Dim itemsExportedTimer = Stopwatch.StartNew
        Try
            ' The checks throw inside the Try, so even a rejected call passes through the catch
            ' below and clears _DbSettings and _Progress.
            If logItems Is Nothing OrElse Not logItems.Any Then Throw New ArgumentException("There are no Log items to export.")
            If myriadLog?.MyriadDatabase?.DatabaseSettings Is Nothing Then Throw New ArgumentException("There is no Log or Database.")
            If provider Is Nothing Then Throw New ArgumentException("Cannot export a MultiTrack Session without a provider.")

            _MyriadLog = myriadLog
            ' CType throws if the log's database is of another type; AddTrackToLayout needs this
            ' MyriadDatabase's Media store to read full items.
            _database = CType(_MyriadLog.MyriadDatabase, MyriadDatabase)
            _DbSettings = myriadLog.MyriadDatabase.DatabaseSettings
            _Progress = progress
            _baseHour = baseHour
            _Provider = provider
            ' The provider is wired up before any step that calls it, so ValidateAudioFormat and
            ' CreateOutputFile already see Exporter, SessionTitle and Progress set.
            _Provider.Exporter = Me
            _Provider.SessionTitle = _Title
            _Provider.Progress = progress

            ' Order matters: fade and volume settings must be loaded before layout, tracks must
            ' exist before their formats are validated, and volume points are copied down to items
            ' only after every track is placed.
            ReadSettings()
            CreateAudioLayout(logItems)
            ValidateAudioFormats()
            FinaliseAudioLayout()
            ' The provider receives the finished track list; nothing after this point changes the
            ' tracks.
            _Provider.CreateOutputFile(_OutputFile, _SessionTracks)

            ' Cue-sheet errors are swallowed, so an output file that was written is not reported
            ' as a failed export.
            Try
                'calculate Cue Sheet information if it is true in the Media Settings
                If CBool(_NowPlaying IsNot Nothing) AndAlso _NowPlaying.Count > 0 Then
                    If CBool(myriadLog.MyriadDatabase.DatabaseSettings.Media.ExportCueSheetInformation) = True Then
                        ' The cue file takes the output file's name with a .cue extension, e.g.
                        ' hour.wav gives hour.cue.
                        MyriadMedia.WriteNowPlayingToCueFile(IO.Path.ChangeExtension(_OutputFile, "cue"), _NowPlaying)
                    End If
                End If
            Catch ex As Exception
            End Try

            itemsExportedTimer.Stop()
            'Log Telemetry
            Dim totalDurationOfAudio = _SessionTracks.Select(Function(t) t.AudioDuration.TotalMilliseconds).Sum
            Dim totalDurationOfHour = _SessionTracks.Select(Function(t) t.LogItem.EffectiveMainLength.TotalMilliseconds).Sum

            Dim properties = New Dictionary(Of String, String) From {
                                {"exportProvider", TypeName(provider)}
                                }
            Dim infoMetrics = New Dictionary(Of String, Double) From {
                                {"totalDurationOfAudio", totalDurationOfAudio},
                                {"hourDuration", totalDurationOfHour},
                                {"numberItems", _SessionTracks.Count}
                                }
            ' Elapsed time of the whole export in milliseconds, from before the argument checks to
            ' after the cue sheet.
            infoMetrics.Add("timeTakenDuration", itemsExportedTimer.ElapsedMilliseconds)
            _MetricsWatcher.TrackEvent("MultiTrackFileExported", properties, infoMetrics)
        Catch ex As Exception
            _DbSettings = Nothing
            _Progress = Nothing
            AppendException2(ex)
            Throw
        Finally
            ExitMethod2(DebugMode.Normal)
        End Try
    End Sub

    ''' <summary>
    ''' Loads sample rate, item colours, volumes and fade timing from the database and station
    ''' settings. A failure is logged but not rethrown, so the export continues with whatever was
    ''' read so far.
    ''' </summary>
    Private Sub ReadSettings()
        EnterMethod2(DebugMode.Normal)
        Try
            'Read media Database Settings
            _sessionFrequency = Convert.ToInt32(_DbSettings.Media.NewAudioFormat.SampleRate)
            Append("New Media sample rate:" & _sessionFrequency, DebugMode.Normal, DebugIndent.None)
            Append("Reading item colours", DebugMode.Normal, DebugIndent.None)
            ' Only these eight item types get a station colour; every other type gets
            ' DEFAULT_TRACK_COLOUR through TrackColour.
            With _MyriadLog.StationSettings
                _TrackColours(MyriadItemTypes.Song) = .GetMyriadItemTypeBackColor(MyriadItemTypes.Song)
                _TrackColours(MyriadItemTypes.AdvertisingChainMember) = .GetMyriadItemTypeBackColor(MyriadItemTypes.AdvertisingChainMember)
                _TrackColours(MyriadItemTypes.LiveLink) = .GetMyriadItemTypeBackColor(MyriadItemTypes.LiveLink)
                _TrackColours(MyriadItemTypes.VoiceLink) = .GetMyriadItemTypeBackColor(MyriadItemTypes.VoiceLink)
                _TrackColours(MyriadItemTypes.AdvertisingLink) = .GetMyriadItemTypeBackColor(MyriadItemTypes.AdvertisingLink)
                _TrackColours(MyriadItemTypes.AutoHook) = .GetMyriadItemTypeBackColor(MyriadItemTypes.AutoHook)
                _TrackColours(MyriadItemTypes.NabPlay) = .GetMyriadItemTypeBackColor(MyriadItemTypes.NabPlay)
                _TrackColours(MyriadItemTypes.MusicWeb) = .GetMyriadItemTypeBackColor(MyriadItemTypes.MusicWeb)
            End With

            Append("Reading audio settings", DebugMode.Normal, DebugIndent.None)

            Dim settings = _DbSettings
            ' Settings are percentages: general and ducked volume are stored as fractions (80
            ' becomes 0.8), while the fire percent is kept as a percentage.
            _SessionVolume = settings.PlayerVolumes.GeneralVolume / 100
            _FadeFirePercent = settings.PlayerVolumes.FadeFirePercent
            _duckedVolume = settings.PlayerVolumes.DuckedVolume / 100
            _NormalFadeDuration = _MyriadLog.StationSettings.AutoTrim.AudioNormalFadeDuration
        Catch ex As Exception
            ' Volume and sample rate fall back to full level and 44100 Hz; colours and fade values
            ' keep whatever was assigned before the failure.
            _SessionVolume = 1
            _sessionFrequency = 44100
            AppendException2(ex)
        Finally
            ExitMethod2(DebugMode.Normal)
        End Try
    End Sub

    ''' <summary>
    ''' Passes every media item of every track to the provider. The first item the provider rejects
    ''' aborts the export, and its message is logged before the rethrow.
    ''' </summary>
    Private Sub ValidateAudioFormats()
        EnterMethod2(DebugMode.Normal)
        Try
            For Each track In _SessionTracks
                For Each item In track.Items
                    _Provider.ValidateAudioFormat(item)
                Next
            Next

        Catch ex As Exception
            Append(ex.Message, DebugMode.Normal, DebugIndent.None)
            Throw
        Finally
            ExitMethod2(DebugMode.Normal)
        End Try
    End Sub

    ''' <summary>
    ''' Selects the exportable log items and turns each into a track of media items, times all
    ''' tracks with UpdateSegueItemTimings, then places each one with AddTrackToLayout while
    ''' reporting progress.
    ''' </summary>
    Private Sub CreateAudioLayout(ByRef logItems As LogItems)
        EnterMethod2(DebugMode.Normal)

        Dim LogItemTitle As String = Nothing
        ' Both lists are recreated on every call, so AddTrackToLayout appends to lists that belong
        ' to this export only.
        _SessionTracks = New List(Of MultiTrackTrack)
        _NowPlaying = New List(Of MediaNowPlayingItem)

        Try
            If _Progress IsNot Nothing Then
                _Progress.CurrentActionProgress = 0
                _Progress.CurrentActionCaption = "Reading Log..."
            End If
            ' An item qualifies when its status is Good and it is either an auto hook, whose media
            ' is filled in later, or has a media item valid at its estimated start time.
            Dim eligbleItems = From li In logItems Where li.ItemStatus = LogItemStatusEnum.Good AndAlso (li.ItemType = MyriadItemTypes.AutoHook OrElse
                                         CBool(li.MediaItem IsNot Nothing AndAlso li.MediaItem.IsValidForDateTime(li.EstimatedStartDateTimeUtc)))
            ' An empty selection throws, and the catch below rewraps it in the 'Error exporting
            ' Media Item' message.
            If eligbleItems Is Nothing OrElse Not eligbleItems.Any Then Throw New ArgumentException("There are no items in the Log which can be added to this Multitrack Session file.")

            Dim tracks As New List(Of MultiTrackTrack)
            For Each item In eligbleItems
                Dim session As MultiTrackTrack = Nothing
                If item.ItemType = MyriadItemTypes.AutoHook Then
                    ' An auto hook whose population fails or yields no media list produces no
                    ' track and is dropped without an error.
                    If _MyriadLog.PopulateAutoHookLogItem(item, True) Then
                        If item.MediaList IsNot Nothing Then
                            session = New MultiTrackTrack(True, False) With {
                                .LogItem = item,
                                .Title = "Auto Hook"
                            }
                            For Each mItem In item.MediaList.Items
                                ' Full entries record their extro length as ExtroOffset, which
                                ' AddTrackToLayout subtracts when it advances the offset for the
                                ' next hook item.
                                If mItem.ListItemType = MediaListItem.ListItemTypeEnum.Full Then
                                    session.Items.Add(New MultitrackItem With {.MediaItem = mItem.MediaItem, .ExtroOffset = mItem.MediaItem.Extro.Length})
                                Else
                                    session.Items.Add(New MultitrackItem With {.MediaItem = mItem.MediaItem})
                                End If
                            Next
                        End If
                    End If

                Else
                    ' Each content type yields either a track or Nothing; content types not listed
                    ' here yield no track.
                    Select Case item.MediaItem.ContentType
                        Case MediaItem.ContentTypesEnum.AudioFile
                            ' A plain audio file is used only when its content is found to exist;
                            ' missing files are skipped.
                            item.MediaItem.CheckContentExists()
                            If item.MediaItem.ContentExists = MediaItem.ContentExistsEnum.Yes Then
                                session = New MultiTrackTrack(False, False) With {.Title = item.ItemTitle}
                                session.Items.Add(New MultitrackItem With {.MediaItem = item.MediaItem})
                            End If

                        Case MediaItem.ContentTypesEnum.MediaListRotate
                            ' A rotating list is kept only when the resolver returns a list. The
                            ' log item's media is replaced by the chosen item, and every list
                            ' entry becomes an item of the track.
                            Dim result = MediaEngCoreShared.ResolveActualMediaToPlay(item.MediaItem, item.EstimatedStartDateTimeUtc, item.SequenceIndex)
                            If result.ItemsList IsNot Nothing Then
                                item.MediaItem = result.ItemToPlay
                                session = New MultiTrackTrack(False, True) With {.Title = item.ItemTitle}
                                session.Items.AddRange(result.ItemsList.Items.Select(Function(mli) New MultitrackItem With {.MediaItem = mli.MediaItem}))
                            End If

                        Case MediaItem.ContentTypesEnum.MediaListRandom
                            Dim result = MediaEngCoreShared.ResolveActualMediaToPlay(item.MediaItem, item.EstimatedStartDateTimeUtc, item.SequenceIndex)
                            ' Random and all-list content accept either a list or a single item.
                            ' The second constructor argument records whether a list came back,
                            ' and IsMediaList then decides how items are added.
                            If result.ItemToPlay IsNot Nothing OrElse result.ItemsList IsNot Nothing Then
                                item.MediaItem = result.ItemToPlay
                                session = New MultiTrackTrack(False, result.ItemsList IsNot Nothing) With {.Title = item.ItemTitle}
                                If session.IsMediaList Then
                                    session.Items.AddRange(result.ItemsList.Items.Select(Function(mli) New MultitrackItem With {.MediaItem = mli.MediaItem}))
                                Else
                                    session.Items.Add(New MultitrackItem With {.MediaItem = result.ItemToPlay})
                                End If
                            End If

                        Case MediaItem.ContentTypesEnum.MediaListAll
                            Dim result = MediaEngCoreShared.ResolveActualMediaToPlay(item.MediaItem, item.EstimatedStartDateTimeUtc, item.SequenceIndex)
                            If result.ItemToPlay IsNot Nothing OrElse result.ItemsList IsNot Nothing Then
                                item.MediaItem = result.ItemToPlay

                                session = New MultiTrackTrack(False, result.ItemsList IsNot Nothing) With {.Title = item.ItemTitle}
                                If session.IsMediaList Then
                                    session.Items.AddRange(result.ItemsList.Items.Select(Function(mli) New MultitrackItem With {.MediaItem = mli.MediaItem}))
                                Else
                                    session.Items.Add(New MultitrackItem With {.MediaItem = result.ItemToPlay})
                                End If
                            End If
                    End Select

                End If
                ' Each track takes the log item's main length as its extro and the log item's
                ' volume points as the starting set that UpdateSegueItemTimings edits.
                If session IsNot Nothing Then
                    session.LogItem = item
                    session.EffectiveExtro = item.EffectiveMainLength
                    session.VolumeInstructionPoints = item.VolumePoints
                    tracks.Add(session)
                End If
            Next
            ' Must run before AddTrackToLayout, which starts each track's item offsets from the
            ' SessionOffset set here.
            UpdateSegueItemTimings(tracks, _database)

            Dim ItemCount = tracks.Count
            ' LogItemTitle is set per track so that an error names the track being laid out; a
            ' failure in the selection loop above carries an empty title.
            For index = 1 To ItemCount

                Dim session = tracks(index - 1)
                LogItemTitle = session.LogItem.ItemTitle

                AddTrackToLayout(session)
                ' Progress is in percent; the 3rd of 12 tracks reports 25.
                If _Progress IsNot Nothing Then _Progress.CurrentActionProgress = index / tracks.Count * 100
            Next

        Catch ex As Exception
            AppendException2(ex)
            ' The logged exception is replaced by a new one that carries only its message, so
            ' callers see the track title but no inner exception.
            Throw New Exception("Error exporting Media Item " & LogItemTitle & ": " & ex.Message)
        Finally
            ' Progress is set to 100 even when the layout fails.
            If _Progress IsNot Nothing Then _Progress.CurrentActionProgress = 100
            ExitMethod2(DebugMode.Normal)
        End Try
    End Sub

    ''' <summary>
    ''' Resolves each media item of a track from the database and fills in its title, offsets,
    ''' format and path. Items are chained one after another from the track's SessionOffset, and a
    ''' fading ending gets an automatic fade. The method then adds a cue entry and appends the track
    ''' to the session.
    ''' </summary>
    Private Sub AddTrackToLayout(track As MultiTrackTrack)
        Dim currentSessionOffset = track.SessionOffset

        ' Caches full database reads by media id within this track, so a media item that appears
        ' twice is read once; a failed read is cached as Nothing as well.
        Dim itemLookup As Dictionary(Of Integer, MediaItem) = New Dictionary(Of Integer, MediaItem)
        For Each trackItem In track.Items

            If Not itemLookup.ContainsKey(trackItem.MediaItem.MediaId) Then
                itemLookup.Add(trackItem.MediaItem.MediaId, _database.Media.ReadEntireItem(trackItem.MediaItem.MediaId, True))
            End If
            Dim mItem = itemLookup(trackItem.MediaItem.MediaId)

            ' Unreadable items and items without a positive media length are skipped and do not
            ' advance the offset for later items.
            If mItem Is Nothing Then
                Append2(___BRDebug.DebugMode, $"The Media Item {trackItem.MediaItem.MediaId} could not be read from the database.")
            ElseIf mItem.MediaLength.Length <= TimeSpan.Zero Then

            Else
                Dim logItem = track.LogItem
                ' For an auto hook, a log item is built from this media item, keeping the AutoHook
                ' type and the hook's hour mode; if none can be built, the hook's own log item is
                ' used.
                If track.LogItem.ItemType = MyriadItemTypes.AutoHook Then
                    Dim newLogItem As LogItem = _MyriadLog.GetNewLogItemFromMediaItem(mItem)
                    If newLogItem IsNot Nothing Then
                        newLogItem.ItemType = MyriadItemTypes.AutoHook
                        newLogItem.ParentSectionHourMode = track.LogItem.ParentSectionHourMode
                        logItem = newLogItem
                    End If
                End If
                trackItem.Title = GetTrackTitle(logItem, trackItem.MediaItem)
                trackItem.SessionOffset = currentSessionOffset

                Dim audioOffset As New MediaTiming
                Append($"Adding Media Item {mItem.MediaId} (as '" & trackItem.Title & "')", DebugMode.Normal, DebugIndent.None)

                Dim extroOffset As TimeSpan
                ' An auto hook item plays only its hook when the hook has a length, and the next
                ' item starts one hook length later. Otherwise the whole media plays and the next
                ' item starts at its extro start.
                If logItem.ItemType = MyriadItemTypes.AutoHook Then
                    If trackItem.MediaItem.Hook.HasLength Then
                        audioOffset.Start = trackItem.MediaItem.Hook.Start
                        audioOffset.End = trackItem.MediaItem.Hook.End
                        extroOffset = trackItem.MediaItem.Hook.Length
                    Else
                        'No Hook Start/End, so use the full media length
                        audioOffset.Start = trackItem.MediaItem.MediaLength.Start
                        audioOffset.End = trackItem.MediaItem.MediaLength.End
                        extroOffset = trackItem.MediaItem.Extro.Start
                    End If
                Else
                    audioOffset.Start = trackItem.MediaItem.MediaLength.Start
                    audioOffset.End = trackItem.MediaItem.MediaLength.End
                    extroOffset = trackItem.MediaItem.Extro.Start
                End If

                trackItem.AudioFormat = mItem.AudioFormat
                trackItem.AudioOffset = audioOffset
                trackItem.Extro = extroOffset
                trackItem.AudioPath = mItem.MediaLocation
                ' From here on the item refers to the full database record and is linked back to
                ' its track.
                trackItem.MediaItem = mItem
                trackItem.Track = track

                ' The automatic fade applies only to non-hook tracks whose log item has no
                ' fade-out of its own and whose media ends with Fades or SlowFade.
                If track.LogItem.ItemType <> MyriadItemTypes.AutoHook AndAlso Not track.LogItem.HasFadeOut Then
                    Select Case track.LogItem.MediaItem.Ending
                        Case MediaItem.MediaEndingEnum.Fades, MediaItem.MediaEndingEnum.SlowFade

                            'add in the fade at the end
                            Dim fadeDownOffset = TimeSpan.FromSeconds(_NormalFadeDuration.TotalSeconds * ((100 - _FadeFirePercent) / 100))
                            ' Example with a 4 s normal fade and a fire percent of 65: the offset
                            ' is 4 × 0.35 = 1.4 s. Full session volume starts fading 1.4 s before
                            ' the extro start and reaches zero 2.6 s after it.
                            track.VolumeInstructionPoints.Add(New MediaVolumePoint(
                            MediaVolumePoint.ReferenceEnum.ManualFadeOutBegin, track.LogItem.MediaItem.Extro.Start - fadeDownOffset, _SessionVolume * 100, MediaVolumePoint.PointTypeEnum.Start, True))
                            Dim fadeEnd As New MediaVolumePoint(MediaVolumePoint.ReferenceEnum.ManualFadeOutFinish, track.LogItem.MediaItem.Extro.Start - fadeDownOffset + _NormalFadeDuration, 0, MediaVolumePoint.PointTypeEnum.[End], True)
                            track.VolumeInstructionPoints.Add(fadeEnd)
                            'the Fade item's position is beyond the end of the audio.  So trim the fade down to the end of the audio
                            If fadeEnd.Position > track.AudioDuration Then
                                ' When the fade would end past the audio, the end point moves to
                                ' the audio's end and gets a volume in proportion to the
                                ' overshoot. For example, 1 s beyond the end with a 4 s fade at
                                ' full session volume gives 25.
                                fadeEnd.Volume = CSng((fadeEnd.Position - track.AudioDuration).TotalSeconds / _NormalFadeDuration.TotalSeconds * _SessionVolume * 100)
                                fadeEnd.Position = trackItem.AudioOffset.End
                            Else
                                ' When the fade finishes inside the audio, an extra zero-volume
                                ' point at the track's audio duration keeps it silent to the end.
                                track.VolumeInstructionPoints.Add(New MediaVolumePoint(MediaVolumePoint.ReferenceEnum.ItemEnd, track.AudioDuration, 0, MediaVolumePoint.PointTypeEnum.[End], False))
                            End If
                    End Select
                End If
                'if two volume points share the same position, move one of them 1ms later

                For index = track.LogItem.VolumePoints.Count - 1 To 0 Step -1
                    ' Each pair of distinct point objects at the same position is separated by
                    ' moving one of them 1 ms later. For example, A and B both at 10 s end with A
                    ' at 10.001 s and B still at 10 s.
                    For index2 = track.LogItem.VolumePoints.Count - 1 To 0 Step -1
                        If Not Object.ReferenceEquals(track.LogItem.VolumePoints(index2), track.LogItem.VolumePoints(index)) Then
                            If track.LogItem.VolumePoints(index2).Position = track.LogItem.VolumePoints(index).Position Then
                                track.LogItem.VolumePoints(index2).Position += TimeSpan.FromMilliseconds(1)
                            End If
                        End If
                    Next
                Next
                ' The next item in the track starts at this item's extro offset minus its
                ' ExtroOffset; an 8 s hook with an ExtroOffset of zero puts the next hook item 8 s
                ' later.
                currentSessionOffset += (extroOffset - trackItem.ExtroOffset)

            End If
        Next
        Dim logItem2 As LogItem = track.LogItem
        ' Sweep-chained items and types that IsMyriadTypeMediaItem rejects get no cue entry. The
        ' six types listed below keep their own type, and any other type is reported as BReak.
        If logItem2.ChainType <> LogItemChainTypeEnum.Sweep AndAlso MediaEngCoreShared.IsMyriadTypeMediaItem(logItem2.ItemType) Then
            Dim nowPlaying As New MediaNowPlayingItem With {
                        .ItemTitle = logItem2.ItemTitle,
                        .Artists = logItem2.Artists.Select(Function(a) a.ArtistName).ToList}
            Select Case logItem2.ItemType
                Case MyriadItemTypes.AdvertisingChainMember, MyriadItemTypes.LiveLink, MyriadItemTypes.AdvertisingLink, MyriadItemTypes.Song, MyriadItemTypes.VoiceLink, MyriadItemTypes.NabPlay
                    nowPlaying.ItemType = CType(logItem2.ItemType, MediaItemTypes)
                Case Else
                    nowPlaying.ItemType = MediaItemTypes.BReak
            End Select

            ' Cue times are session offsets; each entry ends at the track's extro, which is its
            ' log item's effective main length after the start.
            nowPlaying.Start = track.SessionOffset
            nowPlaying.End = track.SessionOffset + track.EffectiveExtro
            _NowPlaying.Add(nowPlaying)
        End If

        ' Tracks are appended in the order of the list CreateAudioLayout built.
        _SessionTracks.Add(track)
    End Sub

    ''' <summary>
    ''' Gives every item its track's volume points. For media-list tracks, unless the provider is a
    ''' MultiTrackSampleProvider, each item then takes GetRelativeVolumePoints instead, computed
    ''' once all of the track's items hold the track's points.
    ''' </summary>
    Private Sub FinaliseAudioLayout()
        'copy the sessiontrack volume instruction points down to the item level
        For Each track In _SessionTracks
            For Each item In track.Items
                item.VolumeInstructionPoints = track.VolumeInstructionPoints
            Next
            If track.IsMediaList AndAlso TypeOf _Provider IsNot MultiTrackSampleProvider Then
                For Each item In track.Items
                    item.VolumeInstructionPoints = item.GetRelativeVolumePoints
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds 'PREFIX: media title - artist1, artist2, artist3' for the listed item types, with at
    ''' most three artist names. Any other type returns the log item's title unchanged, with no
    ''' prefix or artists.
    ''' </summary>
    Private Function GetTrackTitle(logItem As LogItem, mediaItem As MediaItem) As String
        Dim result As New Text.StringBuilder
        Select Case logItem.ItemType
            Case MyriadItemTypes.LiveLink
                result.Append("LINK: ")
            Case MyriadItemTypes.AdvertisingLink
                result.Append("ADVERT: ")
            Case MyriadItemTypes.Song
                result.Append("SONG: ")
            Case MyriadItemTypes.VoiceLink
                result.Append("VOICE LINK: ")
            Case MyriadItemTypes.NewsWeb, MyriadItemTypes.NabPlay
                result.Append("NEWS: ")
            Case MyriadItemTypes.AutoHook
                result.Append("AUTO-HOOK: ")
            Case Else
                Return logItem.ItemTitle
        End Select
        result.Append(mediaItem.ItemTitle)
        If mediaItem?.Artists IsNot Nothing AndAlso CBool(mediaItem?.Artists?.Any) Then
            Dim artistName = Join(mediaItem.Artists.Select(Function(a) a.ArtistName).Take(3).ToArray, ", ")
            ' The separator is added only when there is an artist name to follow.
            If result.Length <> 0 AndAlso artistName.Length <> 0 Then result.Append(" - ")
            result.Append(artistName)
        End If
        Return result.ToString

    End Function

    ''' <summary>
    ''' Returns the colour for the requested Log Item Type
    ''' </summary>
    ''' <param name="LogItemType">The Log item type for which a colour is required</param>
    ''' <returns>The colour determined for the Log Item Type.  If the type is not specifically set, then DEFAULT_TRACK_COLOUR is returned</returns>
    Default Public ReadOnly Property TrackColour(LogItemType As MyriadItemTypes) As Color
        Get
            If _TrackColours.ContainsKey(LogItemType) Then
                Return _TrackColours(LogItemType)
            Else
                Return DEFAULT_TRACK_COLOUR
            End If
        End Get
    End Property

    ''' <summary>
    ''' Nothing before CreateSession runs and after a failed export, because the catch in
    ''' CreateSession clears it.
    ''' </summary>
    Public ReadOnly Property DatabaseSettings As DatabaseSettings
        Get
            Return _DbSettings
        End Get
    End Property

    ''' <summary>
    ''' 44100 until ReadSettings runs, and set back to 44100 if reading the settings failed.
    ''' </summary>
    Public ReadOnly Property SessionFrequency As Integer
        Get
            Return _sessionFrequency
        End Get
    End Property

    '''<summary> Calculates whether items are attached to previous or following items </summary>
    ''' <param name="items">The session tracks</param>
    ''' <param name="myriadDatabase">The Database from which Database Settings may be read to calculate slot timings</param>
    Private Sub UpdateSegueItemTimings(items As List(Of MultiTrackTrack), myriadDatabase As MyriadDatabaseBase)

        ' Walks the tracks in order, giving each a SessionOffset on one timeline and adding segue,
        ' duck and fade volume points. sessionStart is where the next item would begin; it
        ' advances by each item's itemDuration, which is zero for sweepers that overlay the item
        ' after them.
        Dim sessionStart As TimeSpan = TimeSpan.Zero, previousOversweepLength = TimeSpan.Zero
        ' The station's sweeper position decides where an automatically attached sweeper sits on
        ' the next item: ending as its intro ends, starting at its intro start, or not attached
        ' when Dry.
        Dim sweeeperPosition = _MyriadLog.StationSettings.Qae.SweeperPosition
        ' State carried from a sweeper to the next ordinary item. secondSweepableItem marks that a
        ' sweeper came first, sweeperStartDistance is where that sweeper starts relative to the
        ' item (−1 s for a standard segue), and currentOversweepLength is how long it plays over
        ' the item.
        Dim secondSweepableItem As Boolean = False, previousSweepableItemIsVoiceLink As Boolean = False
        Dim sweeperStartDistance As TimeSpan
        Dim currentOversweepLength As TimeSpan
        For index = 0 To items.Count - 1
            Dim item = items(index)
            If item.LogItem IsNot Nothing Then
                With item
                    ' Every track starts at the running sessionStart; the branches below may move
                    ' a sweeper later.
                    .SessionOffset = sessionStart

                    Dim itemDuration = .LogItem.EffectiveMainLength
                    ' Item types that are not media items only take up their main length on the
                    ' timeline and get no volume points.
                    If Not MediaEngCoreShared.IsMyriadTypeMediaItem(.LogItem.ItemType) Then
                        sessionStart += itemDuration
                        Continue For
                    End If
                    Dim standardSegue As Boolean = False
                    ' A sweep item with an explicit start offset. A positive offset places it that
                    ' far into the following item and adds no length to the timeline, so an offset
                    ' of 2 s puts it 2 s after the next item's start.
                    If .LogItem.ChainType = LogItemChainTypeEnum.Sweep AndAlso .LogItem.StartOffset IsNot Nothing Then
                        'this is a sweeper item that segueing with a Sweep Offset set
                        secondSweepableItem = True
                        previousSweepableItemIsVoiceLink = .LogItem.ItemType = MyriadItemTypes.VoiceLink
                        If .LogItem.StartOffset > TimeSpan.Zero Then
                            .SessionOffset = sessionStart + If(.LogItem.StartOffset, TimeSpan.Zero)
                            itemDuration = TimeSpan.Zero
                            sweeperStartDistance = .LogItem.StartOffset.Value
                            currentOversweepLength = .LogItem.OriginalRelativeExtro
                        Else
                            'a standard segue
                            .SessionOffset = sessionStart
                            ' A zero or negative offset plays the sweeper in full before the next
                            ' item as a standard segue. Its oversweep is the part of its relative
                            ' extro beyond its main length: 6 s against a 4 s main length gives 2
                            ' s.
                            itemDuration = .LogItem.EffectiveMainLength
                            sweeperStartDistance = TimeSpan.FromSeconds(-1)
                            currentOversweepLength = Max(.LogItem.OriginalRelativeExtro - .LogItem.EffectiveMainLength, TimeSpan.Zero)
                            standardSegue = True
                        End If

                    ' A sweep item without a start offset is attached automatically to the next
                    ' suitable item, unless the sweeper position is Dry.
                    ElseIf .LogItem.ChainType = LogItemChainTypeEnum.Sweep AndAlso sweeeperPosition <> StationSettings.SweeperPositionEnum.Dry Then
                        'this item is a sweeper item that next item is checked to see whether to segue with it
                        Dim nextIndex As Integer = index + 1
                        Dim foundItem As Boolean = False
                        Dim nextLogItem As LogItem = Nothing
                        ' The scan stops at a track without a log item. It skips items that are
                        ' not Good, manual cart walls and live links without media, and stops at
                        ' the first item left. That item matches only if it is a sweepable-over,
                        ' non-sweep type whose media has a length.
                        Do While nextIndex < items.Count
                            nextLogItem = items(nextIndex).LogItem
                            If nextLogItem Is Nothing Then Exit Do
                            With nextLogItem
                                If .ItemStatus = LogItemStatusEnum.Good AndAlso .ItemType <> MyriadItemTypes.ManualCartWall AndAlso Not (.ItemType = MyriadItemTypes.LiveLink AndAlso .MediaItem Is Nothing) Then
                                    'The item is a segueable good item
                                    'is it also an appropriate type of item if there is an adjoining item
                                    If Not (MediaEngCoreShared.IsMyriadTypeSweepableOver(.ItemType) AndAlso .MediaItem IsNot Nothing AndAlso .ChainType <> LogItemChainTypeEnum.Sweep) OrElse Not .MediaItem.HasLength Then
                                        Exit Do
                                    End If
                                    'the second item is segueable
                                    foundItem = True
                                    Exit Do
                                End If
                            End With
                            nextIndex += 1
                        Loop
                        If foundItem Then
                            'there is an item following this item that the item may be sweep attached to
                            Dim sweeper As New LogItemTiming.MediaItemTimingClass(item.LogItem.MediaItem)
                            Dim nextItem As New LogItemTiming.MediaItemTimingClass(nextLogItem.MediaItem)
                            ' The oversweep left by the last ordinary item or unmatched sweeper
                            ' feeds the impact calculation. A Nothing result leaves this sweeper
                            ' playing in full at the current start.
                            Dim sweeperCalculation = MyriadLog.GetSweeperImpact(previousOversweepLength, nextItem, sweeper)
                            If sweeperCalculation IsNot Nothing Then
                                secondSweepableItem = True
                                Select Case sweeperCalculation.SweeperStyle
                                    Case MyriadLog.GetSweeperImpactResult.SweeperStyleEnum.PlayDry
                                        'do nothing.  This is the default track setup
                                        .SessionOffset = sessionStart
                                    Case MyriadLog.GetSweeperImpactResult.SweeperStyleEnum.StartBeforeItem
                                        'The sweeper needs to segue on top of the next item.  In future the volumes and cues might need to be amended, takes into account the other item's state.
                                        .SessionOffset = sessionStart 'place the item at this session's start
                                        itemDuration = sweeperCalculation.SweeperImpact 'Cut down the sweeper's duration to only that before the item is placed on voice
                                        secondSweepableItem = True
                                        sweeperStartDistance = TimeSpan.FromSeconds(-1)
                                        currentOversweepLength = sweeperCalculation.SweeperOversweepDuration
                                        standardSegue = True
                                    Case MyriadLog.GetSweeperImpactResult.SweeperStyleEnum.StartAfterItem
                                        'the sweeper needs to start segueng the sweeper after this item due to oversweep lengths.  This takes into account the MediaItemCompatibility result.
                                        secondSweepableItem = True
                                        If sweeeperPosition = StationSettings.SweeperPositionEnum.VoiceEnd Then
                                            ' VoiceEnd places the sweeper so that it ends as the
                                            ' next item's intro ends; an intro ending 12 s after
                                            ' media start and a 3 s sweeper give an offset of 9 s.
                                            .SessionOffset = sessionStart + (nextItem.IntroEnd - nextItem.MediaStart) - sweeper.GetMainLength
                                            sweeperStartDistance = nextItem.IntroEnd - nextItem.MediaStart - sweeper.GetMainLength
                                            currentOversweepLength = sweeper.GetMainLength
                                        ElseIf sweeeperPosition = StationSettings.SweeperPositionEnum.IntroStart Then
                                            .SessionOffset = sessionStart + (nextItem.IntroStart - nextItem.MediaStart)
                                            sweeperStartDistance = nextItem.IntroStart - nextItem.MediaStart
                                            currentOversweepLength = sweeper.GetMainLength
                                        End If
                                        standardSegue = False
                                        ' In both positions the sweeper overlays the next item, so
                                        ' it adds nothing to the timeline.
                                        itemDuration = TimeSpan.Zero
                                End Select
                            End If

                        Else
                            'No segueing items were found on the following track.  We need to check for a final sweeper on the last item
                            If CBool(item.LogItem?.MediaItem?.Extro IsNot Nothing) Then
                                ' With nothing to attach to, the sweeper's own tail after its
                                ' extro start becomes the oversweep passed to the next sweeper's
                                ' calculation.
                                previousOversweepLength = item.LogItem.MediaItem.MediaLength.End - item.LogItem.MediaItem.Extro.Start
                            Else
                                previousOversweepLength = TimeSpan.Zero
                            End If
                        End If

                    Else

                        ' For an ordinary item, the media after its extro start is kept as
                        ' previousOversweepLength for a sweeper that follows; a media end of 200 s
                        ' and an extro start of 195 s give 5 s.
                        If CBool(item.LogItem.MediaItem IsNot Nothing) Then
                            previousOversweepLength = item.LogItem.MediaItem.MediaLength.End - item.LogItem.MediaItem.Extro.Start
                        Else
                            previousOversweepLength = TimeSpan.Zero
                        End If

                        'Deal with segueing items that this item has been modifed
                        If secondSweepableItem Then
                            Dim overlapByLogItem As Boolean = item.HasAnyEditedVolumeInstructionPointsByType(MediaVolumePoint.PointTypeEnum.Start)
                            If Not item.HasVolumePoint(MediaVolumePoint.ReferenceEnum.ItemStart) Then
                                item.VolumeInstructionPoints.Insert(0, New MediaVolumePoint(MediaVolumePoint.ReferenceEnum.ItemStart, item.LogItem.EffectiveAbsoluteMediaStart, 100, MediaVolumePoint.PointTypeEnum.Start, Not overlapByLogItem))
                                item.VolumeInstructionPoints.Add(New MediaVolumePoint(MediaVolumePoint.ReferenceEnum.ItemEnd, item.LogItem.EffectiveAbsoluteMediaEnd, 100, MediaVolumePoint.PointTypeEnum.[End], Not overlapByLogItem))
                            End If

                            If Not overlapByLogItem Then
                                'Segue is not overridden on this item so remove the bits of the default points that may not be used on this segued item
                                item.RemoveVolumeInstructionPoint(MediaVolumePoint.ReferenceEnum.IntroDuckDownBegin)
                                item.RemoveVolumeInstructionPoint(MediaVolumePoint.ReferenceEnum.IntroDuckDownFinish)
                                item.RemoveVolumeInstructionPoint(MediaVolumePoint.ReferenceEnum.IntroDuckUpBegin)
                                item.RemoveVolumeInstructionPoint(MediaVolumePoint.ReferenceEnum.IntroDuckUpFinish)
                                Dim segueCount As Integer = 0
                                ' A sweeper that starts within 0.5 s of this item, including the
                                ' −1 s standard-segue value, sets only the starting level. The
                                ' start is ducked when the sweeper plays over the item and at
                                ' general volume otherwise.
                                If sweeperStartDistance <= TimeSpan.FromSeconds(0.5) Then
                                    Dim voiceLinkStart = item.GetVolumePoint(MediaVolumePoint.ReferenceEnum.ItemStart)
                                    If voiceLinkStart.IsAutoGenerated Then
                                        If currentOversweepLength > TimeSpan.Zero Then
                                            'volume ducked by sweeper
                                            voiceLinkStart.Volume = myriadDatabase.DatabaseSettings.PlayerVolumes.DuckedVolume
                                        Else
                                            'volume constant to sweeper
                                            voiceLinkStart.Volume = myriadDatabase.DatabaseSettings.PlayerVolumes.GeneralVolume
                                        End If
                                    End If
                                Else
                                    Dim voiceLinkStart = item.GetVolumePoint(MediaVolumePoint.ReferenceEnum.ItemStart)
                                    If voiceLinkStart.IsAutoGenerated Then
                                        voiceLinkStart.Volume = myriadDatabase.DatabaseSettings.PlayerVolumes.GeneralVolume
                                    End If
                                    segueCount += 1
                                    ' A later sweeper gets a half-second duck just before it: a
                                    ' distance of 3 s ducks from 2.5 s to 3 s after the effective
                                    ' media start. segueCount keeps these inserted points in time
                                    ' order right after ItemStart at index 0.
                                    item.VolumeInstructionPoints.Insert(segueCount, New MediaVolumePoint(MediaVolumePoint.ReferenceEnum.IntroDuckDownBegin, True) With {
                            .Position = item.LogItem.EffectiveAbsoluteMediaStart + sweeperStartDistance - TimeSpan.FromSeconds(0.5), .Volume = myriadDatabase.DatabaseSettings.PlayerVolumes.GeneralVolume})
                                    segueCount += 1
                                    item.VolumeInstructionPoints.Insert(segueCount, New MediaVolumePoint(MediaVolumePoint.ReferenceEnum.IntroDuckDownFinish, True) With {
                            .Position = item.LogItem.EffectiveAbsoluteMediaStart + sweeperStartDistance, .Volume = myriadDatabase.DatabaseSettings.PlayerVolumes.DuckedVolume})
                                End If

                                ' The voice ends where the sweeper's oversweep does; a distance of
                                ' 3 s and an oversweep of 4 s give 7 s. The duck-up runs from
                                ' there to 0.5 s later, and both points are clamped into the
                                ' item's media range.
                                Dim currentVoiceEnd = item.LogItem.EffectiveAbsoluteMediaStart + Max(sweeperStartDistance, TimeSpan.Zero) + currentOversweepLength
                                ' An oversweep of 0.5 s or less gets only the finishing point of
                                ' the duck-up.
                                If currentOversweepLength > TimeSpan.FromSeconds(0.5) Then
                                    segueCount += 1
                                    item.VolumeInstructionPoints.Insert(segueCount, New MediaVolumePoint(MediaVolumePoint.ReferenceEnum.IntroDuckUpBegin, True) With {
                            .Position = ToRange(currentVoiceEnd, item.LogItem.EffectiveAbsoluteMediaStart, item.LogItem.EffectiveAbsoluteMediaEnd), .Volume = myriadDatabase.DatabaseSettings.PlayerVolumes.DuckedVolume})
                                End If
                                If currentOversweepLength > TimeSpan.Zero Then
                                    segueCount += 1
                                    item.VolumeInstructionPoints.Insert(segueCount, New MediaVolumePoint(MediaVolumePoint.ReferenceEnum.IntroDuckUpFinish, True) With {
                            .Position = ToRange(currentVoiceEnd + TimeSpan.FromSeconds(0.5), item.LogItem.EffectiveAbsoluteMediaStart, item.LogItem.EffectiveAbsoluteMediaEnd), .Volume = myriadDatabase.DatabaseSettings.PlayerVolumes.GeneralVolume})
                                End If
                            End If
                        ElseIf item.LogItem.HasLength AndAlso item.VolumeInstructionPoints IsNot Nothing Then
                            'Add in the proper negative and positive points
                            If Not item.HasVolumePoint(MediaVolumePoint.ReferenceEnum.ItemStart) Then
                                ' An item not preceded by a sweeper gets start and end points at
                                ' 100 when its log item has a length and those points are missing.
                                item.VolumeInstructionPoints.Insert(0, New MediaVolumePoint(MediaVolumePoint.ReferenceEnum.ItemStart, item.LogItem.EffectiveAbsoluteMediaStart, 100, MediaVolumePoint.PointTypeEnum.Start, True))
                            End If
                            If Not item.HasVolumePoint(MediaVolumePoint.ReferenceEnum.ItemEnd) Then
                                item.VolumeInstructionPoints.Add(New MediaVolumePoint(MediaVolumePoint.ReferenceEnum.ItemEnd, item.LogItem.EffectiveAbsoluteMediaEnd, 100, MediaVolumePoint.PointTypeEnum.[End], True))
                            End If
                        End If
                        'value standarised for every item
                        secondSweepableItem = False
                        ' Reset after each ordinary item, so sweeper state never carries past the
                        ' item it attached to.
                        previousSweepableItemIsVoiceLink = False
                        sweeperStartDistance = TimeSpan.FromSeconds(-1)
                        currentOversweepLength = TimeSpan.Zero
                    End If

                    ' Ending points for the previous track are set now because its fade or segue
                    ' depends on this item's standardSegue. This also runs when the current item
                    ' is a sweeper; afterwards sessionStart advances by this item's itemDuration.
                    If index > 0 Then
                        'Take the previous track (or this item now added to the track) and add in the appropriate ending Volume cues
                        Dim previousTrack = items(index - 1)
                        If CBool(previousTrack.LogItem?.MediaItem IsNot Nothing) Then
                            ' A previous track whose ending was edited in the log is left exactly
                            ' as it is.
                            If Not previousTrack.HasAnyEditedVolumeInstructionPointsByType(MediaVolumePoint.PointTypeEnum.[End]) Then

                                'For items without a length defined, ensure that first and last volume instruction points exist
                                If Not previousTrack.HasVolumePoint(MediaVolumePoint.ReferenceEnum.ItemStart) Then
                                    ' Missing start and end points are added at general volume,
                                    ' and old ending duck points are removed so that the ending is
                                    ' rebuilt from scratch.
                                    previousTrack.VolumeInstructionPoints.Insert(0, New MediaVolumePoint(MediaVolumePoint.ReferenceEnum.ItemStart, previousTrack.LogItem.EffectiveAbsoluteMediaStart, myriadDatabase.DatabaseSettings.PlayerVolumes.GeneralVolume, MediaVolumePoint.PointTypeEnum.Start, True))
                                End If
                                If Not previousTrack.HasVolumePoint(MediaVolumePoint.ReferenceEnum.ItemEnd) Then
                                    previousTrack.VolumeInstructionPoints.Add(New MediaVolumePoint(MediaVolumePoint.ReferenceEnum.ItemEnd, previousTrack.LogItem.EffectiveAbsoluteMediaEnd, myriadDatabase.DatabaseSettings.PlayerVolumes.GeneralVolume, MediaVolumePoint.PointTypeEnum.[End], True))
                                End If
                                'remove the overridden relative points of the previous item (it needs to be standardised)
                                previousTrack.RemoveVolumeInstructionPoint(MediaVolumePoint.ReferenceEnum.EndingDuckDownBegin)
                                previousTrack.RemoveVolumeInstructionPoint(MediaVolumePoint.ReferenceEnum.EndingDuckDownFinish)

                                'if the volume point at the end is auto generated then set it to the general volume
                                Dim endItem = previousTrack.GetVolumePoint(MediaVolumePoint.ReferenceEnum.ItemEnd)
                                If endItem IsNot Nothing AndAlso endItem.IsAutoGenerated Then endItem.Volume = myriadDatabase.DatabaseSettings.PlayerVolumes.GeneralVolume

                                'Initialise the previous track's fadeout values
                                Dim addFadeOut As Boolean = False
                                ' A trimmable song may be faded out under the station's auto-trim
                                ' rule. AlwaysFadeAll always fades and AlwaysFade fades only Fades
                                ' or SlowFade endings. Both AutoAndForce rules fade only in
                                ' AutoFade sections, and the second also needs a fading ending. A
                                ' fade takes the place of a standard segue.
                                If previousTrack.LogItem.ItemType = MyriadItemTypes.Song And previousTrack.LogItem.IsTrimmable Then
                                    Select Case _MyriadLog.StationSettings.AutoTrim.AutoTrimRules
                                        Case StationSettings.AutoTrimRulesEnum.AlwaysFadeAll
                                            addFadeOut = True
                                            standardSegue = False
                                        Case StationSettings.AutoTrimRulesEnum.AlwaysFade
                                            If previousTrack.LogItem.MediaItem.Ending = MediaItem.MediaEndingEnum.Fades OrElse previousTrack.LogItem.MediaItem.Ending = MediaItem.MediaEndingEnum.SlowFade Then
                                                addFadeOut = True
                                                standardSegue = False
                                            End If
                                        Case StationSettings.AutoTrimRulesEnum.AutoAndForceFadeAll
                                            If previousTrack.LogItem.ParentSectionHourMode = DbCoreShared.QaeModeEnum.AutoFade Then
                                                addFadeOut = True
                                                standardSegue = False
                                            End If
                                        Case StationSettings.AutoTrimRulesEnum.AutoAndForceFade
                                            If previousTrack.LogItem.ParentSectionHourMode = DbCoreShared.QaeModeEnum.AutoFade AndAlso (previousTrack.LogItem.MediaItem.Ending = MediaItem.MediaEndingEnum.Fades OrElse previousTrack.LogItem.MediaItem.Ending = MediaItem.MediaEndingEnum.SlowFade) Then
                                                addFadeOut = True
                                                standardSegue = False
                                            End If
                                    End Select
                                End If

                                If standardSegue Then
                                    'add in the up, fade down, fade and down segue items
                                    Dim currentInstructionCount As Integer = previousTrack.VolumeInstructionPoints.Count - 1
                                    If currentInstructionCount = -1 Then currentInstructionCount = 0

                                    previousTrack.VolumeInstructionPoints.Insert(currentInstructionCount, New MediaVolumePoint(MediaVolumePoint.ReferenceEnum.EndingDuckDownBegin, True) With {
                                            .Position = previousTrack.LogItem.EffectiveAbsoluteExtro - TimeSpan.FromSeconds(0.5), .Volume = myriadDatabase.DatabaseSettings.PlayerVolumes.GeneralVolume})
                                    currentInstructionCount += 1
                                    previousTrack.VolumeInstructionPoints.Insert(currentInstructionCount, New MediaVolumePoint(MediaVolumePoint.ReferenceEnum.EndingDuckDownFinish, True) With {
                                            .Position = previousTrack.LogItem.EffectiveAbsoluteExtro, .Volume = myriadDatabase.DatabaseSettings.PlayerVolumes.DuckedVolume})
                                    If previousTrack.VolumeInstructionPoints.Last.IsAutoGenerated Then previousTrack.VolumeInstructionPoints.Last.Volume = myriadDatabase.DatabaseSettings.PlayerVolumes.DuckedVolume

                                ElseIf Not previousSweepableItemIsVoiceLink OrElse (previousSweepableItemIsVoiceLink AndAlso _MyriadLog.StationSettings.AutoTrim.GetFadePreVoiceLinksByItemType(previousTrack.LogItem.ItemType)) Then
                                    'Add in the fade down to the beginning of the end segue set of items
                                    If addFadeOut Then
                                        ' Skipped when the current item is a voice-link sweeper
                                        ' and the station does not fade this item type before
                                        ' voice links.
                                        Dim positions As Integer = previousTrack.VolumeInstructionPoints.Count - 1
                                        Dim fadePreStart As New MediaVolumePoint(MediaVolumePoint.ReferenceEnum.EndingDuckDownBegin, True)
                                        Dim fadePreOffset As TimeSpan = TimeSpan.Zero
                                        With myriadDatabase.DatabaseSettings.PlayerVolumes
                                            fadePreOffset = .GetFadePreOffset(_MyriadLog.StationSettings.AutoTrim.AudioNormalFadeDuration,
                                                                              .GeneralVolume,
                                                                              .FadeFirePercent)
                                        End With
                                        ' The fade starts the station's fade pre-offset before the
                                        ' extro, at general volume, and falls to zero over the
                                        ' normal fade duration. Its end is clamped to the item's
                                        ' media end, and the final point is silenced as well.
                                        fadePreStart.Position = previousTrack.LogItem.EffectiveAbsoluteExtro - fadePreOffset
                                        fadePreStart.Volume = myriadDatabase.DatabaseSettings.PlayerVolumes.GeneralVolume
                                        previousTrack.VolumeInstructionPoints.Insert(positions, fadePreStart)

                                        positions += 1
                                        Dim fadePreEnd As New MediaVolumePoint(MediaVolumePoint.ReferenceEnum.EndingDuckDownFinish, True)

                                        fadePreEnd.Position = fadePreStart.Position + _MyriadLog.StationSettings.AutoTrim.AudioNormalFadeDuration
                                        fadePreEnd.Volume = 0
                                        If fadePreEnd.Position > previousTrack.LogItem.EffectiveAbsoluteMediaEnd Then fadePreEnd.Position = previousTrack.LogItem.EffectiveAbsoluteMediaEnd
                                        previousTrack.VolumeInstructionPoints.Insert(positions, fadePreEnd)
                                        previousTrack.VolumeInstructionPoints.Last.Volume = 0
                                    End If
                                End If

                            End If
                        End If
                    End If

                    'Set this item's end position to be the start position for the next item
                    sessionStart += itemDuration
                End With
            End If
        Next
    End Sub

End Class
