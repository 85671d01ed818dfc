' Imports a pipe-delimited scheduler music log into this scheduled log as hour headers and the
' items that follow them. Records are read one at a time through CsvHelper into MyriadMainLogEntry
' objects. A "+" record opens an hour, and each later record becomes an audio, flash, hook,
' trigger, hardware, mailbox, timed or cart item stamped with that hour's time. The requested
' period is reduced to either every hour or one chosen hour. Hours before the chosen one are
' skipped, and the first later hour ends the read. The Live Assist/AutoFade mode in force when an
' hour closes is written onto that hour's header item, and only after the whole file is parsed are
' the collected items passed one by one to AddLogItem.
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.IO
Imports System.Windows
Imports GaldeLio.Common5
Imports GaldeLio.MyriadDatabaseCore5.DbCoreShared
Imports GaldeLio.MyriadMediaEngineCore5
Imports CsvHelper
Imports CsvHelper.Configuration
Imports IniFile
Imports Newtonsoft.Json

Partial Public Class ScheduledLogFile


    ''' <summary>
    ''' Returns True once the parsed items have been added. Returns False if the user cancels the
    ''' prompt, or if any exception is caught and reported through ReportError. specificHour is only
    ''' used when the period resolves to a single hour. A negative value together with
    ''' LoadPeriodEnum.Query means no hour was chosen, which is what triggers the prompt.
    ''' </summary>
    Private Async Function LoadMyriadMainLogAsync(filename As String, logFileBaseDateTimeLocal As Date, silentMode As Boolean, currentOrNext As LoadPeriodEnum, specificHour As TimeSpan) As Task(Of Boolean)

        ' Same name is passed to EnterMethod2 and to every ExitMethod2 call so the trace entries
        ' pair up.
        Const NAME_OF_THIS_METHOD As String = "LoadMyriadMainLogAsync"
        EnterMethod2(DebugMode.Normal, "", NAME_OF_THIS_METHOD)

        ' The prompt appears only when the caller is interactive, left the period undecided and
        ' supplied no hour.
        If specificHour < TimeSpan.Zero And currentOrNext = LoadPeriodEnum.Query And silentMode = False Then
            ' Yes narrows the load to the hour running now, No loads the whole file, and Cancel
            ' returns before the file is opened.
            Select Case MessageBox.Show("The Log file Is a Music Log File, do you want to load only the 'current' hour?", GetApplicationTitle, MessageBoxButton.YesNoCancel, MessageBoxImage.Question)

                Case MessageBoxResult.Yes
                    currentOrNext = LoadPeriodEnum.Current

                Case MessageBoxResult.No
                    currentOrNext = LoadPeriodEnum.All

                Case MessageBoxResult.Cancel
                    ExitMethod2(DebugMode.Normal, "User cancelled", NAME_OF_THIS_METHOD)
                    Return False

            End Select
        End If

        ' Parsed items are held here and handed to AddLogItem only after reading finishes, so an
        ' exception while reading adds nothing to the log.
        Dim HourlyLogItems As New LogItems

        ' Hour header of the hour currently being loaded, kept so its QAE mode and HourScheduled
        ' flag can be set once the next "+" record or the end of the file shows the hour is
        ' complete.
        Dim currentHourLogItem As LogItem = Nothing
        ' Every period collapses to SpecificHour (with specificHour set to a whole hour) or All.
        ' For example, at 23:40 NextItems gives (23 + 1) Mod 24 = 0, so specificHour becomes
        ' 00:00.
        Select Case currentOrNext
            Case LoadPeriodEnum.Current
                specificHour = New TimeSpan(Now.Hour, 0, 0)
                currentOrNext = LoadPeriodEnum.SpecificHour
            Case LoadPeriodEnum.NextItems
                specificHour = New TimeSpan((Now.Hour + 1) Mod 24, 0, 0)
                currentOrNext = LoadPeriodEnum.SpecificHour
            ' specificHour is kept as passed here and later compared for exact equality with each
            ' hour's time of day.
            Case LoadPeriodEnum.SpecificTime, LoadPeriodEnum.SpecificHour
                currentOrNext = LoadPeriodEnum.SpecificHour
            Case Else
                currentOrNext = LoadPeriodEnum.All
        End Select

        ' Starts as AutoFade, then is set from each hour header and changed by $L/$Q commands;
        ' whatever it holds when an hour closes is stored on that hour's header.
        Dim qaeMode As QaeModeEnum = QaeModeEnum.AutoFade

        ' Hour times are built from the date part of this base value plus the hour number in each
        ' "+" record.
        Dim currentDateTimeLocal As Date = logFileBaseDateTimeLocal
        ' Shared playout log used to build audio items from media ids; when it is Nothing, audio
        ' records fall back to a bare item created below.
        Dim mainPlayoutLog As MyriadLog = _MyriadDatabase.GetSharedPlayoutLog(_StationId, silentMode)

        Try 'With exception handler
            ' The file is decoded with Encoding.Default rather than an encoding named in the file.
            Using LogFileReader As New StreamReader(filename, System.Text.Encoding.Default)

                ' No header row, "|" as the delimiter, and MissingFieldFound set to Nothing so
                ' short records leave their missing fields unset instead of throwing.
                Using CsvParser As New CsvReader(LogFileReader, New CsvConfiguration(CultureInfo.InvariantCulture) With {.HasHeaderRecord = False, .MissingFieldFound = Nothing, .Delimiter = "|"})

                    ' Last percentage raised, so ProgressEvent fires only when the whole-number
                    ' value changes.
                    Dim percentReportIntervalZeroBased As Integer = 0
                    ' True while records belong to an hour that is being loaded; item records
                    ' arriving while it is False are ignored.
                    Dim LoadingHourLiveAssist As Boolean

                    For Each logEntry As MyriadMainLogEntry In CsvParser.GetRecords(Of MyriadMainLogEntry)()

                        ' Percentage of bytes consumed by the underlying stream, which includes
                        ' what the StreamReader has buffered ahead of the parser. Math.Max(1, ...)
                        ' keeps an empty file from dividing by zero. For example, position 5,000
                        ' of 20,000 gives 25.
                        Dim PercentReportInterval As Integer = CInt(100 * (LogFileReader.BaseStream.Position / Math.Max(1, LogFileReader.BaseStream.Length)))

                        If PercentReportInterval <> percentReportIntervalZeroBased Then
                            percentReportIntervalZeroBased = PercentReportInterval
                            RaiseEvent ProgressEvent(PercentReportInterval)
                        End If


                        If logEntry Is Nothing Then Continue For

                        Dim logData As MyriadMainLogEntry = logEntry

                        ' Records with no line type carry nothing to import.
                        If String.IsNullOrWhiteSpace(logData.LineType) Then Continue For

                        ' A "+" record starts an hour; its MediaOrReference holds the start time,
                        ' whose part before the first colon is the hour.
                        If logData.LineType.ToUpper = "+" Then  'top of hour

                            LoadingHourLiveAssist = False

                            ' The previous hour is complete. Its header, already in
                            ' HourlyLogItems, is updated through this reference with the final QAE
                            ' mode and the HourScheduled flag.
                            If currentHourLogItem IsNot Nothing Then  'end of last hour has been reached, save it
                                currentHourLogItem.Information(LogItem.InfoKeyEnum.QAELogMode) = CInt(qaeMode)

                                currentHourLogItem.ItemFlags = currentHourLogItem.ItemFlags Or LogItemFlagsEnum.HourScheduled
                                currentHourLogItem = Nothing

                            End If

                            ' Cleared first, so a header whose hour cannot be parsed leaves the
                            ' Date default value. A header with no time at all skips the hour
                            ' entirely, because LoadingHourLiveAssist was just set False.
                            currentDateTimeLocal = Nothing
                            If String.IsNullOrWhiteSpace(logData.MediaOrReference) Then Continue For

                            ' For example, "14:00" splits to "14", giving the base date plus 14
                            ' hours; minutes are not used.
                            Dim LogTime As String() = logData.MediaOrReference.Split(":"c)
                            Dim hourStartNumber As Integer = -1

                            If Integer.TryParse(LogTime(0), hourStartNumber) Then
                                currentDateTimeLocal = logFileBaseDateTimeLocal.Date.AddHours(hourStartNumber)
                            End If

                            ' With the UTC option the hour is converted with ToLocalTime, so the
                            ' value built above is treated as UTC.
                            If _UseUTCForLogItemTimes Then currentDateTimeLocal = currentDateTimeLocal.ToLocalTime

                            ' All loads every hour and a matching hour is loaded. The first hour
                            ' later than the chosen one ends the loop, relying on hours appearing
                            ' in ascending order. Earlier hours fall through with the flag False.
                            ' For example, with 14:00 chosen, hour 13 is skipped, 14 is loaded and
                            ' 15 stops the read.
                            If currentOrNext = LoadPeriodEnum.All Then
                                LoadingHourLiveAssist = True
                            ElseIf currentDateTimeLocal.TimeOfDay = specificHour Then
                                LoadingHourLiveAssist = True
                            ElseIf currentDateTimeLocal.TimeOfDay > specificHour Then

                                ' Reset before leaving the loop; the last loaded hour is still
                                ' closed after the loop.
                                currentDateTimeLocal = Nothing
                                LoadingHourLiveAssist = False
                                Exit For
                            End If


                            If LoadingHourLiveAssist Then

                                ' Defaults used when the header carries no Information1 or
                                ' Information2; VB string comparison treats Nothing as empty, so
                                ' "> """ is False for missing fields.
                                Dim ProgramReference As String = "Imported"
                                Dim ProgramTitle As String = ""

                                If logData.Information1 > "" Then
                                    ProgramReference = logData.Information1.Trim
                                End If
                                If logData.Information2 > "" Then
                                    ProgramTitle = logData.Information2.Trim
                                End If

                                ' Sequence base and start time both come from the UTC form of the
                                ' hour start, the same value every item of this hour will use.
                                Dim iHourStartItem As New ILog.HourStartItem With {.SequenceBase = LogItemSequence.GetSequenceBaseFromUtcDateTime(currentDateTimeLocal.ToUniversalTime()), .HourStartDateTimeUtc = currentDateTimeLocal.ToUniversalTime()}
                                iHourStartItem.ShowReference = ProgramTitle
                                iHourStartItem.ShowTitle = ProgramReference
                                ' Live Assist unless the first letter of ChainTypeOrMode is "A",
                                ' which selects AutoFade; any other letter also gives Live Assist.
                                iHourStartItem.HourMode = QaeModeEnum.LiveAssist

                                If logEntry.ChainTypeOrMode > "" Then
                                    Select Case logEntry.ChainTypeOrMode.Substring(0, 1).ToUpper

                                        Case "A"
                                            iHourStartItem.HourMode = QaeModeEnum.AutoFade
                                        Case "L"
                                            iHourStartItem.HourMode = QaeModeEnum.LiveAssist
                                        Case Else
                                            iHourStartItem.HourMode = QaeModeEnum.LiveAssist
                                    End Select
                                End If

                                ' The header's mode seeds qaeMode for the hour; $L/$Q commands
                                ' inside the hour can still change it before it is stored.
                                qaeMode = iHourStartItem.HourMode
                                ' The converted header is both listed and kept in
                                ' currentHourLogItem so the same object can be stamped when the
                                ' hour closes.
                                currentHourLogItem = iHourStartItem.GetAsLogItem
                                HourlyLogItems.Add(currentHourLogItem)

                                iHourStartItem = Nothing

                            End If


                        ElseIf LoadingHourLiveAssist Then

                            ' Item records are handled only inside a loaded hour; a record whose
                            ' item type cannot be resolved is dropped.
                            Dim mType As MyriadItemTypes? = logData.GetMyriadItemType
                            If mType Is Nothing Then
                                Continue For
                            End If


                            ' A missing chain type means the record specified none; most branches
                            ' then leave the item's own chain type, while audio falls back to
                            ' Auto.
                            Dim chainType As LogItemChainTypeEnum? = logData.GetTypeModeAsChainType
                            ' Used only to clear IsDroppable; no branch sets it back to True.
                            Dim isNotDroppable As Boolean = logData.GetIsNotDroppable

                            Select Case mType.Value
                                Case MyriadItemTypes.Audio  'For Each audioitem

                                    ' Media id comes from an external-reference lookup when that
                                    ' option is on and a database exists, otherwise from a numeric
                                    ' parse of MediaOrReference; a failed parse leaves 0.
                                    Dim mediaId As Integer = 0
                                    Dim mediaExternalReference As String = ""

                                    If _MyriadDatabase IsNot Nothing Then

                                        If _LookupMediaIdViaExternalReference Then
                                            mediaId = Await _MyriadDatabase.Media.FindMediaIdByExternalReferenceAsync(logData.MediaOrReference, silentMode)
                                            mediaExternalReference = logData.MediaOrReference
                                        Else
                                            Integer.TryParse(logData.MediaOrReference, mediaId)
                                        End If
                                    Else
                                        Integer.TryParse(logData.MediaOrReference, mediaId)
                                    End If

                                    ' Only positive ids are shifted. For example, id 1200 with an
                                    ' offset of 100000 becomes 101200.
                                    If mediaId > 0 And Me._MainLogAllItemsMediaOffset <> 0 Then
                                        mediaId += Me._MainLogAllItemsMediaOffset
                                    End If

                                    ' PendingMedia is added when the final id is not valid in the
                                    ' database.
                                    Dim itemStatus As LogItemStatusEnum = LogItemStatusEnum.Good

                                    If Me._MyriadDatabase.IsMediaIdValid(mediaId) = False Then
                                        itemStatus = itemStatus Or LogItemStatusEnum.PendingMedia
                                    End If

                                    ' A template item from the playout log is preferred; without
                                    ' one, a bare audio item is created carrying the id and any
                                    ' external reference.
                                    Dim newItem As LogItem = Nothing
                                    If _MyriadDatabase IsNot Nothing AndAlso mainPlayoutLog IsNot Nothing Then
                                        newItem = mainPlayoutLog.GetNewLogItemFromMediaId(mediaId)
                                    End If

                                    If newItem Is Nothing Then
                                        newItem = New LogItem With {.ItemStatus = LogItemStatusEnum.Bad, .ItemType = MyriadItemTypes.Audio}
                                        newItem.ItemTitle = CStr(newItem.Reference)
                                        newItem.MediaId = mediaId
                                        newItem.MediaExternalReference = mediaExternalReference

                                    End If
                                    With newItem

                                        ' Every item of an hour gets the same sequence base as its
                                        ' header, and its estimated start equals that base.
                                        .SequenceBase = LogItemSequence.GetSequenceBaseFromUtcDateTime(currentDateTimeLocal.ToUniversalTime())


                                        .EstimatedStartDateTimeUtc = .SequenceBaseDateTimeUtc
                                        ' Whatever status the template or fallback item had is
                                        ' replaced by the status worked out above.
                                        .ItemStatus = itemStatus
                                        If .ItemType = MyriadItemTypes.NullValue Then
                                            .ItemType = MyriadItemTypes.Audio
                                        End If

                                        ' Audio carts keep the media id from their template.
                                        If .ItemType <> MyriadItemTypes.AudioCart Then
                                            .MediaId = mediaId
                                        End If

                                        ' Sweeper media is chained as Sweep when the record asks
                                        ' for Auto or gives no chain type; an explicit other chain
                                        ' type wins.
                                        If .MediaItem IsNot Nothing AndAlso .MediaItem.IsSweeper AndAlso (Not chainType.HasValue OrElse chainType.Value = LogItemChainTypeEnum.Auto) Then
                                            .ChainType = LogItemChainTypeEnum.Sweep
                                        Else
                                            .ChainType = If(chainType, LogItemChainTypeEnum.Auto)
                                        End If
                                        If isNotDroppable Then .IsDroppable = False

                                        ' When either information field is present, the title is
                                        ' taken from Information1, the title id is reset, and the
                                        ' artist list is rebuilt. Information2, if present, is
                                        ' added as a single artist with id 0.
                                        If logEntry.Information1 > "" Or logEntry.Information2 > "" Then

                                            .ItemTitle = logEntry.Information1.Trim
                                            .ItemTitleId = 0

                                            .Artists.Clear()
                                            If logEntry.Information2 > "" Then

                                                .AddArtist(0, logEntry.Information2.Trim)

                                            End If

                                        End If

                                        .ExtSchedulerReference = logEntry.SchedulerReference

                                        ' Notes are URL-decoded and put first in the notes list;
                                        ' for example "Call%20in" becomes "Call in".
                                        If logEntry.Notes > "" Then
                                            Dim eventNote As String = Net.WebUtility.UrlDecode(logEntry.Notes)
                                            .Notes.Insert(0, New ItemNote(eventNote, NoteType.NotesTypeEnum.General))
                                        End If

                                    End With

                                    HourlyLogItems.Add(newItem)

                                ' Flash records take an optional "mm:ss" offset in Information1.
                                ' For example, "12:30" sets the reference time 12 minutes 30
                                ' seconds after the hour start. The status set at creation is not
                                ' changed in this branch.
                                Case MyriadItemTypes.MaroonFlash, MyriadItemTypes.YellowFlash
                                    Dim referenceParameterString As String = If(logData.Information1, "").Trim

                                    Dim newItem As New LogItem With {.SequenceBase = LogItemSequence.GetSequenceBaseFromUtcDateTime(currentDateTimeLocal.ToUniversalTime()), .ItemType = mType.Value, .ItemStatus = LogItemStatusEnum.Bad}
                                    With newItem
                                        .EstimatedStartDateTimeUtc = .SequenceBaseDateTimeUtc
                                        Dim referenceTimeParameter As TimeSpan

                                        If referenceParameterString > "" AndAlso TimeSpan.TryParseExact(referenceParameterString, "mm\:ss", CultureInfo.InvariantCulture, referenceTimeParameter) Then
                                            .ReferenceDateTimeUtc = .SequenceBaseDateTimeUtc.Add(referenceTimeParameter)
                                        End If
                                        .ExtSchedulerReference = logEntry.SchedulerReference

                                        If logEntry.Notes > "" Then
                                            Dim eventNote As String = Net.WebUtility.UrlDecode(logEntry.Notes)
                                            .Notes.Insert(0, New ItemNote(eventNote, NoteType.NotesTypeEnum.General))
                                        End If
                                        If chainType.HasValue Then
                                            .ChainType = chainType.Value
                                        End If
                                        If isNotDroppable Then .IsDroppable = False

                                    End With

                                    HourlyLogItems.Add(newItem)

                                Case MyriadItemTypes.Command
                                    ' Commands are told apart by the prefix of Information1; a
                                    ' command with no text is dropped.
                                    If String.IsNullOrWhiteSpace(logData.Information1) Then Continue For

                                    Dim infoUpper As String = logData.Information1.ToUpper

                                    ' BREAK and SPLIT share one layout: the text after the
                                    ' five-letter word is an "mm:ss" offset. BREAK gives a
                                    ' MaroonFlash left Bad, and SPLIT gives a YellowFlash marked
                                    ' Good. For example, "SPLIT 45:00" sets the reference time 45
                                    ' minutes after the hour start.
                                    If infoUpper.StartsWith("BREAK", StringComparison.InvariantCultureIgnoreCase) OrElse infoUpper.StartsWith("SPLIT", StringComparison.InvariantCultureIgnoreCase) Then
                                        Dim referenceParameterString As String = logData.Information1.Substring(5).Trim

                                        Dim newItem As New LogItem With {.SequenceBase = LogItemSequence.GetSequenceBaseFromUtcDateTime(currentDateTimeLocal.ToUniversalTime()), .ItemType = MyriadItemTypes.MaroonFlash, .ItemStatus = LogItemStatusEnum.Bad}
                                        With newItem
                                            .EstimatedStartDateTimeUtc = .SequenceBaseDateTimeUtc
                                            If infoUpper.StartsWith("SPLIT", StringComparison.InvariantCultureIgnoreCase) Then
                                                .ItemType = MyriadItemTypes.YellowFlash
                                                .ItemStatus = LogItemStatusEnum.Good
                                            End If
                                            Dim referenceTimeParameter As TimeSpan

                                            ' An offset that does not parse leaves the item
                                            ' without a reference time.
                                            If TimeSpan.TryParseExact(referenceParameterString, "mm\:ss", CultureInfo.InvariantCulture, referenceTimeParameter) Then
                                                .ReferenceDateTimeUtc = .SequenceBaseDateTimeUtc.Add(referenceTimeParameter)
                                            End If
                                            .ExtSchedulerReference = logEntry.SchedulerReference

                                            If logEntry.Notes > "" Then
                                                Dim eventNote As String = Net.WebUtility.UrlDecode(logEntry.Notes)
                                                .Notes.Insert(0, New ItemNote(eventNote, NoteType.NotesTypeEnum.General))
                                            End If
                                            If chainType.HasValue Then
                                                .ChainType = chainType.Value
                                            End If
                                            If isNotDroppable Then .IsDroppable = False

                                        End With

                                        HourlyLogItems.Add(newItem)

                                    ElseIf infoUpper.StartsWith("$K", StringComparison.InvariantCultureIgnoreCase) OrElse infoUpper.StartsWith("$HOOK", StringComparison.InvariantCultureIgnoreCase) Then

                                        ' ParseLine is used here only for the position it returns,
                                        ' which marks where the hook parameters begin after the
                                        ' first space-separated token.
                                        Dim positionOfParameters As Integer = 0
                                        ParseLine(logData.Information1, 0, " ", positionOfParameters, stripQuotes:=True, allowSpaceAfterSemiColonRemoval:=True)

                                        ' A hook command without parameters is dropped.
                                        If positionOfParameters <= 0 Then Continue For

                                        Dim autoHookParameters As String = logData.Information1.Substring(positionOfParameters)

                                        If autoHookParameters > "" Then

                                            ' The item keeps its default status unless a positive
                                            ' item count is parsed below.
                                            Dim hookLogItem As New LogItem With {.ItemType = MyriadItemTypes.AutoHook}

                                            With hookLogItem

                                                .SequenceBase = LogItemSequence.GetSequenceBaseFromUtcDateTime(currentDateTimeLocal.ToUniversalTime())


                                                .EstimatedStartDateTimeUtc = .SequenceBaseDateTimeUtc


                                                Dim ahParameters As New AutoHookParams()

                                                With ahParameters
                                                    .NumberItems = 0

                                                    ' Comma-separated fields in order: item count,
                                                    ' selection mode, start, separator, end and
                                                    ' alternate media ids, then hours. For example,
                                                    ' "3,Random,10,11,12,13,2" gives 3 items, Random,
                                                    ' ids 10 to 13 and 2 hours. Fewer than two fields
                                                    ' leaves the count at 0.
                                                    Dim pms() As String = autoHookParameters.Split(","c)

                                                    If pms.Length >= 2 Then

                                                        Long.TryParse(pms(0), .NumberItems)

                                                        Dim parsedSelectionMode As AutoHookParams.SelectionModeEnum = .SelectionMode
                                                        ' Enum.TryParse accepts an enum name or a number; if
                                                        ' it fails, the upper-cased names NEXT, RANDOM and
                                                        ' NEXTREVERSE are tried, and any other text keeps
                                                        ' the default mode.
                                                        If System.Enum.TryParse(Of AutoHookParams.SelectionModeEnum)(pms(1), parsedSelectionMode) Then
                                                            .SelectionMode = parsedSelectionMode
                                                        Else

                                                            Select Case pms(1).ToUpper
                                                                Case "NEXT"
                                                                    .SelectionMode = AutoHookParams.SelectionModeEnum.Next
                                                                Case "RANDOM"
                                                                    .SelectionMode = AutoHookParams.SelectionModeEnum.Random
                                                                Case "NEXTREVERSE"
                                                                    .SelectionMode = AutoHookParams.SelectionModeEnum.NextReverse

                                                            End Select

                                                        End If

                                                        If pms.Length >= 3 Then Integer.TryParse(pms(2), .StartMediaId)
                                                        If pms.Length >= 4 Then Integer.TryParse(pms(3), .SeparatorMediaId)
                                                        If pms.Length >= 5 Then Integer.TryParse(pms(4), .EndMediaId)
                                                        If pms.Length >= 6 Then Integer.TryParse(pms(5), .AlternateMediaId)
                                                        If pms.Length >= 7 Then Integer.TryParse(pms(6), .NumberHours)

                                                        ' Hours default to 1 when missing, unparsed, zero or
                                                        ' negative.
                                                        If ahParameters.NumberHours <= 0 Then ahParameters.NumberHours = 1
                                                    End If


                                                End With

                                                ' Only a hook with a positive item count is marked
                                                ' Good; its parameters are stored as JSON in
                                                ' ExtendedFieldInfo1 for later use.
                                                If ahParameters.NumberItems > 0 Then
                                                    .ItemStatus = LogItemStatusEnum.Good
                                                    .ItemTitle = "Auto-Hook"
                                                    .InformationString(LogItem.InfoKeyEnum.ExtendedFieldInfo1) = JsonConvert.SerializeObject(ahParameters)

                                                    .MediaId = 0
                                                End If

                                                If chainType.HasValue Then
                                                    .ChainType = chainType.Value
                                                End If
                                                If isNotDroppable Then .IsDroppable = False

                                            End With

                                            HourlyLogItems.Add(hookLogItem)


                                        End If

                                    ElseIf infoUpper.StartsWith("$G", StringComparison.InvariantCultureIgnoreCase) Then
                                        If String.IsNullOrWhiteSpace(logData.Information1) Then Continue For

                                        ' $G creates an event-start trigger. The number ParseLine
                                        ' returns is stored in ExtendedFieldInfo1, and a failed
                                        ' parse leaves 0.
                                        Dim newItem As New LogItem With {.ItemType = MyriadItemTypes.EventStartTrigger}
                                        With newItem
                                            .SequenceBase = LogItemSequence.GetSequenceBaseFromUtcDateTime(currentDateTimeLocal.ToUniversalTime())


                                            .EstimatedStartDateTimeUtc = .SequenceBaseDateTimeUtc

                                            If logEntry.Information1.Length >= 2 Then
                                                Dim eventNumber As Integer = 0
                                                Dim stringPosition As Integer = 0
                                                Integer.TryParse(ParseLine(logEntry.Information1, 3, " ", stringPosition, stripQuotes:=True, allowSpaceAfterSemiColonRemoval:=True), eventNumber)
                                                .Information(LogItem.InfoKeyEnum.ExtendedFieldInfo1) = eventNumber

                                                ' The title is the text from the position ParseLine
                                                ' reported, when it reported one.
                                                If stringPosition > 0 Then
                                                    .ItemTitle = logEntry.Information1.Substring(stringPosition).Trim
                                                End If
                                                .ItemStatus = LogItemStatusEnum.Good
                                            Else
                                                .ItemStatus = LogItemStatusEnum.Bad
                                            End If
                                            If chainType.HasValue Then
                                                .ChainType = chainType.Value
                                            End If
                                            If isNotDroppable Then .IsDroppable = False

                                        End With

                                        HourlyLogItems.Add(newItem)

                                    ElseIf infoUpper.StartsWith("$H", StringComparison.InvariantCultureIgnoreCase) Then 'satelllite/hardware event
                                        If String.IsNullOrWhiteSpace(logData.Information1) Then Continue For

                                        ' Hardware events need at least six characters. The third
                                        ' letter selects the state: S Start, C SetState, F Finish,
                                        ' P Pause, and anything else SetState.
                                        If logData.Information1.Length >= 6 Then
                                            Dim newItem As New LogItem With {.ItemType = MyriadItemTypes.SatLineEvent}
                                            With newItem

                                                .SequenceBase = LogItemSequence.GetSequenceBaseFromUtcDateTime(currentDateTimeLocal.ToUniversalTime())


                                                .EstimatedStartDateTimeUtc = .SequenceBaseDateTimeUtc
                                                Dim hwLineState As HardwareLineStateEnum = HardwareLineStateEnum.SetState

                                                Select Case UCase(Left$(logEntry.Information1, 3))
                                                    Case "$HS"
                                                        hwLineState = HardwareLineStateEnum.Start
                                                    Case "$HC"
                                                        hwLineState = HardwareLineStateEnum.SetState
                                                    Case "$HF"
                                                        hwLineState = HardwareLineStateEnum.Finish
                                                    Case "$HP"
                                                        hwLineState = HardwareLineStateEnum.Pause
                                                End Select
                                                Dim hwLineNumber As Integer = 0
                                                ' The line number is parsed from the text starting
                                                ' at the fourth character; Mid$ counts from 1, and a
                                                ' failed parse leaves 0.
                                                Integer.TryParse(Mid$(logEntry.Information1, 4), hwLineNumber)
                                                .Information(LogItem.InfoKeyEnum.ExtendedFieldInfo1) = hwLineNumber
                                                ' The state is stored in ExtendedFieldInfo2 as a
                                                ' Single converted from its invariant string form.
                                                .Information(LogItem.InfoKeyEnum.ExtendedFieldInfo2) = CSng(ToInvariantString(hwLineState))

                                                ' The title is whatever follows the first space.
                                                If InStr(logEntry.Information1, " ") > 0 Then .ItemTitle = Trim$(Mid$(logEntry.Information1, InStr(logEntry.Information1, " ") + 1))
                                                .ItemStatus = LogItemStatusEnum.Good
                                                If chainType.HasValue Then
                                                    .ChainType = chainType.Value
                                                End If
                                                If isNotDroppable Then .IsDroppable = False

                                            End With

                                            HourlyLogItems.Add(newItem)


                                        End If


                                    ElseIf infoUpper.StartsWith("$L", StringComparison.InvariantCultureIgnoreCase) OrElse infoUpper.StartsWith("$Q", StringComparison.InvariantCultureIgnoreCase) Then 'Live Assist
                                        ' $L/$Q changes only the mode to be stored on the current
                                        ' hour's header and creates no item. The third character L
                                        ' gives Live Assist, A or R gives AutoFade, and anything
                                        ' else keeps Live Assist. The last such command in an hour
                                        ' wins.
                                        qaeMode = QaeModeEnum.LiveAssist
                                        If logEntry.Information1 > "" AndAlso logEntry.Information1.Length >= 3 Then
                                            Select Case logEntry.Information1.Substring(2, 1).ToUpper
                                                Case "L"
                                                    qaeMode = QaeModeEnum.LiveAssist
                                                Case "A", "R" 'Auto Fade
                                                    qaeMode = QaeModeEnum.AutoFade
                                            End Select

                                        End If

                                    ElseIf infoUpper.StartsWith("$M", StringComparison.InvariantCultureIgnoreCase) Then 'Mailbox Question
                                        ' Mailbox items are marked Good only with at least three
                                        ' characters. The title is the text after "$M", the full
                                        ' command goes into ExtendedFieldInfo1, and Information2
                                        ' becomes the item reference.
                                        Dim newItem As New LogItem With {.ItemType = MyriadItemTypes.MailboxQuestion}
                                        With newItem

                                            .SequenceBase = LogItemSequence.GetSequenceBaseFromUtcDateTime(currentDateTimeLocal.ToUniversalTime())


                                            .EstimatedStartDateTimeUtc = .SequenceBaseDateTimeUtc


                                            If logEntry.Information1.Length >= 3 Then
                                                .ItemStatus = LogItemStatusEnum.Good
                                                .ItemTitle = logEntry.Information1.Substring(2).Trim
                                                .InformationString(LogItem.InfoKeyEnum.ExtendedFieldInfo1) = logEntry.Information1
                                                .ItemReference = logEntry.Information2
                                            End If
                                            If chainType.HasValue Then
                                                .ChainType = chainType.Value
                                            End If
                                            If isNotDroppable Then .IsDroppable = False

                                        End With

                                        HourlyLogItems.Add(newItem)

                                    ElseIf infoUpper.StartsWith("$R", StringComparison.InvariantCultureIgnoreCase) OrElse infoUpper.StartsWith("$S", StringComparison.InvariantCultureIgnoreCase) OrElse infoUpper.StartsWith("$T", StringComparison.InvariantCultureIgnoreCase) OrElse infoUpper.StartsWith("$W", StringComparison.InvariantCultureIgnoreCase) Then 'Transfer/Timed Event
                                        ' $R, $S, $T and $W need at least seven characters, such
                                        ' as "$T12:30", and the text after the two-character
                                        ' prefix holds the time. The item starts as a Bad
                                        ' GreenFlash and becomes Good only if the time parses.
                                        Dim logInfo As String = If(logData.Information1, "").Trim

                                        If logInfo.Length >= 7 Then

                                            Dim referenceParameterString As String = logInfo.Substring(2)


                                            Dim newItem As New LogItem With {.SequenceBase = LogItemSequence.GetSequenceBaseFromUtcDateTime(currentDateTimeLocal.ToUniversalTime()), .ItemType = MyriadItemTypes.GreenFlash, .ItemStatus = LogItemStatusEnum.Bad}
                                            With newItem
                                                .EstimatedStartDateTimeUtc = .SequenceBaseDateTimeUtc

                                                ' $R makes a CrossFade and $S an AudioSpeedUp; $T
                                                ' and $W stay GreenFlash.
                                                If infoUpper.StartsWith("$R", StringComparison.InvariantCultureIgnoreCase) Then
                                                    .ItemType = MyriadItemTypes.CrossFade

                                                ElseIf infoUpper.StartsWith("$S", StringComparison.InvariantCultureIgnoreCase) Then 'Audio Speed Up

                                                    .ItemType = MyriadItemTypes.AudioSpeedUp

                                                    ' For $S the time is followed by a space and a speed
                                                    ' value. Convert.ToSingle uses the current culture,
                                                    ' and a value that fails to convert is ignored, so
                                                    ' no speed is stored.
                                                    Dim items As String() = referenceParameterString.Split(" "c)

                                                    If items.Count >= 2 Then
                                                        referenceParameterString = items(0)

                                                        Try
                                                            Dim timeSpeedChange As Single = Convert.ToSingle(items(1))
                                                            .Information(LogItem.InfoKeyEnum.ExtendedFieldInfo1) = timeSpeedChange
                                                        Catch ex As Exception

                                                        End Try

                                                    End If

                                                ElseIf infoUpper.StartsWith("$W", StringComparison.InvariantCultureIgnoreCase) Then
                                                    Dim items As String() = referenceParameterString.Split(" "c)

                                                    If items.Count >= 2 Then
                                                        referenceParameterString = items(0)

                                                        Dim iscEnum As HardwareLineStateEnum = HardwareLineStateEnum.SetState
                                                        Dim inputLineNumber As Integer = 0

                                                        Select Case Left$(items(1), 3).ToUpper
                                                            Case "$IS"
                                                                iscEnum = HardwareLineStateEnum.Start
                                                            Case "$IC"
                                                                iscEnum = HardwareLineStateEnum.SetState
                                                        End Select
                                                        inputLineNumber = CInt(Val(Mid$(items(1), 4)))

                                                        ' The end-trigger list is created on first use so
                                                        ' existing triggers are kept.
                                                        If .EndTriggers Is Nothing Then
                                                            .EndTriggers = New List(Of LogItem.EndTrigger)
                                                        End If
                                                        .EndTriggers.Add(New LogItem.EndTrigger(iscEnum, inputLineNumber))

                                                    End If

                                                End If
                                                ' The length picks the format: nine or more
                                                ' characters such as "12:30.250" use mm:ss.fff,
                                                ' eight such as "12:30.25" use mm:ss.ff, and shorter
                                                ' use mm:ss. A time that fails to parse leaves the
                                                ' item Bad with no reference time, with a warning
                                                ' shown only in interactive mode.
                                                If referenceParameterString > "" Then
                                                    Dim referenceTimeParameter As TimeSpan

                                                    If referenceParameterString.Length >= 9 Then
                                                        If TimeSpan.TryParseExact(referenceParameterString, "mm\:ss\.fff", CultureInfo.InvariantCulture, referenceTimeParameter) Then
                                                            .ReferenceDateTimeUtc = .SequenceBaseDateTimeUtc.Add(referenceTimeParameter)
                                                            .ItemStatus = LogItemStatusEnum.Good
                                                        ElseIf silentMode = False Then
                                                            MessageBox.Show($"The Time instruction '{logInfo}' was not a valid time in the format mm:ss.hhh, mm:ss.hh or mm:ss", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
                                                        End If

                                                    ElseIf referenceParameterString.Length >= 8 Then
                                                        If TimeSpan.TryParseExact(referenceParameterString, "mm\:ss\.ff", CultureInfo.InvariantCulture, referenceTimeParameter) Then
                                                            .ReferenceDateTimeUtc = .SequenceBaseDateTimeUtc.Add(referenceTimeParameter)
                                                            .ItemStatus = LogItemStatusEnum.Good
                                                        ElseIf silentMode = False Then
                                                            MessageBox.Show($"The Time instruction '{logInfo}' was not a valid time in the format mm:ss.hhh, mm:ss.hh or mm:ss", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
                                                        End If
                                                    ElseIf TimeSpan.TryParseExact(referenceParameterString, "mm\:ss", CultureInfo.InvariantCulture, referenceTimeParameter) Then
                                                        .ReferenceDateTimeUtc = .SequenceBaseDateTimeUtc.Add(referenceTimeParameter)
                                                        .ItemStatus = LogItemStatusEnum.Good
                                                    ElseIf silentMode = False Then
                                                        MessageBox.Show($"The Time instruction '{logInfo}' was not a valid time in the format mm:ss.hhh, mm:ss.hh or mm:ss", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
                                                    End If
                                                End If
                                                .ExtSchedulerReference = logEntry.SchedulerReference

                                                If logEntry.Notes > "" Then
                                                    Dim eventNote As String = Net.WebUtility.UrlDecode(logEntry.Notes)
                                                    .Notes.Insert(0, New ItemNote(eventNote, NoteType.NotesTypeEnum.General))
                                                End If
                                                If chainType.HasValue Then
                                                    .ChainType = chainType.Value
                                                End If
                                                If isNotDroppable Then .IsDroppable = False

                                            End With

                                            HourlyLogItems.Add(newItem)

                                        End If

                                    Else
                                        ' Any other command text becomes an AudioCart item titled
                                        ' with that text and marked Good.
                                        If logEntry.Information1 > "" Then
                                            Dim newItem As New LogItem With {.ItemType = MyriadItemTypes.AudioCart}

                                            With newItem
                                                .SequenceBase = LogItemSequence.GetSequenceBaseFromUtcDateTime(currentDateTimeLocal.ToUniversalTime())
                                                .EstimatedStartDateTimeUtc = .SequenceBaseDateTimeUtc

                                                .ItemTitle = logEntry.Information1
                                                .ItemStatus = LogItemStatusEnum.Good

                                                If logEntry.Notes > "" Then
                                                    Dim eventNote As String = Net.WebUtility.UrlDecode(logEntry.Notes)
                                                    .Notes.Insert(0, New ItemNote(eventNote, NoteType.NotesTypeEnum.General))
                                                End If
                                                If chainType.HasValue Then
                                                    .ChainType = chainType.Value
                                                End If
                                                If isNotDroppable Then .IsDroppable = False

                                            End With

                                            HourlyLogItems.Add(newItem)
                                        End If

                                    End If


                            End Select

                        End If

                    Next

                    LogFileReader.Close()

                    ' The last loaded hour is never followed by a "+" record, or was left by Exit
                    ' For, so its header is stamped here.
                    If currentHourLogItem IsNot Nothing Then   'add last log item
                        currentHourLogItem.Information(LogItem.InfoKeyEnum.QAELogMode) = CInt(qaeMode)

                        currentHourLogItem.ItemFlags = currentHourLogItem.ItemFlags Or LogItemFlagsEnum.HourScheduled
                        currentHourLogItem = Nothing


                    End If

                End Using
            End Using

            ' Items are added in file order. An exception raised during this loop can leave the
            ' earlier items already added.
            For logIndex As Integer = 0 To HourlyLogItems.Count - 1
                AddLogItem(HourlyLogItems(logIndex), True, True, silentMode)
            Next


            Return True

        Catch ex As Exception

            ' ReportError is given silentMode, and the method then returns False.
            ReportError($"reading the log file '{filename}'", ex, silentMode)

            Return False

        Finally
            ' Runs on every return inside the Try, so each successful or failed load logs its exit
            ' once; the cancel path logs its own exit before the Try.
            ExitMethod2(DebugMode.Normal, "", NAME_OF_THIS_METHOD)

        End Try

    End Function


End Class
