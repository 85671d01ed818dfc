Imports System.Globalization
Imports System.IO
Imports System.Windows
Imports GaldeLio.Common5
Imports GaldeLio.MyriadDatabaseCore5.DbCoreShared
Imports GaldeLio.MyriadMediaEngineCore5

Partial Public Class ScheduledLogFile

    ''' <summary>Reports how far through the file a load is, in percent.</summary>
    Public Delegate Sub ProgressEventEventHandler(percent As Integer)

    Public Enum LogFileTypeEnum
        Unknown
        ''' <summary>One media id per line (a list file).</summary>
        BasicAudio
        ''' <summary>CSV with a header naming the id and length columns.</summary>
        CSVAudio
        CSVLog
        ''' <summary>Pipe separated main log (.MML).</summary>
        MyriadMainLog
        ''' <summary>Music log whose hours start with a "+" line.</summary>
        MusicLog
        ''' <summary>Music log of the .DPL kind.</summary>
        PlayoutOneMusicLog
        ''' <summary>Traffic (advert) log (.TPL, fixed-width, pipe or tab separated lines).</summary>
        AdvertLog
        ''' <summary>Lines of ItemType= settings, which are not loaded.</summary>
        LegacySerialLog
        ''' <summary>XML &lt;log&gt; made of &lt;logSection&gt; elements.</summary>
        XMLMyriadLogSection
        ''' <summary>XML &lt;log&gt; made of &lt;logHour&gt; elements.</summary>
        XMLMyriadLogHours
        ''' <summary>XML &lt;Schedule xmlns="urn:ScheduleSchema.xml"&gt; from an RCS scheduler.</summary>
        XMLRCSLog
    End Enum

    ''' <summary>Which part of a log file to load.</summary>
    Public Enum LoadPeriodEnum
        ''' <summary>Ask the user (all, when silent).</summary>
        Query
        All
        ''' <summary>The hour now.</summary>
        Current
        ''' <summary>The next hour.</summary>
        NextItems
        SpecificHour
        SpecificTime
    End Enum

    Public Sub New()
        _MediaItems = New MediaItems
        _LogItems = New LogItems
    End Sub

    ''' <summary>
    ''' A log file read for a station of the database. With lookupMediaIdViaExternalReference the
    ''' media fields of the file hold external references, looked up in the database.
    ''' </summary>
    Public Sub New(database As MyriadDatabase, stationId As Integer, lookupMediaIdViaExternalReference As Boolean, Optional progress As ProgressClass = Nothing)
        Me.New()
        _MyriadDatabase = database
        _StationId = stationId
        _LookupMediaIdViaExternalReference = lookupMediaIdViaExternalReference
        _progress = progress
        If database IsNot Nothing Then _MediaRanges = database.Media.ReadMediaRanges()
    End Sub

    ''' <summary>Turns a load period into the one hour to load, or All.</summary>
    Private Shared Function ResolveLoadPeriod(ByRef currentOrNext As LoadPeriodEnum, ByRef specificHour As TimeSpan) As LoadPeriodEnum
        Select Case currentOrNext
            Case LoadPeriodEnum.Current
                specificHour = New TimeSpan(Now.Hour, 0, 0)
                currentOrNext = LoadPeriodEnum.SpecificHour
            Case LoadPeriodEnum.NextItems
                specificHour = New TimeSpan((Now.Hour + 1) Mod 24, 0, 0)
                currentOrNext = LoadPeriodEnum.SpecificHour
            Case LoadPeriodEnum.SpecificHour, LoadPeriodEnum.SpecificTime
                currentOrNext = If(specificHour < TimeSpan.Zero, LoadPeriodEnum.All, LoadPeriodEnum.SpecificHour)
            Case Else
                currentOrNext = LoadPeriodEnum.All
        End Select
        Return currentOrNext
    End Function

    ''' <summary>Asks whether to load only the current hour; Nothing when the user cancels.</summary>
    Private Shared Function AskLoadPeriod(fileKind As String) As LoadPeriodEnum?
        Select Case MessageBox.Show($"The Log file is {fileKind}, do you want to load only the 'current' hour?", ___BRGeneral.GetApplicationTitle, MessageBoxButton.YesNoCancel, MessageBoxImage.Question)
            Case MessageBoxResult.Yes
                Return LoadPeriodEnum.Current
            Case MessageBoxResult.No
                Return LoadPeriodEnum.All
            Case Else
                Return Nothing
        End Select
    End Function

    Private Shared Function GetValue(element As XElement, ParamArray names As String()) As String
        For Each name In names
            Dim attribute = element.Attributes.FirstOrDefault(Function(a) String.Equals(a.Name.LocalName, name, StringComparison.OrdinalIgnoreCase))
            If attribute IsNot Nothing Then Return attribute.Value.Trim
            Dim child = element.Elements.FirstOrDefault(Function(e) String.Equals(e.Name.LocalName, name, StringComparison.OrdinalIgnoreCase))
            If child IsNot Nothing Then Return child.Value.Trim
        Next
        Return ""
    End Function

    Private Shared Function ParseTime(text As String) As TimeSpan?
        Dim result As TimeSpan
        If String.IsNullOrWhiteSpace(text) Then Return Nothing
        If TimeSpan.TryParse(text, CultureInfo.InvariantCulture, result) Then Return result
        Dim dateResult As Date
        If Date.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.None, dateResult) Then Return dateResult.TimeOfDay
        Dim seconds As Double
        If Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, seconds) Then Return TimeSpan.FromSeconds(seconds)
        Return Nothing
    End Function

    ''' <summary>The media id of a file's media field: looked up as an external reference, or read as a number.</summary>
    Private Async Function GetMediaIdAsync(mediaField As String, offset As Integer, silentMode As Boolean) As Task(Of Integer)
        Dim mediaId As Integer = 0
        If String.IsNullOrWhiteSpace(mediaField) Then Return 0
        If _LookupMediaIdViaExternalReference AndAlso _MyriadDatabase IsNot Nothing Then
            mediaId = Await _MyriadDatabase.Media.FindMediaIdByExternalReferenceAsync(mediaField.Trim, silentMode)
        Else
            Integer.TryParse(mediaField.Trim, mediaId)
        End If
        If mediaId > 0 AndAlso offset <> 0 Then mediaId += offset
        Return mediaId
    End Function

    ''' <summary>A media item of the log file, from the station's log when there is a database.</summary>
    Private Function NewMediaLogItem(mediaId As Integer, itemType As MyriadItemTypes, silentMode As Boolean) As LogItem
        Dim newItem As LogItem = Nothing
        If _MyriadDatabase IsNot Nothing AndAlso mediaId > 0 Then
            Dim playoutLog As MyriadLog = _MyriadDatabase.GetSharedPlayoutLog(_StationId, silentMode)
            newItem = playoutLog?.GetNewLogItemFromMediaId(mediaId)
        End If
        If newItem Is Nothing Then newItem = New LogItem With {.ItemType = itemType, .MediaId = mediaId}
        Return newItem
    End Function

#Region "XML <log>"

    ''' <summary>
    ''' Loads an XML log: &lt;log date="yyyy-MM-dd"&gt; holding &lt;logHour time="HH:mm"&gt; (or
    ''' &lt;logSection start="yyyy-MM-ddTHH:mm:ss"&gt;) elements, each with a title, reference and
    ''' mode ("AutoFade" or "LiveAssist") and its &lt;item&gt; elements: type (a MyriadItemTypes
    ''' name, Audio when missing), mediaId, title, artist, length, chain ("Auto", "Stop" or
    ''' "Sweep"), schedulerReference and notes. A specificHour of 0 or more loads only that hour.
    ''' </summary>
    Private Async Function LoadLogXMLAsync(logDocument As XDocument, fileName As String, specificHour As TimeSpan, silentMode As Boolean) As Task(Of Boolean)
        If logDocument?.Root Is Nothing Then Return False
        Dim logDate As Date = Date.Today
        Dim dateText = GetValue(logDocument.Root, "date")
        If dateText > "" AndAlso Not Date.TryParse(dateText, CultureInfo.InvariantCulture, DateTimeStyles.None, logDate) Then logDate = Date.Today
        logDate = logDate.Date

        Dim sections = logDocument.Root.Descendants.Where(Function(e) {"loghour", "logsection"}.Contains(e.Name.LocalName.ToLowerInvariant)).ToList
        Dim loaded As New List(Of LogItem)
        For index = 0 To sections.Count - 1
            RaiseEvent ProgressEvent(CInt(100 * index / sections.Count))
            Dim section = sections(index)
            Dim hourStartLocal As Date
            Dim startText = GetValue(section, "start")
            If startText = "" OrElse Not Date.TryParse(startText, CultureInfo.InvariantCulture, DateTimeStyles.None, hourStartLocal) Then
                hourStartLocal = logDate + If(ParseTime(GetValue(section, "time", "hour")), TimeSpan.Zero)
            End If
            If _UseUTCForLogItemTimes Then hourStartLocal = DateTime.SpecifyKind(hourStartLocal, DateTimeKind.Utc).ToLocalTime
            If specificHour >= TimeSpan.Zero AndAlso hourStartLocal.TimeOfDay <> specificHour Then Continue For

            Dim hourStart As New ILog.HourStartItem With {.SequenceBase = LogItemSequence.GetSequenceBaseFromUtcDateTime(hourStartLocal.ToUniversalTime()), .HourStartDateTimeUtc = hourStartLocal.ToUniversalTime()}
            hourStart.ShowTitle = GetValue(section, "title")
            hourStart.ShowReference = GetValue(section, "reference")
            hourStart.HourMode = If(GetValue(section, "mode").StartsWith("L", StringComparison.OrdinalIgnoreCase), QaeModeEnum.LiveAssist, QaeModeEnum.AutoFade)
            Dim hourItem = hourStart.GetAsLogItem
            hourItem.ItemFlags = hourItem.ItemFlags Or LogItemFlagsEnum.HourScheduled
            loaded.Add(hourItem)

            For Each element In section.Elements.Where(Function(e) String.Equals(e.Name.LocalName, "item", StringComparison.OrdinalIgnoreCase))
                Dim itemType As MyriadItemTypes = MyriadItemTypes.Audio
                [Enum].TryParse(GetValue(element, "type"), True, itemType)
                Dim mediaId = Await GetMediaIdAsync(GetValue(element, "mediaId"), _MainLogAllItemsMediaOffset, silentMode)
                Dim newItem = NewMediaLogItem(mediaId, itemType, silentMode)
                With newItem
                    .SequenceBase = hourStart.SequenceBase
                    .EstimatedStartDateTimeUtc = .SequenceBaseDateTimeUtc
                    .ItemStatus = If(mediaId > 0 OrElse Not MediaEngCoreShared.IsMyriadTypeMediaItem(.ItemType), LogItemStatusEnum.Good, LogItemStatusEnum.Bad)
                    If _LookupMediaIdViaExternalReference Then .MediaExternalReference = GetValue(element, "mediaId")
                    Dim title = GetValue(element, "title")
                    If title > "" Then .ItemTitle = title
                    Dim artist = GetValue(element, "artist")
                    If artist > "" Then
                        .Artists.Clear()
                        .AddArtist(0, artist)
                    End If
                    Dim length = ParseTime(GetValue(element, "length"))
                    If length.HasValue Then .ReferenceLength = length.Value
                    Dim chainType As LogItemChainTypeEnum
                    If [Enum].TryParse(GetValue(element, "chain"), True, chainType) Then .ChainType = chainType
                    .ExtSchedulerReference = GetValue(element, "schedulerReference")
                    Dim notes = GetValue(element, "notes")
                    If notes > "" Then .Notes.Insert(0, New ItemNote(notes, NoteType.NotesTypeEnum.General))
                End With
                loaded.Add(newItem)
            Next
        Next
        RaiseEvent ProgressEvent(100)

        For Each item In loaded
            AddLogItem(item, True, True, silentMode)
        Next
        Return loaded.Count > 0
    End Function

#End Region

#Region "RCS XML"

    ''' <summary>
    ''' Loads an RCS schedule (&lt;Schedule xmlns="urn:ScheduleSchema.xml"&gt;): every Event (or
    ''' Element) with a cut or media id becomes an item, timed by its air time on the schedule's
    ''' date, with its title, artist and length.
    ''' </summary>
    Private Function LoadLogRCSXML(logDocument As XDocument, fileName As String, silentMode As Boolean) As Boolean
        If logDocument?.Root Is Nothing Then Return False
        Dim scheduleDate As Date = Date.Today
        Dim dateText = GetValue(logDocument.Root, "Date", "AirDate")
        If dateText > "" AndAlso Not Date.TryParse(dateText, CultureInfo.InvariantCulture, DateTimeStyles.None, scheduleDate) Then scheduleDate = Date.Today

        Dim events = logDocument.Root.Descendants.Where(Function(e) e.Name.LocalName = "Event" OrElse e.Name.LocalName = "Element").ToList
        Dim anyItems As Boolean = False
        For index = 0 To events.Count - 1
            RaiseEvent ProgressEvent(CInt(100 * index / events.Count))
            Dim element = events(index)
            Dim mediaField = GetValue(element, "CutId", "Cut", "MediaId", "Id")
            If mediaField = "" Then Continue For
            Dim mediaId As Integer = 0
            If _LookupMediaIdViaExternalReference AndAlso _MyriadDatabase IsNot Nothing Then
                mediaId = _MyriadDatabase.Media.FindMediaIdByExternalReference(mediaField, silentMode)
            Else
                Integer.TryParse(mediaField, mediaId)
            End If
            If mediaId > 0 AndAlso _MainLogAllItemsMediaOffset <> 0 Then mediaId += _MainLogAllItemsMediaOffset

            Dim newItem = NewMediaLogItem(mediaId, MyriadItemTypes.Audio, silentMode)
            With newItem
                Dim airTime = ParseTime(GetValue(element, "AirTime", "StartTime", "Time"))
                If airTime.HasValue Then
                    Dim startLocal = scheduleDate.Date + airTime.Value
                    .SequenceBase = LogItemSequence.GetSequenceBaseFromUtcDateTime(startLocal.ToUniversalTime())
                    .EstimatedStartDateTimeUtc = startLocal.ToUniversalTime()
                End If
                .ItemStatus = If(mediaId > 0, LogItemStatusEnum.Good, LogItemStatusEnum.Bad)
                If _LookupMediaIdViaExternalReference Then .MediaExternalReference = mediaField
                Dim title = GetValue(element, "Title")
                If title > "" Then .ItemTitle = title
                Dim artist = GetValue(element, "Artist")
                If artist > "" Then
                    .Artists.Clear()
                    .AddArtist(0, artist)
                End If
                Dim length = ParseTime(GetValue(element, "Length", "Duration"))
                If length.HasValue Then .ReferenceLength = length.Value
            End With
            If AddLogItem(newItem, True, True, silentMode) Then anyItems = True
        Next
        RaiseEvent ProgressEvent(100)
        Return anyItems
    End Function

#End Region

#Region "Advert (traffic) log"

    ''' <summary>
    ''' Loads a traffic log, one advert a line in any layout Adverts.GetLogFileItemAsync reads.
    ''' Each advert keeps only its time of day as ReferenceDateTimeUtc (on Date.MinValue), the
    ''' time of the break it belongs to: in the layouts whose times run on through a break, a line
    ''' starting where the previous one ends belongs to the previous line's break.
    ''' </summary>
    Private Async Function LoadAdvertLogAsync(fileName As String, silentMode As Boolean, currentOrNext As LoadPeriodEnum, specificHour As TimeSpan) As Task(Of Boolean)
        If currentOrNext = LoadPeriodEnum.Query AndAlso specificHour < TimeSpan.Zero AndAlso Not silentMode Then
            Dim asked = AskLoadPeriod("an Advert Log file")
            If Not asked.HasValue Then Return False
            currentOrNext = asked.Value
        End If
        ResolveLoadPeriod(currentOrNext, specificHour)

        Try
            Dim lines = File.ReadAllLines(fileName, System.Text.Encoding.Default)
            Dim breakTime As TimeSpan = TimeSpan.MinValue
            Dim previousEnd As TimeSpan = TimeSpan.MinValue
            Dim anyItems As Boolean = False
            For index = 0 To lines.Length - 1
                RaiseEvent ProgressEvent(CInt(100 * index / lines.Length))
                Dim line = lines(index)
                If String.IsNullOrWhiteSpace(line) OrElse line.StartsWith("#") Then Continue For
                Dim advert = Await Adverts.GetLogFileItemAsync(line, _MyriadDatabase, _LookupMediaIdViaExternalReference AndAlso _MyriadDatabase IsNot Nothing)
                If advert.ReferenceTime < TimeSpan.Zero Then Continue For

                If Not (advert.IsReferenceTimeCumulative AndAlso advert.ReferenceTime = previousEnd) Then breakTime = advert.ReferenceTime
                previousEnd = advert.ReferenceTime + advert.ReferenceLength
                If currentOrNext = LoadPeriodEnum.SpecificHour AndAlso breakTime.Hours <> specificHour.Hours Then Continue For

                Dim mediaId = advert.MediaId
                If mediaId > 0 AndAlso _AdvertLogAllItemsMediaOffset <> 0 Then mediaId += _AdvertLogAllItemsMediaOffset
                Dim newItem = NewMediaLogItem(mediaId, MyriadItemTypes.Advert, silentMode)
                With newItem
                    .ItemType = MyriadItemTypes.Advert
                    .ReferenceDateTimeUtc = Date.MinValue + breakTime
                    .ReferenceLength = advert.ReferenceLength
                    .ItemStatus = If(mediaId > 0, LogItemStatusEnum.Good, LogItemStatusEnum.Bad)
                    If advert.MediaExternalReference > "" Then .MediaExternalReference = advert.MediaExternalReference
                    If advert.AdvertTitle > "" Then .ItemTitle = advert.AdvertTitle
                    If advert.AdvertSubTitle > "" Then .ForceItemSubTitle = advert.AdvertSubTitle
                    .ExtSchedulerReference = advert.SchedulerReference
                    If advert.Notes > "" Then .Notes.Insert(0, New ItemNote(advert.Notes, NoteType.NotesTypeEnum.General))
                End With
                If AddLogItem(newItem, False, False, silentMode) Then anyItems = True
            Next
            RaiseEvent ProgressEvent(100)
            Return anyItems
        Catch ex As Exception
            ___BRDebug.ReportError($"reading the advert log file '{fileName}'", ex, silentMode)
            Return False
        End Try
    End Function

    Partial Public Class Adverts

        ' The automatic layout every other traffic line is converted to (1-based columns):
        ' 1-2 transmission chain, 3-10 time (hh:mm:ss), 13-20 media id, 21-50 description,
        ' 51-60 length in seconds, 61-75 scheduler reference, 76 on notes.
        Private Const AUTOMATIC_LAYOUT_WIDTH As Integer = 75

        ''' <summary>
        ''' Converts a line of the "hh:mm:ss mediaId description" kind to the automatic layout; a
        ''' line already in that layout, or in none known, is returned as it is.
        ''' </summary>
        Public Shared Function ConvertLineToNewFormat(logFileLine As String) As String
            If logFileLine Is Nothing Then Return ""
            If Mid(logFileLine, 3, 8) Like "##:##:##" Then Return logFileLine
            If Not logFileLine Like "##:##:## *" Then Return logFileLine
            Dim parts = logFileLine.Substring(9).Trim.Split({" "c}, 2, StringSplitOptions.RemoveEmptyEntries)
            If parts.Length = 0 Then Return logFileLine
            Return "  " & logFileLine.Substring(0, 8) & "  " & parts(0).PadRight(8).Substring(0, 8) & If(parts.Length > 1, parts(1), "").PadRight(30).Substring(0, 30)
        End Function

        Public Shared Function GetTXChainCodeFromLine(logFileLine As String) As String
            Return Mid(logFileLine, 1, 2).Trim
        End Function

        Public Shared Function GetReferenceTimeFromLine(logFileLine As String) As TimeSpan
            Dim result As TimeSpan
            If TimeSpan.TryParseExact(Mid(logFileLine, 3, 8), "hh\:mm\:ss", CultureInfo.InvariantCulture, result) Then Return result
            Return TimeSpan.FromSeconds(-1)
        End Function

        Public Shared Function GetMediaIdStringFromLine(logFileLine As String) As String
            Return Mid(logFileLine, 13, 8).Trim
        End Function

        Public Shared Function GetDescriptionFromLine(logFileLine As String) As String
            Return Mid(logFileLine, 21, 30).Trim
        End Function

        Public Shared Function GetLengthFromLine(logFileLine As String) As TimeSpan
            Return TimeSpan.FromSeconds(Val(Mid(logFileLine, 51, 10)))
        End Function

        Public Shared Function GetSchedulerReferenceFromLine(logFileLine As String) As String
            Return Mid(logFileLine, 61, 15).Trim
        End Function

        Public Shared Function GetNotesFromLine(logFileLine As String) As String
            Return If(logFileLine.Length > AUTOMATIC_LAYOUT_WIDTH, logFileLine.Substring(AUTOMATIC_LAYOUT_WIDTH).Trim, "")
        End Function

    End Class

#End Region

#Region "Main log (.MML)"

    ''' <summary>
    ''' One line of a main log: LineType|MediaOrReference|ChainTypeOrMode|Information1|Information2|SchedulerReference|Notes.
    ''' A "+" line starts an hour (MediaOrReference "HH:mm", mode "A" auto or "L" live assist,
    ''' Information1 the programme reference and Information2 its title); "A" is an audio item,
    ''' "B" a break, "S" a split and "C" a command. An item's ChainTypeOrMode is "A" (auto), "S"
    ''' (stop) or "W" (sweep), with "N" after it when it may not be dropped.
    ''' </summary>
    Public Class MyriadMainLogEntry
        <CsvHelper.Configuration.Attributes.Index(0)> Public Property LineType As String
        <CsvHelper.Configuration.Attributes.Index(1)> Public Property MediaOrReference As String
        <CsvHelper.Configuration.Attributes.Index(2)> Public Property ChainTypeOrMode As String
        <CsvHelper.Configuration.Attributes.Index(3)> Public Property Information1 As String
        <CsvHelper.Configuration.Attributes.Index(4)> Public Property Information2 As String
        <CsvHelper.Configuration.Attributes.Index(5)> Public Property SchedulerReference As String
        <CsvHelper.Configuration.Attributes.Index(6)> Public Property Notes As String

        Public Function GetMyriadItemType() As MyriadItemTypes?
            Select Case If(LineType, "").Trim.ToUpperInvariant
                Case "A"
                    Return MyriadItemTypes.Audio
                Case "B"
                    Return MyriadItemTypes.MaroonFlash
                Case "S"
                    Return MyriadItemTypes.YellowFlash
                Case "C"
                    Return MyriadItemTypes.Command
                Case Else
                    Return Nothing
            End Select
        End Function

        Public Function GetTypeModeAsChainType() As LogItemChainTypeEnum?
            Select Case Left(If(ChainTypeOrMode, "").Trim.ToUpperInvariant, 1)
                Case "A"
                    Return LogItemChainTypeEnum.Auto
                Case "S"
                    Return LogItemChainTypeEnum.Stop
                Case "W"
                    Return LogItemChainTypeEnum.Sweep
                Case Else
                    Return Nothing
            End Select
        End Function

        Public Function GetIsNotDroppable() As Boolean
            Return If(ChainTypeOrMode, "").Trim.Length > 1 AndAlso ChainTypeOrMode.Trim.Substring(1).ToUpperInvariant.IndexOf("N"c) >= 0
        End Function
    End Class

#End Region

End Class
