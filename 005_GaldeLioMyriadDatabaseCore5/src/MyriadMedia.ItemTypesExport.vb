' Works out what kind of item a media id is, builds waveform peak files, exports media files to
' disk and reads the media range table. An item type comes first from the item's own type and then
' from media ranges; the ranges are either a list the caller passes in or the database, and
' ReadMediaRanges can supply that list in the same StartId order the single-row lookup uses.
' Export runs as a fixed chain of checks, then either a plain copy or a format conversion, then
' metadata, history and events. All database access goes through the MyriadDatabase property,
' which must be set before these instance methods run.
Imports System.IO
Imports GaldeLio.Common5
Imports GaldeLio.Multimedia5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.Multimedia5.CopyAudioFile
Imports System.Data.SqlClient
Imports GaldeLio.MyriadDatabaseCore5.MyriadMedia
Imports Newtonsoft.Json
Imports GaldeLio.Directory5
Imports System.Windows

Partial Public Class MyriadMedia
    Implements IMedia, _
    System.ComponentModel.INotifyPropertyChanged


    ''' <summary>
    ''' Auto-implemented, so the methods below read it through its backing field _MyriadDatabase;
    ''' ExportMediaFile returns False if it or its DatabaseSettings is Nothing.
    ''' </summary>
    Public Property MyriadDatabase As MyriadDatabase

    ''' <summary>
    ''' Raised by ExportMediaFile before any work unless PreventCallbacks is set; a handler that
    ''' sets Cancel stops the export.
    ''' </summary>
    Public Event PreviewActionEvent As PreviewActionEventEventHandler
    ''' <summary>
    ''' Raised at the end of ExportMediaFile, after success or failure, with arguments built from
    ''' the same preview arguments.
    ''' </summary>
    Public Event ActionEvent As ActionEventEventHandler

