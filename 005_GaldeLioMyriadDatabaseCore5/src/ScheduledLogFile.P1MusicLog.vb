' Imports a music log text file into the scheduled log, either the whole file or a single hour.
' The day comes from the file name, and a ten-digit name also gives the first hour. Each
' '#HOURSTART n' line then opens an hour-start item n hours after the time from the name, and the
' tab- or semicolon-separated lines that follow become media items or notes. The open hour-start
' item is held in LastHourStartItem; it is closed, with its mode and HourScheduled flag, when the
' next hour starts or the file ends. Media lines are resolved to IDs and built through the
' station's shared playout log, and every item waits in a local LogItems collection until the
' whole file has been read.
Option Strict On

Imports System.Collections.ObjectModel
Imports GaldeLio.Multimedia5.Ffmpeg
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Extensions
Imports GaldeLio.MyriadMediaEngineCore5
Imports System.Globalization
Imports System.IO
Imports System.Windows

Partial Public Class ScheduledLogFile

#Region "Load Music Log File"

    ''' <summary>
    ''' Returns False when the user cancels, when the file name gives no usable date, when a
    ''' ten-digit name's hour is later than the wanted hour in single-hour mode, or when reading
    ''' fails; otherwise it returns True after adding the items. A negative specificHour means no
    ''' hour was chosen, and the Query period then asks the user unless silentMode is set.
    ''' </summary>
    Private Async Function LoadP1MusicLogAsync(filename As String, ByVal silentMode As Boolean, ByVal currentOrNext As LoadPeriodEnum, ByVal specificHour As TimeSpan) As Task(Of Boolean)

        'Determine what time/hour is relevant
        Dim hhmm As Boolean = False

        ' The question is asked only when no hour was given, the caller left the period open and
        ' dialogs are allowed; Cancel stops the load before the file is opened.
        If specificHour < TimeSpan.Zero And currentOrNext = LoadPeriodEnum.Query And Not silentMode Then
            Dim ar As MessageBoxResult = MessageBox.Show("The Log file is a Music Log File, do you want to load only the 'current' hour?", GetApplicationTitle(), MessageBoxButton.YesNoCancel, MessageBoxImage.Question)

            Select Case ar
                Case MessageBoxResult.Cancel
                    Return False
                Case MessageBoxResult.Yes
                    currentOrNext = LoadPeriodEnum.Current
                Case MessageBoxResult.No
                    currentOrNext = LoadPeriodEnum.All
            End Select
        End If


        'Shunt the relevant log items to a new collection and then add them to the log.
        Dim logitems As New LogItems

        'What day is it and what hour is it? We want to start with an hour scheduled marker
        Select Case currentOrNext
            ' Every period is reduced to either SpecificHour or All, so the later checks only need
            ' those two. Current and NextItems pick the top of the present or following local
            ' hour; at 23:40, for example, NextItems gives (23 + 1) Mod 24 = 0, which is 00:00.
            ' SpecificTime keeps the given specificHour and compares it as it stands, and a Query
            ' that was not turned into a choice falls to All.
            Case LoadPeriodEnum.Current
                specificHour = New TimeSpan(Now.Hour, 0, 0)
                currentOrNext = LoadPeriodEnum.SpecificHour
            Case LoadPeriodEnum.NextItems
                specificHour = New TimeSpan((Now.Hour + 1) Mod 24, 0, 0)
                currentOrNext = LoadPeriodEnum.SpecificHour
            Case LoadPeriodEnum.SpecificHour, LoadPeriodEnum.SpecificTime
                currentOrNext = LoadPeriodEnum.SpecificHour
            Case Else
                currentOrNext = LoadPeriodEnum.All
        End Select

        ' Holds the hour-start item most recently added and not yet closed. It is finished when
        ' the next #HOURSTART line arrives or after the last line, and LastHourMode carries the
        ' mode to write then, starting at AutoFade.
        Dim LastHourStartItem As LogItem = Nothing
        Dim LastHourMode As DbCoreShared.QaeModeEnum = DbCoreShared.QaeModeEnum.AutoFade

        ' Show reference and title given to every hour created by this import.
        Dim trafficshowreference As String = "Imported"
        Dim importdatetime As DateTime
        'Parse the filename?
        Dim roughname As String = Path.GetFileNameWithoutExtension(filename)
        Try
            ' TryParseExact needs the whole name to match, so only a name of exactly ten digits
            ' (year, month, day, hour) passes this branch; a longer name fails and the load stops.
            If roughname.Length >= "yyyyMMddHH".Length Then
                'Determine the day from the FILE NAME - yyyyMMddHH
                If Not DateTime.TryParseExact(roughname, "yyyyMMddHH", CultureInfo.InvariantCulture, DateTimeStyles.None, importdatetime) Then
                    If Not silentMode Then MessageBox.Show(String.Format("The date and time could not be determined from the Logfile '{0}'", filename), GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    Return False
                Else

                    ' ToLocalTime treats the parsed time, whose Kind is Unspecified, as UTC, so
                    ' with this setting the name is read as a UTC hour and shifted to local time
                    ' before any comparison.
                    If _UseUTCForLogItemTimes Then importdatetime = importdatetime.ToLocalTime

                    ' When the whole file is loaded, an hour is always opened from the file name.
                    If currentOrNext = LoadPeriodEnum.All Then
                        hhmm = True
                    Else

                        ' Unless the whole file is loaded, an hour start is made from the file
                        ' name only when its hour equals the requested hour. A later hour returns
                        ' False; an earlier one reads on to the #HOURSTART lines.
                        If importdatetime.TimeOfDay = specificHour Then
                            hhmm = True
                        ElseIf importdatetime.TimeOfDay > specificHour Then
                            'we have stepped over the threshold
                            importdatetime = DateTime.MinValue
                            hhmm = False
                            Return False
                        End If
                    End If

                    If hhmm Then
                        Dim hourevent As New ILog.HourStartItem
                        ' Sequence base and hour start are both taken from the UTC form of the
                        ' same time, so they agree.
                        hourevent.SequenceBase = LogItemSequence.GetSequenceBaseFromUtcDateTime(importdatetime.ToUniversalTime())
                        hourevent.HourStartDateTimeUtc = importdatetime.ToUniversalTime()
                        hourevent.ShowReference = trafficshowreference
                        hourevent.ShowTitle = trafficshowreference
                        hourevent.HourMode = DbCoreShared.QaeModeEnum.AutoFade
                        hourevent.HourFlags = hourevent.HourFlags Or LogItemFlagsEnum.HourScheduled

                        ' LogItem is a reference type (it is tested with IsNot Nothing), so the
                        ' closing steps later change this same queued item.
                        LastHourStartItem = hourevent.GetAsLogItem
                        logitems.Add(LastHourStartItem)
                    End If
                End If
            ElseIf roughname.Length >= "yyyyMMdd".Length Then
                If Not DateTime.TryParseExact(roughname, "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, importdatetime) Then
                    If Not silentMode Then
                        MessageBox.Show(String.Format("The date and time could not be determined from the Logfile '{0}'", filename), GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    End If
                    Return False
                End If
            Else
                ' Names shorter than eight characters cannot hold a date.
                If Not silentMode Then MessageBox.Show(String.Format("The date and time could not be determined from the Logfile '{0}'", filename), GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Return False
            End If
        Catch ex As Exception
            If Not silentMode Then MessageBox.Show(String.Format("The date and time could not be determined from the Logfile '{0}'", filename), GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return False
        End Try


        Dim currentshowreference As String = ""
        ' New media items are built by this log from their media IDs; when it is Nothing, every
        ' media line gets a plain fallback item.
        Dim lm As MyriadLog = CType(_MyriadDatabase.GetSharedPlayoutLog(_StationId, silentMode), MyriadLog)

        Try

            Dim arline As String = ""

            Dim readtemplogtime As DateTime

            ' The final True lets a byte-order mark override the system default code page.
            Using sr As New StreamReader(filename, System.Text.Encoding.Default, True)

                ' Lines before any #HOURSTART take their time from the file name.
                readtemplogtime = importdatetime

                Dim lastpc As Integer = 0

                ' Peek returns -1 at the end, so an empty file never enters the loop and the
                ' progress division never sees a zero length.
                Do While sr.Peek() >= 0

                    'Calculate progress
                    Dim tpc As Integer = CInt(100 * (CDbl(sr.BaseStream.Position) / sr.BaseStream.Length))
                    ' Position belongs to the underlying stream, which the reader fills ahead in
                    ' blocks, so the percentage runs ahead of the lines actually handled; the
                    ' event fires only when the whole percent changes.
                    If tpc <> lastpc Then
                        lastpc = tpc
                        RaiseEvent ProgressEvent(tpc)
                    End If

                    ' In whole-file mode, or with no hour set, every line is accepted; in
                    ' single-hour mode hhmm keeps the value from the last hour decision.
                    If specificHour < TimeSpan.Zero Or currentOrNext = LoadPeriodEnum.All Then hhmm = True

                    arline = sr.ReadLine()
                    ' Blank lines are skipped. A line starting with '#HOURSTART ' in any case
                    ' closes the open hour and may open a new one; anything else is an item line.
                    If Not String.IsNullOrWhiteSpace(arline) Then

                        '#HOURSTART 0
                        If arline.StartsWith("#HOURSTART ", StringComparison.InvariantCultureIgnoreCase) Then

                            '{0}	{1}	{2}	{3}	{4}	{5}	{6}	{7}
                            '#VERSION
                            '{0}	{1}	  {2}	  {3}  {4}	    {5}	   {6}	   {7}
                            'Datetimeutc Promos Id		 Source		Type    	Title	    Audio	Menucode calentry

                            If LastHourStartItem IsNot Nothing Then
                                ' The previous hour is closed before the new one is judged, even
                                ' when the new one is skipped or ends the loop.
                                With LastHourStartItem
                                    'Information
                                    ' 0 - Non-Plist Information
                                    ' 1 - HourMode
                                    ' 2 - Milliseconds Drift
                                    ' 3 - Interruption AutoFade
                                    ' 4 - Total Duration All Items After this Hour UpTo Next Hour
                                    ' 5 - Exhibited Duration
                                    .Information(LogItem.InfoKeyEnum.QAELogMode) = CInt(LastHourMode)
                                    .ItemFlags = .ItemFlags Or LogItemFlagsEnum.HourScheduled
                                End With
                                LastHourStartItem = Nothing
                            End If

                            ' This resets to DateTime.MinValue first, so when the number after the
                            ' tag does not parse, the hour time is MinValue rather than the
                            ' previous hour.
                            readtemplogtime = Nothing
                            currentshowreference = ""

                            Dim id As Integer = -1
                            If Integer.TryParse(arline.Substring("#HOURSTART ".Length), id) Then
                                ' The number is an hour offset from the file's date. With an
                                ' eight-digit name (midnight), '#HOURSTART 14' gives 14:00 of that
                                ' day, and 24 or more rolls into following days.
                                readtemplogtime = importdatetime.AddHours(id)
                            End If

                            currentshowreference = "Imported"

                            ' With UTC times on, the computed hour is shifted to local time before
                            ' it is compared with specificHour.
                            If _UseUTCForLogItemTimes Then readtemplogtime = readtemplogtime.ToLocalTime

                            If currentOrNext = LoadPeriodEnum.All Then
                                hhmm = True
                            Else

                                ' Example with specificHour 14:00 and hours 13, 14 and 15 in the
                                ' file: hour 13 leaves hhmm False so its lines are skipped, hour
                                ' 14 sets it True so its lines load, and hour 15 ends the reading.
                                ' The hour just loaded is still closed after the loop.
                                If readtemplogtime.TimeOfDay = specificHour Then
                                    hhmm = True
                                ElseIf readtemplogtime.TimeOfDay > specificHour Then
                                    'we have stepped over the threshold
                                    readtemplogtime = Nothing
                                    hhmm = False
                                    Exit Do
                                End If
                            End If

                            If Not hhmm Then Continue Do

                            ' Hours from #HOURSTART lines take the running show reference and
                            ' AutoFade. LastHourMode records that mode so the closing step writes
                            ' it into the item's Information.
                            Dim hourevent As New ILog.HourStartItem
                            hourevent.SequenceBase = LogItemSequence.GetSequenceBaseFromUtcDateTime(readtemplogtime.ToUniversalTime())
                            hourevent.HourStartDateTimeUtc = readtemplogtime.ToUniversalTime()
                            hourevent.ShowReference = currentshowreference
                            hourevent.ShowTitle = currentshowreference
                            hourevent.HourMode = DbCoreShared.QaeModeEnum.AutoFade
                            LastHourMode = hourevent.HourMode

                            LastHourStartItem = hourevent.GetAsLogItem
                            logitems.Add(LastHourStartItem)

                            Continue Do
                        End If

                        ' Item lines belonging to an hour that was not chosen are dropped here.
                        If Not hhmm Then Continue Do

                        Dim ln As List(Of String)

                        ' Tab is tried first as the separator, then semicolon; a line with neither
                        ' becomes one field and is dropped by the count check. Fields read below
                        ' are 0 media reference, 1 chain flag, 5 title or note text, 6 sweep flag
                        ' and 7 item reference.
                        If arline.IndexOf(ControlChars.Tab) >= 0 Then
                            ln = arline.Split(ControlChars.Tab).ToList
                        ElseIf arline.IndexOf(";") >= 0 Then
                            ln = arline.Split(CChar(";")).ToList
                        Else
                            ln = New List(Of String) From {arline}
                        End If

                        If ln.Count < 8 Then Continue Do

                        ' The value stays Nothing when column 1 is neither a boolean word nor 0 or
                        ' -1, so the later If(chaintype, Auto) falls back to Auto. A sweep flag in
                        ' column 6 overrides either value.
                        Dim chaintype As LogItemChainTypeEnum?
                        Select Case ln(1).ToLower
                            Case "true", "-1"
                                chaintype = LogItemChainTypeEnum.Auto
                            Case "false", "0"
                                chaintype = LogItemChainTypeEnum.Stop
                        End Select

                        If ln(6).ToLower = "true" OrElse ln(6).ToLower = "-1" OrElse ln(6).ToLower = "-2" Then chaintype = LogItemChainTypeEnum.Sweep

                        Dim mediaexternalref As String = ln(0)

                        'No media reference, so the line is a merge point, marker, social post or break note
                        If String.IsNullOrWhiteSpace(mediaexternalref) Then
                            Dim noteitem As New LogItem
                            With noteitem
                                .SequenceBase = LogItemSequence.GetSequenceBaseFromUtcDateTime(readtemplogtime.ToUniversalTime())
                                .EstimatedStartDateTimeUtc = .SequenceBaseDateTimeUtc
                                Try
                                    ' Merge and marker texts carry a time after the keyword and
                                    ' one separator character. An eight-character time uses only
                                    ' its minutes and seconds, so '01:12:30' adds 12 min 30 s to
                                    ' the hour, the same as a five-character '12:30'. Other
                                    ' lengths keep the whole text as a titled item, while an empty
                                    ' or unparsable time leaves the item as constructed yet still
                                    ' adds it. If nothing follows the keyword, Substring throws,
                                    ' the empty Catch swallows it, and the line is not added.
                                    If ln(5).StartsWith("TRAFFICMERGE START", StringComparison.InvariantCultureIgnoreCase) Then
                                        Dim traffictimetext As String = ln(5).Substring("TRAFFICMERGE START".Length + 1).Trim()
                                        If traffictimetext > "" Then
                                            Dim traffictime As TimeSpan
                                            If traffictimetext.Length = 8 Then
                                                If TimeSpan.TryParseExact(traffictimetext, "hh\:mm\:ss", CultureInfo.InvariantCulture, traffictime) Then
                                                    .ItemType = MyriadItemTypes.Traffic
                                                    .ItemStatus = LogItemStatusEnum.Bad
                                                    .ReferenceDateTimeUtc = .SequenceBaseDateTimeUtc.Add(New TimeSpan(0, 0, traffictime.Minutes, traffictime.Seconds, traffictime.Milliseconds))
                                                End If
                                            ElseIf traffictimetext.Length = 5 Then
                                                If TimeSpan.TryParseExact(traffictimetext, "mm\:ss", CultureInfo.InvariantCulture, traffictime) Then
                                                    .ItemType = MyriadItemTypes.Traffic
                                                    .ItemStatus = LogItemStatusEnum.Bad
                                                    .ReferenceDateTimeUtc = .SequenceBaseDateTimeUtc.Add(traffictime)
                                                End If
                                            Else
                                                .ItemType = MyriadItemTypes.UnknownOrNoItem
                                                .ItemTitle = ln(5)
                                                .ItemStatus = LogItemStatusEnum.Good
                                            End If
                                        End If
                                    ElseIf ln(5).StartsWith("TRAFFICMERGE END", StringComparison.InvariantCultureIgnoreCase) Then
                                        ' The end of a merge is dropped; only its start becomes an
                                        ' item.
                                        Continue Do
                                    ElseIf ln(5).StartsWith("NETWORKMERGE START", StringComparison.InvariantCultureIgnoreCase) Then
                                        ' Network merges follow the same rules as traffic merges,
                                        ' with the Network type.
                                        Dim networktimetext As String = ln(5).Substring("NETWORKMERGE START".Length + 1).Trim()
                                        If networktimetext > "" Then
                                            Dim networktime As TimeSpan
                                            If networktimetext.Length = 8 Then
                                                If TimeSpan.TryParseExact(networktimetext, "hh\:mm\:ss", CultureInfo.InvariantCulture, networktime) Then
                                                    .ItemType = MyriadItemTypes.Network
                                                    .ItemStatus = LogItemStatusEnum.Bad
                                                    .ReferenceDateTimeUtc = .SequenceBaseDateTimeUtc.Add(New TimeSpan(0, 0, networktime.Minutes, networktime.Seconds, networktime.Milliseconds))
                                                End If
                                            ElseIf networktimetext.Length = 5 Then
                                                If TimeSpan.TryParseExact(networktimetext, "mm\:ss", CultureInfo.InvariantCulture, networktime) Then
                                                    .ItemType = MyriadItemTypes.Network
                                                    .ItemStatus = LogItemStatusEnum.Bad
                                                    .ReferenceDateTimeUtc = .SequenceBaseDateTimeUtc.Add(networktime)
                                                End If
                                            Else
                                                .ItemType = MyriadItemTypes.UnknownOrNoItem
                                                .ItemTitle = ln(5)
                                                .ItemStatus = LogItemStatusEnum.Good
                                            End If
                                        End If
                                    ElseIf ln(5).StartsWith("NETWORKMERGE END", StringComparison.InvariantCultureIgnoreCase) Then
                                        Continue Do
                                    ElseIf ln(5).StartsWith("SOFTMARKER", StringComparison.InvariantCultureIgnoreCase) OrElse ln(5).StartsWith("HITMARKER", StringComparison.InvariantCultureIgnoreCase) Then
                                        ' Marker lines use the same time rules as merges, but they
                                        ' get Good status and the type named by their keyword.
                                        Dim markertype As MyriadItemTypes = MyriadItemTypes.HitMarker
                                        Dim markertimetext As String
                                        If ln(5).StartsWith("SOFTMARKER", StringComparison.InvariantCultureIgnoreCase) Then
                                            markertype = MyriadItemTypes.SoftMarker
                                            markertimetext = ln(5).Substring("SOFTMARKER".Length + 1).Trim()
                                        Else
                                            markertype = MyriadItemTypes.HitMarker
                                            markertimetext = ln(5).Substring("HITMARKER".Length + 1).Trim()
                                        End If
                                        If markertimetext > "" Then
                                            Dim markertime As TimeSpan
                                            If markertimetext.Length = 8 Then
                                                If TimeSpan.TryParseExact(markertimetext, "hh\:mm\:ss", CultureInfo.InvariantCulture, markertime) Then
                                                    .ItemType = markertype
                                                    .ItemStatus = LogItemStatusEnum.Good
                                                    .ReferenceDateTimeUtc = .SequenceBaseDateTimeUtc.Add(New TimeSpan(0, 0, markertime.Minutes, markertime.Seconds, markertime.Milliseconds))
                                                End If
                                            ElseIf markertimetext.Length = 5 Then
                                                If TimeSpan.TryParseExact(markertimetext, "mm\:ss", CultureInfo.InvariantCulture, markertime) Then
                                                    .ItemType = markertype
                                                    .ItemStatus = LogItemStatusEnum.Good
                                                    .ReferenceDateTimeUtc = .SequenceBaseDateTimeUtc.Add(markertime)
                                                End If
                                            Else
                                                .ItemType = MyriadItemTypes.UnknownOrNoItem
                                                .ItemTitle = ln(5)
                                                .ItemStatus = LogItemStatusEnum.Good
                                            End If
                                        End If
                                    ElseIf ln(5).StartsWith("Social", StringComparison.InvariantCultureIgnoreCase) Then
                                        ' The expected form is 'Social n:text'. The number n
                                        ' before the colon picks the reference code (1, 2 or 3),
                                        ' and the text from parsepos becomes both title and
                                        ' InformationString(1). A missing colon, a colon in first
                                        ' place, another number or a non-positive parsepos drops
                                        ' the line.
                                        Dim socialtext As String = ln(5).Substring("Social".Length + 1).Trim()
                                        If socialtext > "" AndAlso socialtext.IndexOf(":", StringComparison.InvariantCultureIgnoreCase) > 0 Then
                                            Dim parsepos As Integer
                                            Dim socialtype As Double = Val(ModGeneral.ParseLine(socialtext, 0, ":", parsepos, True, True))
                                            Select Case socialtype
                                                Case 1
                                                    .ItemReference = "face"
                                                Case 2
                                                    .ItemReference = "twit"
                                                Case 3
                                                    .ItemReference = "twitface"
                                                Case Else
                                                    Continue Do
                                            End Select
                                            If parsepos <= 0 Then Continue Do
                                            .ItemType = MyriadItemTypes.Social
                                            .ItemStatus = LogItemStatusEnum.Good
                                            .ItemTitle = socialtext.Substring(parsepos)
                                            .InformationString(1) = socialtext.Substring(parsepos)
                                        Else
                                            Continue Do
                                        End If
                                    Else
                                        ' Any other text goes to MusicLogProcessBreakNote with the
                                        ' hour's time of day and mode, and a False result drops
                                        ' the line.
                                        If Not MusicLogProcessBreakNote(readtemplogtime.TimeOfDay, ln(5), noteitem, LastHourMode, True) Then Continue Do
                                    End If

                                    logitems.Add(noteitem)
                                Catch ex As Exception
                                End Try
                                ' This runs even when the Catch swallowed an exception; a note's
                                ' chain type comes only from columns 1 and 6.
                                .ChainType = If(chaintype, LogItemChainTypeEnum.Auto)
                            End With
                            Continue Do
                        End If

                        Dim foundmediaId As Integer = 0
                        Dim foundexternalref As String = ""
                        Dim foundItemType As MyriadItemTypes = MyriadItemTypes.Unknown
                        Dim forcestatus As LogItemStatusEnum = LogItemStatusEnum.Good

                        ' The media ID comes either from looking up column 0 as an external
                        ' reference or from reading column 0 as a numeric ID, and a non-numeric
                        ' value leaves 0. Only the lookup path keeps the text as
                        ' MediaExternalReference.
                        If Not _MyriadDatabase Is Nothing Then
                            If _LookupMediaIdViaExternalReference Then
                                foundmediaId = Await _MyriadDatabase.Media.FindMediaIdByExternalReferenceAsync(mediaexternalref, True) 'ID in external system
                                foundexternalref = mediaexternalref
                            Else
                                Integer.TryParse(mediaexternalref, foundmediaId)
                            End If
                        Else
                            Integer.TryParse(mediaexternalref, foundmediaId)
                        End If

                        ' The offset moves positive IDs into another range: ID 500 with offset
                        ' 10000 becomes 10500, while 0 (not found) is left as it is.
                        If foundmediaId > 0 And _MainLogAllItemsMediaOffset <> 0 Then foundmediaId += _MainLogAllItemsMediaOffset

                        ' An ID the database does not accept keeps the item but marks it
                        ' PendingMedia alongside Good.
                        If Not _MyriadDatabase.IsMediaIdValid(foundmediaId) Then forcestatus = forcestatus Or LogItemStatusEnum.PendingMedia

                        Dim toadd As LogItem = Nothing
                        If Not _MyriadDatabase Is Nothing Then
                            ' When the log builds the item, its own chain type replaces the one
                            ' read from the line, including a sweep flag.
                            If Not lm Is Nothing Then toadd = lm.GetNewLogItemFromMediaId(foundmediaId)
                            If Not toadd Is Nothing Then chaintype = toadd.ChainType 'copy the chaintype
                        End If

                        ' Without a log item, the line becomes a plain Music item titled with the
                        ' raw reference; its Bad status is replaced by forcestatus just below.
                        If toadd Is Nothing Then
                            toadd = New LogItem With {
                                .ItemStatus = LogItemStatusEnum.Bad,
                                .ItemTitle = mediaexternalref
                            }
                            If foundItemType = MyriadItemTypes.Unknown Then foundItemType = MyriadItemTypes.Music
                        End If

                        'Set the main item info but it can be overidden
                        With toadd
                            ' These values override whatever the log item carried: timing comes
                            ' from the current hour, status from the ID check, and the chain type
                            ' as chosen above.
                            .SequenceBase = LogItemSequence.GetSequenceBaseFromUtcDateTime(readtemplogtime.ToUniversalTime())
                            .EstimatedStartDateTimeUtc = .SequenceBaseDateTimeUtc
                            .MediaExternalReference = foundexternalref
                            .ItemStatus = forcestatus
                            .ChainType = If(chaintype, LogItemChainTypeEnum.Auto)

                            ' Fallback items are forced to Music, and log-built items keep their
                            ' type unless it is Unknown.
                            If foundItemType <> MyriadItemTypes.Unknown Then
                                .ItemType = foundItemType
                            Else
                                If .ItemType = MyriadItemTypes.Unknown Then .ItemType = MyriadItemTypes.Music
                            End If

                            ' Items typed UnknownOrNoItem get no media ID.
                            If Not .ItemType = MyriadItemTypes.UnknownOrNoItem Then .MediaId = foundmediaId

                            .ItemReference = ln(7)
                        End With

                        logitems.Add(toadd)

                    End If

                Loop

                sr.Close()

                ' Closes the last open hour, whether the file ended or the loop stopped at a later
                ' hour.
                If Not LastHourStartItem Is Nothing Then
                    With LastHourStartItem
                        'Information
                        ' 0 - Non-Plist Information
                        ' 1 - HourMode
                        ' 2 - Milliseconds Drift
                        ' 3 - Interruption AutoFade
                        ' 4 - Total Duration All Items After this Hour UpTo Next Hour
                        ' 5 - Exhibited Duration
                        .Information(LogItem.InfoKeyEnum.QAELogMode) = CInt(LastHourMode)
                        .ItemFlags = .ItemFlags Or LogItemFlagsEnum.HourScheduled
                    End With
                    LastHourStartItem = Nothing
                End If

            End Using

        Catch ex As Exception
            ' Any failure while reading or looking up media aborts with False, and nothing has
            ' reached the log yet because items are only added below.
            ReportError(String.Format("reading from the file {0}", filename), ex, silentMode)
            Return False
        End Try


        ' Items are handed over in file order, with hour starts interleaved among their items.
        For x As Integer = 0 To logitems.Count - 1
            AddLogItem(logitems(x), True, True, silentMode)
        Next

        ' True is returned even when no line matched and no item was added.
        Return True

    End Function

#End Region

End Class
