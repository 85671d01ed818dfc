' Reads a fixed-column text music log and turns its lines into log items for one station. A line
' starting with "+" opens an hour block and becomes an hour-start item. The lines that follow,
' inside an hour being loaded, become leader items or scheduled media items according to their
' first character. The load period either keeps every hour or keeps a single hour and stops
' reading once a later hour header appears. Items are collected locally and passed to AddLogItem
' only after the file has been read without an exception, so a read error adds nothing.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Net
Imports System.Windows
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadMediaEngineCore5.NoteType

Partial Public Class ScheduledLogFile

    ''' <summary>
    ''' Returns False when the user cancels or reading throws, and True otherwise. A negative
    ''' specificHour means no hour was supplied.
    ''' </summary>
    Private Async Function LoadMusicLogAsync(filename As String, silentMode As Boolean, currentOrNext As LoadPeriodEnum, specificHour As TimeSpan) As Task(Of Boolean)

        ' The user is asked only when no hour was given, the period is Query and the call is not
        ' silent. Yes maps to Current, No maps to All, and Cancel returns before the file is
        ' opened.
        If specificHour < TimeSpan.Zero And currentOrNext = LoadPeriodEnum.Query And silentMode = False Then
            Select Case MessageBox.Show("The Log file is a Music Log File, do you want to load only the 'current' hour?", GetApplicationTitle(), MessageBoxButton.YesNoCancel, MessageBoxImage.Question)
                Case MessageBoxResult.Cancel
                    Return False
                Case MessageBoxResult.Yes
                    currentOrNext = LoadPeriodEnum.Current
                Case MessageBoxResult.No
                    currentOrNext = LoadPeriodEnum.All
            End Select
        End If

        Dim loadedLogItems As New LogItems

        ' Every period is reduced to either SpecificHour or All. For example, Current at 14:05
        ' gives 14:00:00, and NextItems at 23:40 gives (23 + 1) Mod 24 = 0, so 00:00:00. Without
        ' the Mod the result would be 24 hours, which no TimeOfDay can ever equal. SpecificTime
        ' keeps the caller's specificHour unchanged.
        Select Case currentOrNext
            Case LoadPeriodEnum.Current
                Dim dateTimeNow As Date = Now
                specificHour = New TimeSpan(dateTimeNow.Hour, 0, 0)
                currentOrNext = LoadPeriodEnum.SpecificHour
            Case LoadPeriodEnum.NextItems
                Dim dateTimeNow As Date = Now
                specificHour = New TimeSpan((dateTimeNow.Hour + 1) Mod 24, 0, 0)
                currentOrNext = LoadPeriodEnum.SpecificHour
            Case LoadPeriodEnum.SpecificTime, LoadPeriodEnum.SpecificHour
                currentOrNext = LoadPeriodEnum.SpecificHour
            Case Else
                currentOrNext = LoadPeriodEnum.All
        End Select

        ' The shared playout log supplies item templates by media id. When it is Nothing, plain
        ' LogItems are built instead.
        Dim playoutLog As MyriadLog = CType(_MyriadDatabase.GetSharedPlayoutLog(_StationId, silentMode), MyriadLog)

        Try
            ' Holds the hour-start item of the open block, so that its QAE mode and HourScheduled
            ' flag can be stamped when the next "+" line or the end of the file closes the block.
            Dim liveassistlogitem As LogItem = Nothing
            Dim currentQaeMode As DbCoreShared.QaeModeEnum = DbCoreShared.QaeModeEnum.LiveAssist
            Dim isQaeModeFromSweepItem As Boolean = False
            Dim title As String = ""
            Dim liveAssistItemStartTime As Date
            ' Decides whether non-header lines are used. It is switched by the hour filter at each
            ' "+" line.
            Dim loadingItems As Boolean

            ' Uses the system default encoding, but a byte order mark at the start of the file
            ' overrides it.
            Using sr As New StreamReader(filename, System.Text.Encoding.Default, True)

                Dim saveprogressDone As Integer = 0

                Do Until sr.Peek < 0
                    ' The percentage comes from the underlying stream position, which moves ahead
                    ' in buffer-sized steps, so progress can jump. The event fires only when the
                    ' whole number changes; for example, position 512 of 2048 gives 25.
                    Dim Percent As Integer = CInt(100 * (sr.BaseStream.Position / sr.BaseStream.Length))
                    If Percent <> saveprogressDone Then
                        saveprogressDone = Percent
                        RaiseEvent ProgressEvent(Percent)
                    End If
                    ' When every hour is wanted, loading is on from the first line, even before
                    ' any "+" header.
                    If specificHour < TimeSpan.Zero Or currentOrNext = LoadPeriodEnum.All Then
                        loadingItems = True
                    End If

                    Dim line As String = sr.ReadLine()

                    ' A leading form feed (character 12) is dropped so that column 1 still holds
                    ' the record type after a page break.
                    If Left(line, 1) = Convert.ToChar(12) Then line = Mid(line, 2)

                    If Left(line, 1) = "+" Then
                        ' A new header closes the previous block by stamping the mode reached
                        ' during that hour onto its hour-start item.
                        If liveassistlogitem IsNot Nothing Then
                            With liveassistlogitem
                                .Information(LogItem.InfoKeyEnum.QAELogMode) = currentQaeMode
                                .ItemFlags = .ItemFlags Or LogItemFlagsEnum.HourScheduled
                            End With
                            liveassistlogitem = Nothing 'start a new record.
                        End If

                        ' MusicLogGetTitleInfo fills the start time and title from the header and
                        ' is given the reader as well. If it fails, reading stops, but items
                        ' already collected are still added.
                        liveAssistItemStartTime = Date.MinValue
                        title = ""
                        If MusicLogGetTitleInfo(sr, line, liveAssistItemStartTime, title, silentMode) Then
                            If _UseUTCForLogItemTimes Then liveAssistItemStartTime = liveAssistItemStartTime.ToLocalTime
                        Else
                            liveAssistItemStartTime = Nothing
                            Exit Do
                        End If

                        ' Hour filter, with specificHour = 14:00 as the example. A 13:00 header
                        ' leaves loadingItems unchanged (False at first), so that hour is skipped.
                        ' A 14:00 header turns loading on. A 15:00 header ends reading altogether.
                        If currentOrNext = LoadPeriodEnum.All Then
                            loadingItems = True
                        ElseIf liveAssistItemStartTime.TimeOfDay = specificHour Then
                            loadingItems = True
                        ElseIf liveAssistItemStartTime.TimeOfDay > specificHour Then
                            'past the target hour, stop reading
                            liveAssistItemStartTime = Nothing
                            loadingItems = False
                            Exit Do
                        End If

                        If loadingItems Then

                            ' Each hour-start item takes its sequence base from the UTC form of
                            ' the header time and uses the header title as both the reference and
                            ' the title.
                            Dim hourStartItem = New ILog.HourStartItem With {
                                        .SequenceBase = LogItemSequence.GetSequenceBaseFromUtcDateTime(liveAssistItemStartTime.ToUniversalTime),
                                        .HourStartDateTimeUtc = liveAssistItemStartTime.ToUniversalTime,
                                        .ShowReference = title,
                                        .ShowTitle = title,
                                        .HourMode = DbCoreShared.QaeModeEnum.LiveAssist
                                    }

                            ' Every hour begins in LiveAssist mode. Leader lines further down may
                            ' change it.
                            currentQaeMode = DbCoreShared.QaeModeEnum.LiveAssist

                            liveassistlogitem = hourStartItem.GetAsLogItem
                            isQaeModeFromSweepItem = False
                            loadedLogItems.Add(liveassistlogitem)
                        End If

                    ElseIf loadingItems Then

                        ' Inside a loaded hour, the first column selects how the line is handled.
                        Select Case Left(line, 1)

                            Case "+"
                                If MusicLogGetTitleInfo(sr, line, liveAssistItemStartTime, title, silentMode) Then
                                    If _UseUTCForLogItemTimes Then liveAssistItemStartTime = liveAssistItemStartTime.ToLocalTime
                                Else
                                    liveAssistItemStartTime = Nothing
                                End If
                                Exit Do

                            ' Comment lines, separators and blank lines are skipped.
                            Case "=", ";", "*", "-", "'", "" 'ignore these items for now

                            ' A leader line becomes an item placed at the hour's start time. Text
                            ' from column 101 onward is URL-decoded and attached as a song-details
                            ' note.
                            Case ":"  'Leader line
                                Dim AbstractItem As New LogItem
                                With AbstractItem
                                    .SequenceBase = LogItemSequence.GetSequenceBaseFromUtcDateTime(liveAssistItemStartTime.ToUniversalTime)
                                    .EstimatedStartDateTimeUtc = .SequenceBaseDateTimeUtc

                                    Dim prognotes As String = Trim(Mid(line, 101))
                                    If prognotes > "" Then
                                        If .Notes Is Nothing Then _
                                            .Notes = New ObservableCollection(Of ItemNote)
                                        prognotes = WebUtility.UrlDecode(prognotes)
                                        .Notes.Add(New MediaNote(prognotes, NotesTypeEnum.SongDetails))
                                    End If

                                End With
                                ' MusicLogProcessBreakNote decides whether the leader item is
                                ' kept, and it is given currentQaeMode. If the mode comes back as
                                ' Automation, it is reset to LiveAssist and isQaeModeFromSweepItem
                                ' is set, which later turns Stop items into Sweep items.
                                If MusicLogProcessBreakNote(liveAssistItemStartTime.TimeOfDay, line, AbstractItem, currentQaeMode, False) Then
                                    loadedLogItems.Add(AbstractItem)
                                End If
                                If currentQaeMode = DbCoreShared.QaeModeEnum.Automation Then
                                    currentQaeMode = DbCoreShared.QaeModeEnum.LiveAssist
                                    isQaeModeFromSweepItem = True
                                End If

                            Case "@", "#", "A", "C", "S", "L", "W" 'these are all items we need to add to the log

                                Dim areaGraphicLine1 As String = ""
                                Dim areaGraphicLine2 As String = ""
                                ' An "@" area-graphic record uses up to two more lines. The second
                                ' one is read only when the first is not blank and the stream is
                                ' not exhausted.
                                If Left(line, 1) = "@" AndAlso Not sr.EndOfStream Then
                                    areaGraphicLine1 = sr.ReadLine() 'line 2 of the area graphic does not need the address or time update, just a beginning "@" in column 1 for identification.

                                    If Trim(areaGraphicLine1) <> "" And Not sr.EndOfStream Then
                                        areaGraphicLine2 = sr.ReadLine()
                                    End If

                                End If

                                ' Columns 2 to 8 hold the media reference.
                                Dim mediaExternalRef = Trim(Mid(line, 2, 7))
                                Dim mediaId As Integer = 0
                                Dim medialookup As String = ""

                                Dim warningStatus As LogItemStatusEnum = LogItemStatusEnum.Good

                                ' The reference is either looked up in the database, and kept for
                                ' MediaExternalReference, or parsed as an integer. A failed parse
                                ' leaves mediaId at 0.
                                If _LookupMediaIdViaExternalReference Then
                                    mediaId = Await _MyriadDatabase.Media.FindMediaIdByExternalReferenceAsync(mediaExternalRef, True)
                                    medialookup = mediaExternalRef
                                Else
                                    Integer.TryParse(mediaExternalRef, mediaId)
                                End If

                                Dim mediaType = MyriadItemTypes.Empty
                                Dim itemChainType = LogItemChainTypeEnum.Auto

                                Select Case Left(line, 1)
                                    Case "A" ' advert
                                        mediaType = MyriadItemTypes.Advert
                                        ' Type offsets apply only to positive ids. For example,
                                        ' song id 123 with _SongsMediaOffset 10000 becomes 10123,
                                        ' and _MainLogAllItemsMediaOffset is then added on top of
                                        ' that.
                                        If mediaId > 0 And _AdvertsMediaOffset <> 0 Then
                                            mediaId += _AdvertsMediaOffset
                                        End If
                                    Case "C" ' cart (PSA's, jingles etc)
                                        mediaType = MyriadItemTypes.Cart
                                    Case "N"
                                        mediaType = MyriadItemTypes.Note
                                    Case "U"
                                        mediaType = MyriadItemTypes.Mark
                                    Case "B"
                                        mediaType = MyriadItemTypes.Bed
                                    Case "S" ' is a song
                                        mediaType = MyriadItemTypes.Song
                                        If mediaId > 0 And _SongsMediaOffset <> 0 Then
                                            mediaId += _SongsMediaOffset
                                        End If
                                    Case "L" 'is a link
                                        mediaType = MyriadItemTypes.ShowLink
                                        If mediaId > 0 And _LinksMediaOffset <> 0 Then
                                            mediaId += _LinksMediaOffset
                                        End If
                                    Case "W"
                                        'welcome files are short links
                                        mediaType = MyriadItemTypes.ShowLink
                                        ' "W" items are always sweeps, so the column 80 chain code
                                        ' below does not apply to them.
                                        itemChainType = LogItemChainTypeEnum.Sweep
                                End Select

                                If mediaId > 0 And _MainLogAllItemsMediaOffset <> 0 Then mediaId += _MainLogAllItemsMediaOffset

                                ' An unknown media id does not drop the item. It is still added,
                                ' flagged PendingMedia.
                                If Not _MyriadDatabase.IsMediaIdValid(mediaId) Then warningStatus = warningStatus Or LogItemStatusEnum.PendingMedia

                                Dim scheduledItem As LogItem = Nothing

                                ' When the playout log yields a template for the id, its chain
                                ' type replaces the one derived from the type letter.
                                If Not _MyriadDatabase Is Nothing Then
                                    If Not playoutLog Is Nothing Then scheduledItem = playoutLog.GetNewLogItemFromMediaId(mediaId)
                                    If scheduledItem IsNot Nothing Then itemChainType = scheduledItem.ChainType
                                End If

                                If scheduledItem Is Nothing Then
                                    scheduledItem = New LogItem
                                    ' Without a template, an item with no type falls back to Cart.
                                    If mediaType = 0 Then mediaType = MyriadItemTypes.Cart 'default.
                                End If

                                With scheduledItem
                                    ' Every item in an hour shares the hour-start sequence base.
                                    ' Its estimated start is that base time, not a per-item time.
                                    .SequenceBase = LogItemSequence.GetSequenceBaseFromUtcDateTime(liveAssistItemStartTime.ToUniversalTime)
                                    .EstimatedStartDateTimeUtc = .SequenceBaseDateTimeUtc
                                    .ItemStatus = warningStatus
                                    .ChainType = itemChainType
                                    ' A type taken from the record letter overrides the template's
                                    ' type. A template with no type becomes Cart.
                                    If mediaType <> 0 Then
                                        .ItemType = mediaType
                                    ElseIf .ItemType = 0 Then
                                        .ItemType = MyriadItemTypes.Cart
                                    End If

                                    If .ItemType <> MyriadItemTypes.SweepStart Then
                                        .MediaId = mediaId
                                    End If

                                    .MediaExternalReference = medialookup
                                    ' Fixed columns, counted from 1 by Mid: the title is columns
                                    ' 10 to 42, and the artist is columns 44 to 63.
                                    .ItemTitle = Trim(Mid(line, 10, 33))
                                    Dim Artist = Trim(Mid(line, 44, 20))
                                    If Artist > "" Then
                                        .AddArtist(New ArtistInfo(0, Artist))
                                    End If
                                    ' The same artist columns of the first area-graphic line add a
                                    ' second artist entry. For records other than "@" that line is
                                    ' empty, so Mid returns an empty string and nothing is added.
                                    Dim Duration = Trim(Mid(areaGraphicLine1, 44, 20))
                                    If Duration > "" Then
                                        .AddArtist(New ArtistInfo(0, Duration))
                                    End If

                                    ' Notes come from column 101 onward and are URL-decoded. Only
                                    ' when that is empty are columns 10 to 80 of the second
                                    ' area-graphic line used, without decoding.
                                    Dim prognotes As String = Trim(Mid(line, 101))
                                    If prognotes > "" Then prognotes = WebUtility.UrlDecode(prognotes)

                                    'Optional Line 2 of area block
                                    If prognotes = "" Then prognotes = Trim(Mid(areaGraphicLine2, 10, 71))

                                    If prognotes > "" Then
                                        If .Notes Is Nothing Then _
                                            .Notes = New ObservableCollection(Of ItemNote)
                                        .Notes.Add(New MediaNote(prognotes, NotesTypeEnum.SongDetails))

                                    End If
                                    If .ChainType <> LogItemChainTypeEnum.Sweep Then
                                        ' The first character at column 80 sets the chain type.
                                        ' "@" and "A" give Sweep. "X", "N" and "O" give Auto. "#"
                                        ' and "F" give Auto plus NotDroppable. "-", "Y" and "P"
                                        ' give Stop. "+" and "C" give Stop plus NotDroppable. Any
                                        ' other character keeps the current chain type.
                                        Select Case UCase(Left(Trim(Mid(line, 80, 5)), 1)) 'column 80 should be the title chainType
                                            Case "@", "A"
                                                .ChainType = LogItemChainTypeEnum.Sweep
                                            Case "X", "N", "O"
                                                .ChainType = LogItemChainTypeEnum.Auto
                                            Case "#", "F"
                                                .ChainType = LogItemChainTypeEnum.Auto
                                                .ItemFlags = .ItemFlags Or LogItemFlagsEnum.NotDroppable
                                            Case "-", "Y", "P"
                                                .ChainType = LogItemChainTypeEnum.Stop
                                            Case "+", "C"
                                                .ChainType = LogItemChainTypeEnum.Stop
                                                .ItemFlags = .ItemFlags Or LogItemFlagsEnum.NotDroppable
                                        End Select
                                    End If
                                    ' Once a leader line has switched the mode away from
                                    ' Automation, later Stop items in the same hour play as Sweep
                                    ' instead.
                                    If isQaeModeFromSweepItem And .ChainType = LogItemChainTypeEnum.Stop Then
                                        .ChainType = LogItemChainTypeEnum.Sweep
                                    End If
                                End With
                                loadedLogItems.Add(scheduledItem)

                        End Select

                    End If

                Loop

                sr.Close()
                ' The last open block is closed the same way a new header would close it.
                If liveassistlogitem IsNot Nothing Then
                    With liveassistlogitem
                        .Information(LogItem.InfoKeyEnum.QAELogMode) = currentQaeMode
                        .ItemFlags = .ItemFlags Or LogItemFlagsEnum.HourScheduled
                    End With
                    liveassistlogitem = Nothing 'start a new record.
                End If

            End Using

        Catch ex As Exception
            ' The error is reported, honouring silentMode, and the method returns before any
            ' collected item is added.
            ReportError($"reading from the file {filename}", ex, silentMode)
            Return False
        End Try

        ' Items are added in file order: hour-start items first in each hour, followed by that
        ' hour's leader and media items.
        For c = 0 To loadedLogItems.Count - 1
            AddLogItem(loadedLogItems(c), True, True, silentMode)
        Next

        ' The method also returns True when reading stopped early, whether because a header could
        ' not be parsed or because a later hour was reached.
        Return True
    End Function

End Class