#Region "General"


    ''' <summary>
    ''' The result starts as source Unknown and type Media. The item-type step runs first and the
    ''' range step second, so the range step can replace what the item-type step set. Each flag is
    ''' tested by converting the masked value to Boolean, so any non-zero bit counts.
    ''' </summary>
    Public Function ReadItemTypeByMediaItem(ByVal mediaItem As MediaItem, ByVal checkTypes As ItemSourceFlags,
                                            Optional ByVal mediaRanges As List(Of MediaRange) = Nothing) As ReadItemTypeResult

        If mediaItem Is Nothing Then Return Nothing

        Dim RVal As New ReadItemTypeResult With {.ItemSource = ItemSourceFlags.Unknown, .ItemType = MediaItemTypes.Media, .MediaId = mediaItem.MediaId, .MediaItem = mediaItem}

        'try finding from mediaITem
        If (checkTypes And ItemSourceFlags.MediaItemType) Then
            ' Commercial, Live and Ident return at once without a sweeper flag; Music and Talk
            ' also copy the item's IsSweeper. None of these cases ever reaches the range check.
            Select Case mediaItem.ItemType
                Case MediaItemTypes.Commercial
                    RVal.ItemSource = ItemSourceFlags.MediaItemType
                    RVal.ItemType = MediaItemTypes.Commercial
                    Return RVal
                Case MediaItemTypes.Live
                    RVal.ItemSource = ItemSourceFlags.MediaItemType
                    RVal.ItemType = MediaItemTypes.Live
                    Return RVal
                Case MediaItemTypes.Music
                    RVal.ItemSource = ItemSourceFlags.MediaItemType
                    RVal.IsSweeper = mediaItem.IsSweeper
                    RVal.ItemType = MediaItemTypes.Music
                    Return RVal
                Case MediaItemTypes.Talk
                    RVal.ItemSource = ItemSourceFlags.MediaItemType
                    RVal.IsSweeper = mediaItem.IsSweeper
                    RVal.ItemType = MediaItemTypes.Talk
                    Return RVal
                Case MediaItemTypes.Ident
                    RVal.ItemSource = ItemSourceFlags.MediaItemType
                    RVal.ItemType = MediaItemTypes.Ident
                    Return RVal

            End Select


            ' Any other item type falls through here and is marked as found from the item, with
            ' type Media, so a later range match can still reclassify it.
            RVal.ItemSource = ItemSourceFlags.MediaItemType
            RVal.IsSweeper = mediaItem.IsSweeper
            RVal.ItemType = MediaItemTypes.Media
        End If

        'try finding from Media Ranges
        If (checkTypes And ItemSourceFlags.Ranges) Then
            ' A non-positive id with the Ranges flag returns Nothing, even if the item-type step
            ' already filled the result.
            If mediaItem.MediaId <= 0 Then
                Return Nothing
            End If

            ' A non-empty caller list is used in place of the database and never falls back to it.
            ' Bounds are inclusive and the first match in list order wins: with ranges 1-100 Music
            ' then 50-200 Talk, id 75 gives Music.
            If mediaRanges IsNot Nothing Then
                If mediaRanges.Count > 0 Then
                    'if ranges passed in, use those
                    Dim result = (From r As MediaRange In mediaRanges
                                  Where mediaItem.MediaId >= r.StartId And mediaItem.MediaId <= r.EndId
                                  Select r).FirstOrDefault

                    If result IsNot Nothing Then
                        RVal.ItemSource = ItemSourceFlags.Ranges
                        RVal.ItemType = result.ItemType
                        RVal.IsSweeper = result.IsSweeper
                    End If

                    ' Returns here even with no match, keeping whatever the item-type step set.
                    Return RVal
                End If
            End If

            'otherwise read from database
            Dim mediaRangeResult As ReadItemTypeFromRangeResult = _MyriadDatabase.Media.ReadItemTypeFromMediaRangeForId(mediaItem.MediaId)
            If mediaRangeResult.Found Then
                RVal.ItemSource = ItemSourceFlags.Ranges
                RVal.ItemType = mediaRangeResult.ItemType

                ' The sweeper flag is only ever raised from the database range, never cleared, so
                ' a sweeper flag taken from the item survives a range marked as not a sweeper.
                If mediaRangeResult.IsSweeper Then
                    RVal.IsSweeper = mediaRangeResult.IsSweeper
                End If

            End If

        End If

        Return RVal
    End Function

    ''' <summary>
    ''' Loads the item only when the MediaItemType flag is set and hands it to
    ''' ReadItemTypeByMediaItem, which also handles ranges. The range search here runs only if that
    ''' produced nothing usable or the item could not be read.
    ''' </summary>
    Public Function ReadItemTypeByMediaId(ByVal mediaId As Integer,
                                          ByVal checkTypes As ItemSourceFlags,
                                          Optional ByVal ranges As List(Of MediaRange) = Nothing) As ReadItemTypeResult

        If mediaId <= 0 Then Return Nothing

        Dim RVal As New ReadItemTypeResult With {.ItemSource = ItemSourceFlags.Unknown, .ItemType = MediaItemTypes.Media, .MediaId = mediaId}

        'try finding from mediaITem
        If (checkTypes And ItemSourceFlags.MediaItemType) Then
            Dim mediaItem As MediaItem = ReadItem(mediaId, True)
            If mediaItem IsNot Nothing Then
                RVal = ReadItemTypeByMediaItem(mediaItem, checkTypes, ranges)
                ' The source enum is converted to Boolean, so any non-zero source returns the
                ' delegated result at once.
                If RVal.ItemSource Then Return RVal
            End If
        End If

        'try finding from media ranges
        If RVal.ItemSource = ItemSourceFlags.Unknown And (checkTypes And ItemSourceFlags.Ranges) Then
            If ranges IsNot Nothing Then
                'search in range list
                If ranges.Count > 0 Then
                    ' Same rule as the item overload: inclusive bounds, first match in list order,
                    ' and no database fallback once a non-empty list is given.
                    Dim result = (From r As MediaRange In ranges
                                  Where mediaId >= r.StartId And mediaId <= r.EndId
                                  Select r).FirstOrDefault

                    If result IsNot Nothing Then
                        RVal.ItemSource = ItemSourceFlags.Ranges
                        RVal.ItemType = result.ItemType
                        RVal.IsSweeper = result.IsSweeper
                    End If

                    Return RVal
                End If
            End If

            'search database
            Dim mediaRangeResult As ReadItemTypeFromRangeResult = _MyriadDatabase.Media.ReadItemTypeFromMediaRangeForId(mediaId)
            If mediaRangeResult.Found Then
                RVal.ItemSource = ItemSourceFlags.Ranges
                RVal.ItemType = mediaRangeResult.ItemType
                ' Unlike the item overload, IsSweeper is copied as-is here, so a database range
                ' can also set it to False.
                RVal.IsSweeper = mediaRangeResult.IsSweeper
            End If

        End If

        Return RVal

    End Function

    ''' <summary>
    ''' Returns Nothing when there is no item or its location is blank; otherwise it scans the file
    ''' into a new PeakFile and returns it. forcePeakFileScan is passed on to ScanAudioFile.
    ''' </summary>
    Public Shared Function CreatePeakFile(item As MediaItem, progressItem As ProgressItem, forcePeakFileScan As Boolean, silentmode As Boolean) As PeakFile
