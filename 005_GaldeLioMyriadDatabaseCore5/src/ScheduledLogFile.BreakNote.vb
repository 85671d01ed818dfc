' Turns one scheduled music-log line whose payload starts with a break-note marker into either a
' filled-in LogItem or a change to the hour's mode. The payload starts at column 15 unless the
' line is cropped. Legacy spellings such as "BREAK ", "SPLIT " and "$HOOK" are first rewritten to
' two-character codes, and the first two characters then choose the branch. A line with no known
' marker is read as a fixed-column media entry, and when a database is set its media ID is
' resolved through the media ranges. After any branch, column 80 can set the chain type and the
' not-droppable flag unless the item is already a sweep, and the mode is passed by reference so
' mode lines carry into later lines.
Imports System.IO
Imports GaldeLio.Common5
Imports GaldeLio.MyriadDatabaseCore5.DbCoreShared
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadMediaEngineCore5

Imports GaldeLio.Common5.Extensions
Imports CsvHelper
Imports CsvHelper.Configuration
Imports Newtonsoft.Json
Imports System.IO.Compression
Imports HtmlAgilityPack

Partial Public Class ScheduledLogFile

    ''' <summary>
    ''' Processes a scheduled log line that is known to contain a break note, or break note marker, at the left.
    ''' Returns true if the line produces a log item, false if it only changes state (or is a comment).
    ''' </summary>
    ''' <param name="logFileLine">The original schedule line.</param>
    ''' <param name="logItem">The LogItem that was created from the given logFileLine.</param>
    ''' <param name="isCroppedToPayload">True to indicate that the log file has been cropped so that only the actual log item payload is present, meaning the usual columns (such as target time) are not present.</param>
    Private Function MusicLogProcessBreakNote(currentHourLocal As TimeSpan, logFileLine As String, logItem As LogItem, ByRef currentHourMode As QaeModeEnum, isCroppedToPayload As Boolean) As Boolean
        ' A missing item returns False before any parsing, so even mode lines leave
        ' currentHourMode unchanged in that case.
        If logItem Is Nothing Then Return False
        Dim isLogItem As Boolean = False
        With logItem
            'UCase Left 6 of the line 'If special song type
            Dim sLine As String = Mid(logFileLine, If(isCroppedToPayload, 1, 15))
            ' The Mid statement overwrites only the first two characters in place, so "BREAK
            ' 12:30" becomes "$$EAK 12:30" and later branches read only those two characters and
            ' the columns after them.
            If UCase(Left(sLine, 6)) = "BREAK " Then Mid(sLine, 1, 2) = "$$" 'Album break (only the legacy control remote uses these, and possibly at the top of each log)
            If UCase(Left(sLine, 6)) = "$BREAK" Then Mid(sLine, 1, 2) = "$$"
            If UCase(Left(sLine, 6)) = "SPLIT " Then Mid(sLine, 1, 2) = "$P"
            If UCase(Left(sLine, 6)) = "$SPLIT" Then Mid(sLine, 1, 2) = "$P"
            ' Unlike the overwrites above, this replaces the whole word, so "$HOOK5,1" becomes
            ' "$K5,1" and the auto-hook payload still starts at column 3.
            If UCase(Left(sLine, 5)) = "$HOOK" Then sLine = "$K" & Mid(sLine, 6)
            ' These are passed by reference to ParseLine, which sets them; the $T, $W and $S
            ' branches then use x and ci as positions within sLine.
            Dim x As Integer
            Dim ci As Integer
            Dim db As Integer
            'Select case Left 2 of the line and handle each accordingly
            Select Case Left(sLine, 2).ToUpper
                ' The mode defaults to LiveAssist, and only "$AON" (any case) gives AutoFade, so
                ' "$AOFF" or a bare "$A" leaves LiveAssist. No log item is produced.
                Case "$A"   'automation mode
                    currentHourMode = QaeModeEnum.LiveAssist
                    Select Case UCase(Mid(sLine, 3, 2))
                        Case "ON"
                            currentHourMode = QaeModeEnum.AutoFade
                    End Select
                    isLogItem = False
                ' The third character picks the mode: "$LA" gives Automation and "$QR" gives
                ' AutoFade, while a missing or unknown letter stays LiveAssist.
                Case "$Q", "$L"   'audio mode
                    currentHourMode = QaeModeEnum.LiveAssist
                    Select Case UCase(Mid(sLine, 3, 1))
                        Case "L"
                            currentHourMode = QaeModeEnum.LiveAssist
                        Case "A"
                            currentHourMode = QaeModeEnum.Automation
                        Case "R"
                            currentHourMode = QaeModeEnum.AutoFade
                    End Select
                    isLogItem = False
                Case "$C"   'comment line
                    isLogItem = False
                Case "$G"   'goto start line
                    .ItemType = MyriadItemTypes.Goto
                    ' Val reads the leading digits from column 3, so "$G12 Top" stores 12. If
                    ' there is no space, InStr returns 0, Mid starts at 1, and the title includes
                    ' the marker.
                    Dim c As Integer = Val(Mid(sLine, 3))
                    .Information(1) = c 'Mid To Info 1 For value
                    .ItemTitle = Trim(Mid(sLine, InStr(sLine, " ") + 1, 40))
                    .ItemStatus = LogItemStatusEnum.Good
                    isLogItem = True
                Case "$H"   'Hardware Control ($HS, $HC, $HF, $HP) (set, clear, flash, pulse)
                    .ItemType = MyriadItemTypes.LineState
                    Dim setting As HardwareLineStateEnum
                    ' An unknown third letter such as "$HX" leaves setting at the enum's zero
                    ' value.
                    Select Case UCase(Left(sLine, 3))
                        Case "$HS"
                            setting = HardwareLineStateEnum.Set
                        Case "$HC"
                            setting = HardwareLineStateEnum.Clear
                        Case "$HF"
                            setting = HardwareLineStateEnum.Flash
                        Case "$HP"
                            setting = HardwareLineStateEnum.Pulse
                    End Select
                    Dim line As Integer = Val(Mid(sLine, 4))
                    .Information(1) = line
                    .Information(2) = CSng(setting.ToInvariantString)
                    .ItemTitle = Trim(Mid(sLine, InStr(sLine, " ") + 1, 40)) 'Bottom 10 Of Break Text
                    .ItemStatus = LogItemStatusEnum.Good
                    isLogItem = True
                Case "$I"   'instant hookup
                    isLogItem = False
                Case "$K"   'auto hook
                    ' The payload is "count,mode[,start,separator,end,alternate,hours]". An empty
                    ' payload leaves NumberItems at 0, and fewer than two parts returns False with
                    ' no item. For example, "$K5,2,100" gives 5 items, mode 2 and StartMediaId
                    ' 100.
                    Dim params As New AutoHookParams
                    With params
                        .NumberItems = 0
                        Dim payload As String = Trim(Mid(sLine, 3))
                        If payload > "" Then
                            Dim parts As String() = payload.Split(","c)
                            If parts.Length < 2 Then
                                Return False
                            End If
                            .NumberItems = Val(parts(0))
                            ' A positive number is used directly as the mode. Otherwise an enum
                            ' name is tried, then the upper-cased names NEXT, RANDOM and
                            ' NEXTREVERSE; anything else keeps the default mode.
                            If Val(parts(1)) > 0 Then
                                .SelectionMode = CInt(Val(parts(1)))
                            Else
                                Dim parsedMode As AutoHookParams.SelectionModeEnum = .SelectionMode
                                If [Enum].TryParse(Of AutoHookParams.SelectionModeEnum)(parts(1), parsedMode) Then
                                    .SelectionMode = parsedMode
                                Else
                                    Select Case parts(1).ToUpper '1=Next, 2=Random, 3=Next-Reverse.
                                        Case "NEXT"
                                            .SelectionMode = AutoHookParams.SelectionModeEnum.Next
                                        Case "RANDOM"
                                            .SelectionMode = AutoHookParams.SelectionModeEnum.Random
                                        Case "NEXTREVERSE"
                                            .SelectionMode = AutoHookParams.SelectionModeEnum.NextReverse
                                    End Select
                                End If
                            End If
                            If parts.Length >= 3 Then .StartMediaId = Val(parts(2))
                            If parts.Length >= 4 Then .SeparatorMediaId = Val(parts(3))
                            If parts.Length >= 5 Then .EndMediaId = Val(parts(4))
                            If parts.Length >= 6 Then .AlternateMediaId = Val(parts(5))
                            ' The hour count is floored at 1, so "0" or a negative value becomes
                            ' 1.
                            If parts.Length >= 7 Then .NumberHours = Math.Max(1, Val(parts(6)))
                        End If
                    End With
                    ' Only a positive count turns the item into an auto-hook, with the parameters
                    ' stored as JSON in InformationString(1). A zero count still returns True
                    ' without setting any item fields in this branch.
                    If params.NumberItems > 0 Then
                        .ItemType = MyriadItemTypes.AutoHook
                        .ItemStatus = LogItemStatusEnum.Good
                        .ItemTitle = "Auto-Hook"
                        .InformationString(1) = JsonConvert.SerializeObject(params)
                        .MediaId = 0
                    End If
                    isLogItem = True
                Case "$P"   'set pantry selection
                    .ItemType = MyriadItemTypes.AudioSweeper
                    Dim u As Integer
                    ' The minutes (positions 4-5) and seconds (7-8) of the text after the first
                    ' space are added to the hour. Unlike the other timed branches, this one is
                    ' anchored to Date.MinValue rather than the sequence date, and the length is
                    ' fixed at 120 seconds.
                    Dim songInfoLine As String = ParseLine(sLine, InStr(sLine, " "), " ", u, True, True) 'Top 20 Of Break Text
                    .ReferenceDateTimeUtc = Date.MinValue.Add(currentHourLocal.Add(New TimeSpan(0, Val(Mid(songInfoLine, 4, 2)), Val(Mid(songInfoLine, 7, 2)))))
                    .ItemStatus = LogItemStatusEnum.Good
                    .ReferenceLength = TimeSpan.FromSeconds(120)
                    .ActualLength = TimeSpan.FromSeconds(120)
                    isLogItem = True
                Case "$T", "$W" 'timed song or commercial block
                    .ItemType = MyriadItemTypes.Media
                    Dim songInfoLine As String = Mid(sLine, 3, 50)
                    songInfoLine = ParseLine(songInfoLine, 1, " ", x, True, True) 'Top 20 Of Break Text
                    ' The text after the marker is read as MM:SS at positions 1-2 and 4-5, with
                    ' hundredths at 7-8 when position 6 is not blank. For example, "05:30.50"
                    ' gives 5 minutes 30.5 seconds.
                    Dim referenceTime As New TimeSpan(0, Val(Mid(songInfoLine, 1, 2)), Val(Mid(songInfoLine, 4, 2)))
                    If Trim(Mid(songInfoLine, 6, 1)) <> "" Then
                        referenceTime = referenceTime.Add(TimeSpan.FromSeconds(Val(Mid(songInfoLine, 7, 2)) / 100))
                    End If
                    ' The local date of the sequence base, plus the hour, plus the offset, is
                    ' converted back to UTC. With hour 14:00 and "05:30", the result is 14:05:30
                    ' local on that day.
                    .ReferenceDateTimeUtc = .SequenceBaseDateTimeUtc.ToLocalTime.Date.Add(currentHourLocal.Add(referenceTime)).ToUniversalTime() 'and put reference time at earliest on air
                    If Left(sLine, 2).ToUpper = "$W" Then
                        ' For $W, the token after the time is an end-trigger command: "$IS5" sets
                        ' the line with delay 5 and "$IC" clears it. An unknown command stays
                        ' Clear, with its digits still read as the delay.
                        Dim sCommand As String = ParseLine(sLine, x + 3, " ", x, True, True)
                        Dim sCommandResult As HardwareLineStateEnum = HardwareLineStateEnum.Clear
                        Dim nCommandDelay As Integer = 0
                        Select Case Left(sCommand, 3).ToUpper
                            Case "$IS"
                                sCommandResult = HardwareLineStateEnum.Set
                            Case "$IC"
                                sCommandResult = HardwareLineStateEnum.Clear
                        End Select
                        nCommandDelay = Val(Mid(sCommand, 4))
                        ' The list is created only when absent, so a trigger is appended to any
                        ' list already on the item.
                        If .EndTriggers Is Nothing Then .EndTriggers = New List(Of LogItem.EndTrigger)
                        .EndTriggers.Add(New LogItem.EndTrigger(sCommandResult, nCommandDelay))
                        .ItemTitle = Trim(Mid(sLine, x, 55 - x)) 'Top 20 of break text
                    Else
                        .ItemTitle = Trim(Mid(sLine, InStr(sLine, " ") + 1, 40)) 'Bottom 10 Of Break Text
                    End If
                    .ItemStatus = LogItemStatusEnum.Good
                    isLogItem = True
                Case "$S"   'scan (passive pantry pick)
                    .ItemType = MyriadItemTypes.AudioInterrupt
                    Dim songInfoLine As String = Mid(sLine, 3, 50)
                    ' The time is parsed exactly as in the $T branch, and ci receives the position
                    ' used below for the optional frequency target and the title.
                    songInfoLine = ParseLine(songInfoLine, 1, " ", ci, True, True) 'Top 20 Of Break Text
                    Dim referenceTime As New TimeSpan(0, Val(Mid(songInfoLine, 1, 2)), Val(Mid(songInfoLine, 4, 2)))
                    If Trim(Mid(songInfoLine, 6, 1)) <> "" Then
                        referenceTime = referenceTime.Add(TimeSpan.FromSeconds(Val(Mid(songInfoLine, 7, 2)) / 100))
                    End If
                    .ReferenceDateTimeUtc = .SequenceBaseDateTimeUtc.ToLocalTime.Date.Add(currentHourLocal.Add(referenceTime)).ToUniversalTime() 'and put reference time at earliest on air
                    ' Up to 10 characters after ci are read as a number into Information(1). Text
                    ' that is not a number is ignored by the empty Catch, leaving Information(1)
                    ' as it was.
                    If ci > 0 Then
                        Dim param As String = Mid(sLine, ci + 3, 10)
                        If Not String.IsNullOrWhiteSpace(param) Then
                            Try
                                'FrequencyTarget (only used for Interrupt, and populated on the primary log when manually building)
                                .Information(1) = Convert.ToSingle(param)
                            Catch ex As Exception

                            End Try
                        End If
                        .ItemTitle = Trim(Mid(sLine, ci, 55 - ci)) 'Top 20 Of Break Text
                    Else
                        .ItemTitle = Trim(Mid(sLine, InStr(sLine, " ") + 1, 40)) 'Bottom 10 Of Break Text
                    End If
                    .ItemStatus = LogItemStatusEnum.Good
                    isLogItem = True
                Case "$$"
                    .ItemType = MyriadItemTypes.Break
                    .ItemTitle = ""
                    .ActualLength = TimeSpan.FromSeconds(120)
                    .ReferenceLength = TimeSpan.FromSeconds(120)
                    Dim songInfoLine As String = ParseLine(sLine, InStr(sLine, " "), " ", db, True, True) 'Top 20 Of Break Text
                    ' The time is read from positions 4-5 and 7-8 like $P, but anchored to the
                    ' sequence date like $T. The break gets a 120-second placeholder length and
                    ' Bad status.
                    Dim referenceTime As New TimeSpan(0, Val(Mid(songInfoLine, 4, 2)), Val(Mid(songInfoLine, 7, 2)))
                    .ReferenceDateTimeUtc = .SequenceBaseDateTimeUtc.ToLocalTime.Date.Add(currentHourLocal.Add(referenceTime)).ToUniversalTime() 'and put reference time at earliest on air
                    .ItemStatus = LogItemStatusEnum.Bad
                    isLogItem = True
                Case Else
                    If Not isCroppedToPayload Then
                        ' The media ID comes from columns 64-73, and a nonzero offset is added to
                        ' it, so ID 150 with offset 1000 becomes 1150.
                        Dim mediaLine As String = Trim(Mid$(logFileLine, 64, 10))
                        If mediaLine > "" Then
                            Dim mediaId As Double = Val(mediaLine)
                            If _MainLogAllItemsMediaOffset <> 0 Then mediaId += _MainLogAllItemsMediaOffset
                            .MediaId = mediaId
                            If _MyriadDatabase IsNot Nothing Then
                                ' The range lookup decides the item type and sweeper flag, and a
                                ' MediaItem already on the item is kept.
                                Dim itemInfo As MyriadMedia.ReadItemTypeResult = _MyriadDatabase.Media.ReadItemTypeByMediaId(.MediaId, MyriadMedia.ItemSourceFlags.Ranges, _MediaRanges)
                                If .MediaItem Is Nothing Then .MediaItem = itemInfo.MediaItem
                                .ItemType = itemInfo.ItemType
                                If itemInfo.IsSweeper Then .ChainType = LogItemChainTypeEnum.Sweep
                                ' A type left at Standard becomes Song for a positive ID and a
                                ' passive pick otherwise.
                                If .ItemType = MyriadItemTypes.Standard Then 'Because we have not changed the item type, set the default song entry type
                                    If .MediaId > 0 Then .ItemType = MyriadItemTypes.Song Else .ItemType = MyriadItemTypes.AudioPassivePick
                                End If
                                ' A goto keeps the offset ID in Information(1) as its target and
                                ' clears MediaId.
                                If .ItemType = MyriadItemTypes.Goto Then
                                    .Information(1) = mediaId
                                    .MediaId = 0
                                ElseIf .ItemType = MyriadItemTypes.AudioPassivePick Then 'For backward compatibility, erase the mediaID since media ids are ignored for passive pick (the only thing it uses is the goto media id).
                                    .MediaId = 0
                                End If
                            End If
                        Else
                            ' With a blank media column, columns 70-74 are parsed as the length,
                            ' and a parse failure leaves ActualLength unchanged.
                            .ItemType = MyriadItemTypes.AudioPassivePick
                            Dim songInfoLine As String = Mid(logFileLine, 70, 5)
                            Try
                                .ActualLength = TimeSpan.Parse(songInfoLine)
                            Catch ex As Exception

                            End Try
                        End If
                        .ItemStatus = LogItemStatusEnum.Good
                        .ItemTitle = Trim(Mid(logFileLine, 15, 40)) 'Bottom 10 Of Break Text
                    Else
                        ' A cropped line with no known marker becomes a passive pick whose title
                        ' is the whole line.
                        .ItemType = MyriadItemTypes.AudioPassivePick
                        .ItemTitle = logFileLine
                        .ItemStatus = LogItemStatusEnum.Good
                    End If
                    isLogItem = True
            End Select
            ' This runs after every branch, including mode and comment lines that return False.
            ' Column 80's first non-blank character sets the chain type: @ or A gives Sweep, X, N
            ' or O gives Auto, - Y or P gives Stop, and # F + C also add NotDroppable. Any other
            ' character leaves the chain type unchanged.
            If Not .ChainType = LogItemChainTypeEnum.Sweep Then
                Select Case Left(Trim(Mid(logFileLine, 80, 5)), 1).ToUpper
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
        End With
        ' Mode, comment, instant-hookup and invalid auto-hook lines return False, and every other
        ' branch returns True.
        Return isLogItem
    End Function


End Class