BRDebug.EnterMethod()
        If item Is Nothing Then
BRDebug.ExitMethod("no item supplied")
            Return Nothing
        End If

        If String.IsNullOrWhiteSpace(item.MediaLocation) Then
BRDebug.ExitMethod("no media Location supplied")
            Return Nothing
        End If

BRDebug.Append($"MediaItem:{item.ToString}")
BRDebug.Append("Creating Peak File")

        Dim RVal As New PeakFile

        'create peak file
        With RVal
            Dim waveformProgress As IProgress(Of ProgressReason) = Nothing
            If progressItem IsNot Nothing Then
                ' Progress(Of T) captures the current synchronization context when it is created,
                ' so the reasons reach progressItem on the creating thread's context.
                waveformProgress = New Progress(Of ProgressReason)(Sub(reason) progressItem.AddReason(reason))
            End If
            ' The description is set, and copied to the progress caption, before the scan starts
            ' so watchers see which title is being scanned.
            .ProgressDescription = "Scanning Waveform '" & item.ItemTitle & "'"
            If progressItem IsNot Nothing Then
                progressItem.Caption = .ProgressDescription
            End If
            .ScanAudioFile(item.MediaLocation, , forcePeakFileScan, waveformProgress)
        End With

BRDebug.ExitMethod("Success")
        Return RVal

    End Function

    ''' <summary>
    ''' Order matters: database checks, id check, preview event, filename check, item read, content
    ''' check, self-export check and deletion of any existing target all happen before any bytes are
    ''' written. A cancelled preview returns True after logging; every other early exit returns
    ''' False.
    ''' </summary>
    Public Function ExportMediaFile(ByVal mediaId As Integer, ByVal exportFilename As String,
                                     ByVal params As ExportFileParams,
                                     Optional silentMode As Boolean = False) As Boolean

        ' Passed to BRDebug.EnterMethod as its debug level.
        Dim enterDebugMode As Integer = 5
BRDebug.EnterMethod(enterDebugMode, "mediaId " & mediaId.ToInvariantString & ", exportFilename:" & exportFilename)
        Dim err As String
        If _MyriadDatabase Is Nothing Then
BRDebug.ExitMethod("No MyriadDatabase object")
            Return False
        ElseIf _MyriadDatabase.DatabaseSettings Is Nothing Then
BRDebug.ExitMethod("No database settings object")
            Return False
        End If


        ' A missing params object is replaced with defaults, so later code can read Flags,
        ' WriteHistory and Progress without null checks.
        If params Is Nothing Then params = New ExportFileParams

        'check if the media Id is valid
        Dim args As New MyriadMediaPreviewActionEventArgs(MyriadMediaEventArgsBase.ActionFlags.ExportMediaFile) With {.MediaId = mediaId, .ParamString = exportFilename}
        If Not IsMediaIdValid(mediaId) Then
            If params.WriteHistory Then
                LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.ExportedMediaFile, mediaId, exportFilename, "Invalid Media ID", EventItem.DirectoryEventStatusEnum.Unknown)
            End If
            err = "invalid media id"
BRDebug.ExitMethod(err)
            Return False
        End If

        With params
            If (.Flags And ExportFileParams.ExportFlags.PreventCallbacks) = 0 Then
                RaiseEvent PreviewActionEvent(Me, args)
                If args.Cancel = True Then
                    If .WriteHistory Then
                        LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.ExportedMediaFile, mediaId, exportFilename, "Cancelled", EventItem.DirectoryEventStatusEnum.Unknown)
                    End If
                    err = "Cancelled"
BRDebug.ExitMethod(err)
                    Return True
                End If
            End If

            ' In Visual Basic a Nothing string also equals "", so a missing filename stops here.
            ' This check runs after the preview event, so handlers still see the empty name.
            If exportFilename = "" Then
                err = "no destination file specified"
BRDebug.ExitMethod(err)
                Return False
            End If


            Dim mediaFile As MediaItem = ReadEntireItem(mediaId, silentMode)
            If mediaFile Is Nothing Then
                err = "no media Item read from database"
BRDebug.ExitMethod(err)
                Return False
            End If

            ' Only an explicit No blocks the export; any other content state goes ahead to the
            ' copy.
            If mediaFile.ContentExists = MediaItem.ContentExistsEnum.No Then
                If .WriteHistory Then
                    LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.ExportedMediaFile, mediaId, exportFilename, "No media file to export", EventItem.DirectoryEventStatusEnum.Unknown)
                End If

                If silentMode = False Then
                    TopMostMessageBox.Show("The media item (" & mediaId & ") doesn't have any content to export!", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                End If

                err = "no content to export"
BRDebug.ExitMethod(err)
                Return False
            End If


            ' Only an exact, case-insensitive string match is caught; the same file reached by a
            ' different path spelling is not detected.
            If String.Compare(exportFilename, mediaFile.MediaLocation, True) = 0 Then
                TopMostMessageBox.Show("The media item (" & mediaId & ") cannot be exported onto itself.", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)


                err = "Cannot export a Media file to itself"
BRDebug.ExitMethod(err)
                Return False
            End If

            ' An existing target is removed first, through DFSDelete when DFS compatibility is on.
            ' If it cannot be deleted, the export logs, reports and returns False.
            If File.Exists(exportFilename) Then
                Try
                    If DbCoreShared.UseDFSCompatibility Then
                        DFSDelete(exportFilename)
                    Else
                        File.Delete(exportFilename)
                    End If
                Catch ex As Exception
                    If .WriteHistory Then
                        LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.ExportedMediaFile, mediaId, exportFilename, "Already exists and couldn't be deleted", EventItem.DirectoryEventStatusEnum.Unknown)
                    End If
                    ReportErrorTopMost("deleting the existing file '" & exportFilename & "'", ex, silentMode)
                    err = "couldn't delete existing file"
BRDebug.ExitMethod(err)
                    Return False
                End Try
            End If


            Dim RVal As Boolean = False
            'export using original format
            If .AudioFormat Is Nothing OrElse .AudioFormat.Equals(mediaFile.AudioFormat) Then
BRDebug.Append("export using original format")
                Try

                    ' The copy shows only error dialogs, and a user cancel throws, which lands in
                    ' the Catch below and returns False.
                    If .Progress IsNot Nothing Then
                        .Progress.AddAction("Exporting media file")
                        .Progress.CurrentActionProgress = 0
                    End If
                    'copy file
                    FileIO.FileSystem.CopyFile(mediaFile.MediaLocation, exportFilename,
                                               FileIO.UIOption.OnlyErrorDialogs,
                                               FileIO.UICancelOption.ThrowException)

                    If .Progress IsNot Nothing Then
                        .Progress.CurrentActionProgress = 100
                        .Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Success
                        .Progress.AddAction("Writing metadata to exported file")
                    End If

                    ' Metadata is written into the copied file; if this fails only the progress
                    ' step is marked as failed, and the export still counts as a success.
                    Dim metadataWritten As Boolean = mediaFile.WriteToFile(exportFilename, silentMode)
                    If metadataWritten = True Then
                        If .Progress IsNot Nothing Then
                            .Progress.CurrentActionProgress = 100
                            .Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Success
                        End If
                    Else
                        If .Progress IsNot Nothing Then
                            .Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Failure
                        End If
                    End If

                    If .Progress IsNot Nothing AndAlso metadataWritten Then
                        .Progress.CurrentActionProgress = 100
                        .Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Success
                    End If

                    RVal = True
                Catch ex As Exception
                    If .Progress IsNot Nothing Then
                        .Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Failure
                    End If
                    If .WriteHistory Then
                        LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.ExportedMediaFile, mediaId, exportFilename, "Copying the file " & ex.Message, EventItem.DirectoryEventStatusEnum.Unknown)
                    End If
                    ReportErrorTopMost("exporting media item " & mediaId & " to '" & exportFilename & "'", ex, silentMode)
                    err = "failed to copy file out"
BRDebug.ExitMethod(err)
                    Return False
                End Try
            Else
                'export with audio conversion

BRDebug.Append("export to format '" & .AudioFormat.ToString & "'")
                ' The conversion path attaches the params object's progress handlers only when a
                ' progress item exists; the matching block below detaches them after the copy.
                Dim copyAudio As New CopyAudioFile
                Dim params2 As New CopyAudioFile.CopyAudioFileParams With
                    {.DestinationFormat = params.AudioFormat}

                If .Progress IsNot Nothing Then
                    AddHandler copyAudio.AddAudioStartEvent, AddressOf .AddStartAudio
                    AddHandler copyAudio.AddAudioProgressEvent, AddressOf .UpdateAddAudio
                    AddHandler copyAudio.AddAudioEndEvent, AddressOf .EndAddAudio
                End If
                copyAudio.CopyDescription = "Exporting to '" & System.IO.Path.GetFileName(exportFilename) & "'"

                Try
                    ' Success means only the Success result; any other result or an exception
                    ' gives False, without the history or report calls the copy path makes.
                    RVal = (copyAudio.CopyAudioFile(mediaFile.MediaLocation, exportFilename, params2, silentMode) = Global.GaldeLio.Multimedia5.CopyAudioFile.CopyResultEnum.Success)
                Catch ex As Exception
                    RVal = False
                End Try

                If RVal = True Then
                    If .Progress IsNot Nothing Then
                        .Progress.AddAction("Writing metadata to exported file")
                    End If
                    'save cue sheet
                    If mediaFile.NowPlayingItems.Any Then
                        If _MyriadDatabase.DatabaseSettings.Media.ExportCueSheetInformation OrElse (.Flags And MyriadMedia.ExportFileParams.ExportFlags.ExportCueFile) Then
                            WriteNowPlayingToCueFile(System.IO.Path.ChangeExtension(exportFilename, "cue"), mediaFile.NowPlayingItems)
                        End If
                    End If

                    If mediaFile.WriteToFile(exportFilename, silentMode) = True Then
                        If .Progress IsNot Nothing Then
                            .Progress.CurrentActionProgress = 100
                            .Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Success
                        End If
                    Else
                        If .Progress IsNot Nothing Then
                            .Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Failure
                        End If
                    End If
                End If

                If .Progress IsNot Nothing Then
                    RemoveHandler copyAudio.AddAudioStartEvent, AddressOf .AddStartAudio
                    RemoveHandler copyAudio.AddAudioProgressEvent, AddressOf .UpdateAddAudio
                    RemoveHandler copyAudio.AddAudioEndEvent, AddressOf .EndAddAudio
                End If
            End If

            If .WriteHistory Then
                ' History records Safe on success and Unknown on failure, with an empty message.
                LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.ExportedMediaFile, mediaId, exportFilename, "", If(RVal, EventItem.DirectoryEventStatusEnum.Safe, EventItem.DirectoryEventStatusEnum.Unknown))
            End If

            ' Raised whether the export succeeded or not, unless callbacks are suppressed.
            If (.Flags And ExportFileParams.ExportFlags.PreventCallbacks) = 0 Then
                RaiseEvent ActionEvent(Me, New MyriadMediaActionEventArgs(args))
            End If

BRDebug.ExitMethod("result:" & RVal.ToString)
            Return RVal

        End With

    End Function

    ''' <summary>
    ''' Writes one block per now-playing item, numbered from 1, and ends each block with a blank
    ''' line. For example, a Music item titled Intro with artists A and B starting at 90 seconds
    ''' gives "ITEM 1 MUSIC", "TITLE Intro", "ARTISTS A|B", "START 00:01:30", plus an END line only
    ''' when the item has a length. Returns False for a null or empty list or on any write error;
    ''' File.CreateText overwrites an existing file.
    ''' </summary>
    Public Shared Function WriteNowPlayingToCueFile(ByVal filename As String,
                                                    ByVal items As List(Of MediaNowPlayingItem)) As Boolean
        If items Is Nothing OrElse items.Count = 0 Then Return False
        Try
            Using sw As StreamWriter = File.CreateText(filename)
                For count = 1 To items.Count
                    With items(count - 1)
                        sw.WriteLine("ITEM " & count.ToInvariantString & " " & .ItemType.ToString.ToUpper)
                        sw.WriteLine("TITLE " & .ItemTitle)
                        sw.WriteLine("ARTISTS " & String.Join("|", .Artists))
                        sw.WriteLine("START " & .Start.ToString("c"))
                        If .HasLength Then
                            sw.WriteLine("END " & .End.ToString("c"))
                        End If
                        sw.WriteLine("")
                    End With
                Next
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

#Region "Media Ranges"

    ''' <summary>
    ''' A parameterized query returns at most one range containing the id, with inclusive bounds.
    ''' When ranges overlap, the lowest StartId wins because of the ordering. No row, or any error
    ''' at any level, gives Nothing.
    ''' </summary>
    Public Function ReadMediaRangeForId(ByVal mediaId As Integer) As MediaRange Implements IMedia.ReadMediaRangeForId

        Try
            Using db As SqlConnection = _MyriadDatabase.GetNewDbConnection(False)

                'read the items
                Try
                    Dim query As String
                    query = String.Format("SELECT TOP 1 * FROM [MediaRanges] Where @MediaId>=[StartId] and @MediaId<=[EndId] ORDER BY StartID asc;")

                    Using sqlCmd As New SqlClient.SqlCommand(query.ToString, db)
                        sqlCmd.Parameters.Add("@MediaId", SqlDbType.Int).Value = mediaId

                        Try
                            Using reader As SqlDataReader = sqlCmd.ExecuteReader()
                                If reader.Read Then
                                    Dim RVal As New MediaRange
                                    With RVal
                                        ' SafeItem supplies the given default for each column, so
                                        ' a range with null columns reads as 0-0, type Media, not
                                        ' a sweeper.
                                        .StartId = SafeItem(reader, "StartId", 0)
                                        .EndId = SafeItem(reader, "EndId", 0)
                                        .ItemType = SafeItem(reader, "ItemType", MediaItemTypes.Media)
                                        .IsSweeper = SafeItem(reader, "IsSweeper", False)

                                        Dim Settings As String = SafeItem(reader, "Settings", "")

                                        ' Any non-empty settings text is deserialised; malformed
                                        ' JSON throws into the reader's Catch, so the whole lookup
                                        ' returns Nothing rather than a range without settings.
                                        If Settings > "" Then
                                            Dim result As MediaRange.SettingsClass = JsonConvert.DeserializeObject(Of MediaRange.SettingsClass)(Settings)
                                            If result IsNot Nothing Then
                                                .Settings = result
                                            End If
                                        End If

                                    End With
                                    Return RVal
                                End If
                            End Using
                        Catch ex As Exception
                            Return Nothing
                        End Try
                    End Using

                Catch ex As Exception
                    Return Nothing
                End Try

            End Using
        Catch ex As Exception
            Return Nothing
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Loads every range ordered by StartId, which suits the list lookups in
    ''' ReadItemTypeByMediaItem and ReadItemTypeByMediaId: their first match then agrees with
    ''' ReadMediaRangeForId.
    ''' </summary>
    Public Function ReadMediaRanges() As List(Of MediaRange)

        Try
            Using db As SqlConnection = _MyriadDatabase.GetNewDbConnection(False)

                'read the items
                Try
                    Dim RVal As New List(Of MediaRange)
                    'generate the SQL Query String
                    Dim query As String
                    query = String.Format("SELECT * FROM [MediaRanges] ORDER BY {0} ASC",
                                          "StartId")
                    Using sqlCmd As New SqlClient.SqlCommand(query.ToString, db)

                        Try
                            Using reader As SqlDataReader = sqlCmd.ExecuteReader()
                                While reader.Read
                                    ' Columns are read with the same defaults and settings
                                    ' handling as ReadMediaRangeForId.
                                    Dim item As New MediaRange
                                    With item
                                        .StartId = SafeItem(reader, "StartId", 0)
                                        .EndId = SafeItem(reader, "EndId", 0)
                                        .ItemType = SafeItem(reader, "ItemType", MediaItemTypes.Media)
                                        .IsSweeper = SafeItem(reader, "IsSweeper", False)

                                        Dim Settings As String = SafeItem(reader, "Settings", "")

                                        If Settings > "" Then
                                            Dim result As MediaRange.SettingsClass = JsonConvert.DeserializeObject(Of MediaRange.SettingsClass)(Settings)
                                            If result IsNot Nothing Then
                                                .Settings = result
                                            End If
                                        End If

                                    End With
                                    'add it to the list
                                    RVal.Add(item)
                                End While
                            End Using
                        Catch ex As Exception

                        End Try
                        ' An error while reading rows is swallowed, so this can return a partial
                        ' or empty list. A failure to open the connection or build the command
                        ' returns Nothing instead.
                        Return RVal
                    End Using

                Catch ex As Exception
                    Return Nothing
                End Try

            End Using
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

#End Region

#End Region

End Class
