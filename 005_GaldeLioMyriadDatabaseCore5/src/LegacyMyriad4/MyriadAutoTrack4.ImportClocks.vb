' Copies the clocks, their lines and the default clock assignment grid from a Myriad v4/SE SQL
' Server database into the schedule storage of one station. The Clocks table is read twice. The
' first pass reads only the header rows and builds one Clock per lowercase reference, applying any
' clock rules sets, which are cached by name. Clocks whose names are already stored are dropped,
' and the rest are written inside one transaction scope. The second pass turns each line row into
' a LogItem on its clock, and the clocks are written again with their items. Week 1 of the default
' assignment grid is then mapped onto the station's default assignment set, and the scope is
' completed only when every step has succeeded.
Imports System.Data.SqlClient
Imports System.Windows
Imports GaldeLio.Common5
Imports GaldeLio.MyriadDatabaseCore5.Schedule
Imports GaldeLio.MyriadMediaEngineCore5

Namespace LegacyMyriad4
Partial Public Class MyriadAutoTrack4
    ''' <summary>
    ''' Returns True only when every step, including the final Complete, has been reached. Every
    ''' other exit returns False. Before any connection is opened, both the connection settings and
    ''' a non-blank database name are required. When silentMode is False, the user may be asked
    ''' whether to carry on past clocks that already exist.
    ''' </summary>
    Public Shared Async Function ImportClocksFromAutoTrackAsync(database As MyriadDatabase, stationId As Integer, sqlConnSettings As SqlConnectionSettings, dbName As String, silentMode As Boolean) As Task(Of Boolean)
        EnterMethod2(DebugMode.Normal, "")

        ' Both guards return before any database work, so nothing is read or written.
        If sqlConnSettings Is Nothing Then
            ExitMethod2(DebugMode.Normal, "No sqlConn Info")
            Return False
        End If
        If String.IsNullOrWhiteSpace(dbName) Then
            ExitMethod2(DebugMode.Normal, "No DB Name")
            Return False
        End If

        ' Station SchedulePlus decides which attribute columns are read for Song and Link lines
        ' further down. It also decides whether the StyleTags NotAllowed column is read.
        Dim existingAutoHook As Boolean = False
        Dim stationSettings = Await database.ReadStationEnablerCodeAsync(stationId, False, False, silentMode)
        ' The null-conditional access yields Nothing when no station settings are returned, and If
        ' treats that as False, so existingAutoHook stays False.
        If stationSettings?.SchedulePlus Then
            existingAutoHook = True
        End If

        Try
            ' Two connections to the same database are needed because the Clocks reader stays open
            ' on sqlConn. The Song and Link scalar lookups made while it is open therefore go
            ' through lookupConn, since one SqlConnection without MARS cannot run a second command
            ' while a reader is open.
            Using sqlConn = Await sqlConnSettings.GetDatabaseConnectionAsync(dbName, silentMode)
                Using lookupConn = Await sqlConnSettings.GetDatabaseConnectionAsync(dbName, silentMode)
                    ' Both dictionaries are keyed by lowercase text, so references and rules set
                    ' names match regardless of case. Later lookups in the line pass and in
                    ' ClockHook items rely on the same lowercasing.
                    Dim clocks As New Dictionary(Of String, Clock)
                    Dim rulesSets As New Dictionary(Of String, ClockRulesSet)

                    Dim defaultGlobalRules = ReadSettingFromDatabase(sqlConn, "Schedule.DefaultGlobalRules", "", True)
                    ' Names the rules set whose weightings every new clock gets before its own
                    ' rules set, if any, is applied.
                    Dim defaultRules As String = ReadSettingFromDatabase(sqlConn, "Schedule.DefaultClockRules", "", True)
                    Dim defaultRulesSet As ClockRulesSet = Nothing
                    ' The string comparison is True only for a non-empty name. A missing setting,
                    ' which defaults to "", skips the default rules set entirely.
                    If defaultRules > "" Then
                        defaultRulesSet = Await ReadClockRulesSetFromAutoTrackAsync(database, sqlConnSettings, dbName, defaultRules, silentMode)
                        If defaultRulesSet IsNot Nothing Then
                            ' Caching the default set under its name means a clock that names the
                            ' same set in InformationString2 reuses it instead of reading it
                            ' again.
                            rulesSets.Add(defaultRules.ToLower, defaultRulesSet)
                        End If
                    End If

                    Try
                        ' LineNumber 0 marks a clock header row. Item lines with higher numbers
                        ' are read in the second pass.
                        Using sqlCmd As New SqlCommand("SELECT * FROM Clocks Where LineNumber=0 ORDER BY Reference", sqlConn)
                            Using sqlDR As SqlDataReader = Await sqlCmd.ExecuteReaderAsync
                                Do While Await sqlDR.ReadAsync
                                    Dim thisClock As Clock = Nothing

                                    Dim thisClockRef As String = SafeItem(sqlDR, "Reference", "")
                                    Dim refString As String = thisClockRef.ToLower
                                    ' A second header row with the same reference
                                    ' (case-insensitive) updates the Clock already built. Its
                                    ' name, hour mode and colour then overwrite those of the
                                    ' earlier row.
                                    If clocks.ContainsKey(refString) Then
                                        thisClock = clocks(refString)
                                    Else
                                        thisClock = New Clock(stationId)
                                        ' A new clock overrides station rules and takes the
                                        ' default rules set's weightings first. A per-clock rules
                                        ' set applied below then replaces them.
                                        thisClock.Settings.OverrideStationRules = True
                                        If defaultRulesSet IsNot Nothing Then defaultRulesSet.ReplaceClockWeightings(thisClock)
                                        clocks.Add(refString, thisClock)
                                    End If

                                    Dim info1 As String = SafeItem(sqlDR, "InformationString1", "")
                                    Dim info2 As String = SafeItem(sqlDR, "InformationString2", "")
                                    ' InformationString2 names this clock's own rules set. A set
                                    ' is cached only when it was read successfully, so a set that
                                    ' fails to read is tried again for the next clock that names
                                    ' it. The clock then keeps whatever weightings it already had.
                                    If info2 > "" Then
                                        Dim thisRulesSet As ClockRulesSet = Nothing
                                        If Not rulesSets.TryGetValue(info2.ToLower(), thisRulesSet) Then
                                            thisRulesSet = Await ReadClockRulesSetFromAutoTrackAsync(database, sqlConnSettings, dbName, info2, silentMode)
                                            If thisRulesSet IsNot Nothing Then
                                                rulesSets.Add(info2.ToLower, thisRulesSet)
                                            End If
                                        End If
                                        If thisRulesSet IsNot Nothing Then
                                            thisRulesSet.ReplaceClockWeightings(thisClock)
                                        End If
                                    End If

                                    With thisClock
                                        ' The name is built as reference, colon, notes; for
                                        ' example, reference BREAKFAST with notes Weekday gives
                                        ' "BREAKFAST: Weekday". The duplicate check below compares
                                        ' this whole name. The assignment grid later recovers the
                                        ' reference by splitting on the first colon.
                                        .ClockName = thisClockRef & ": " & SafeItem(sqlDR, "Notes", "")

                                        ' Information1 values 1 and 2 both give LiveAssist and 3
                                        ' gives AutoFade. Any other value leaves HourMode as the
                                        ' Clock constructor set it.
                                        Dim hourMode As Integer = SafeItem(Of Integer)(sqlDR, "Information1", 0)
                                        Select Case hourMode
                                            Case 1
                                                .HourMode = Clock.AvailableHourModes.LiveAssist
                                            Case 2
                                                .HourMode = Clock.AvailableHourModes.LiveAssist
                                            Case 3
                                                .HourMode = Clock.AvailableHourModes.AutoFade
                                        End Select
                                        ' Every imported clock becomes an AdvancedClock, whatever
                                        ' its header row holds.
                                        .ClockType = Clock.ClockTypeEnum.AdvancedClock

                                        ' Information4 holds an OLE colour integer. -1, which is
                                        ' also the default when the column is empty, leaves the
                                        ' clock's back colour unchanged.
                                        Dim backColor As Integer = SafeItem(Of Integer)(sqlDR, "Information4", -1)
                                        If backColor <> -1 Then
                                            Dim oaColor As System.Windows.Media.Color
                                            HelperWpf.SetToOaColor(oaColor, backColor)
                                            .BackColor = oaColor
                                        End If
                                    End With
                                Loop
                            End Using
                        End Using
                    Catch ex As Exception
                        ' A failure while reading headers ends the import before any clock is
                        ' written.
                        ReportError("reading the Clocks from the Myriad v4/SE database", ex, silentMode)
                        Return False
                    End Try

                    ' Don't import Clocks that already exist
                    For Each item In clocks.ToList
                        ' Matching is by the full composite name within this station. The loop
                        ' runs over a ToList copy, so removing entries from the dictionary inside
                        ' it does not break the enumeration.
                        Dim existingClock = database.ScheduleStorage.ReadClockByName(stationId, item.Value.ClockName, silentMode)
                        If existingClock IsNot Nothing Then
                            If Not silentMode Then
                                ' The prompt defaults to No. Answering No stops the whole import
                                ' before anything is written, while Yes, or silent mode, just
                                ' drops this clock.
                                If MessageBox.Show($"There is already a Clock called '{item.Value.ClockName}', so it will not be imported, do you want to continue with the process?", GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then
                                    ExitMethod2(DebugMode.Normal, $"Clock '{item.Value.ClockName}' already exists")
                                    Return False
                                End If
                            End If
                            ' Removing the clock also means its lines are skipped in the second
                            ' pass. ClockHook lines that point at it are then left without a
                            ' target reference.
                            clocks.Remove(item.Key)
                        End If
                    Next

                    ' All clock writes take this scope. An early Return leaves the Using block
                    ' without Complete, so the work enlisted in the scope is rolled back rather
                    ' than half-applied.
                    Dim transaction = DatabaseFn.CreateTransactionScope(System.Transactions.IsolationLevel.ReadCommitted)
                    Using transaction

                        ' Each clock is stored once with no items before its lines are read. Every
                        ' imported clock has therefore been stored before a ClockHook line
                        ' elsewhere copies its ClockReference. A single failed write aborts the
                        ' whole import.
                        For Each thisClock In clocks.Values
                            If Not database.ScheduleStorage.WriteClockInternal(thisClock, transaction, silentMode) Then
                                Dim message As String = $"Failed to write Clock '{thisClock.ClockName}'"
                                Append(message, DebugMode.Normal, DebugIndent.None)
                                ExitMethod2(DebugMode.Normal, "Failed to write clock")
                                Return False
                            End If
                        Next

                        Try
                            Dim thisClockLine As Clock
                            Using sqlCmd As New SqlCommand("SELECT * FROM Clocks ORDER BY Reference,LineNumber", sqlConn)
                                Using sqlDR As SqlDataReader = Await sqlCmd.ExecuteReaderAsync
                                    ' thisClockLine and clockExisted carry state from a header row
                                    ' to the item rows after it, until the next header row resets
                                    ' them.
                                    thisClockLine = Nothing
                                    Dim clockExisted As Boolean = False
                                    Do While Await sqlDR.ReadAsync
                                        ' A missing LineNumber defaults to -1, so the row is
                                        ' handled as an item line of the current clock.
                                        Dim lineNum As Integer = SafeItem(Of Integer)(sqlDR, "LineNumber", -1)
                                        ' On a header row, the target clock is chosen. References
                                        ' not in the dictionary, such as dropped duplicates, set
                                        ' thisClockLine to Nothing, so all their item rows are
                                        ' skipped further down.
                                        If lineNum = 0 Then
                                            Dim refString As String = SafeItem(sqlDR, "Reference", "").ToLower
                                            clockExisted = False
                                            If clocks.ContainsKey(refString) Then
                                                thisClockLine = clocks(refString)
                                            Else
                                                thisClockLine = Nothing
                                                Continue Do
                                            End If

                                            ' Only header Information1 = 2 sets clockExisted. On
                                            ' this clock's lines, a Stop chain type is then turned
                                            ' into Auto. Value 1 also maps to LiveAssist above but
                                            ' does not trigger this.
                                            Dim type As Integer = SafeItem(Of Integer)(sqlDR, "Information1", 0)
                                            If type <> 2 Then Continue Do

                                            clockExisted = True
                                            Continue Do

                                        ElseIf thisClockLine Is Nothing Then
                                            Continue Do
                                        End If

                                        Dim item As New LogItem
                                        With item
                                            .ItemType = SafeItem(Of MyriadItemTypes)(sqlDR, "ItemType")
                                            Dim mediaId As Integer = 0
                                            ' ItemReference is parsed as an integer for Picture,
                                            ' Jingle and Macro lines. A non-numeric reference
                                            ' leaves mediaId at 0.
                                            Integer.TryParse(SafeItem(sqlDR, "ItemReference", ""), mediaId)

                                            ' Presenters is always checked. Song and Link lines
                                            ' add Artists, Genres and EmotionTags only when
                                            ' SchedulePlus is on, and only Song lines add
                                            ' StyleTags.
                                            Dim attTypes As New List(Of AttributeTypeInfo.AttributesTypeEnum) From {AttributeTypeInfo.AttributesTypeEnum.Presenters}
                                            Select Case .ItemType
                                                Case MyriadItemTypes.Link, MyriadItemTypes.Song
                                                    If existingAutoHook Then
                                                        attTypes.AddRange({AttributeTypeInfo.AttributesTypeEnum.Artists, AttributeTypeInfo.AttributesTypeEnum.Genres, AttributeTypeInfo.AttributesTypeEnum.EmotionTags})
                                                    End If
                                                    If .ItemType = MyriadItemTypes.Song Then
                                                        attTypes.Add(AttributeTypeInfo.AttributesTypeEnum.StyleTags)
                                                    End If
                                            End Select

                                            Dim allowedAtts As New Dictionary(Of AttributeTypeInfo.AttributesTypeEnum, List(Of Integer))
                                            Dim notAllowedAtts As New Dictionary(Of AttributeTypeInfo.AttributesTypeEnum, List(Of Integer))
                                            For Each attribTypes In attTypes
                                                ' Column names are built from the enum name plus
                                                ' Allowed or NotAllowed, for example
                                                ' PresentersAllowed or GenresAllowed. StyleTags uses
                                                ' the prefix Style instead, giving StyleAllowed and
                                                ' StyleNotAllowed.
                                                Dim typeString As String = attribTypes.ToString
                                                If attribTypes = AttributeTypeInfo.AttributesTypeEnum.StyleTags Then
                                                    typeString = "Style"
                                                End If
                                                Dim numSetsToCheck = 1
                                                ' NotAllowed columns are read only for StyleTags and
                                                ' only with SchedulePlus. Every other type reads
                                                ' just its Allowed column.
                                                If attribTypes = AttributeTypeInfo.AttributesTypeEnum.StyleTags AndAlso existingAutoHook Then numSetsToCheck = 2
                                                For i = 1 To numSetsToCheck
                                                    Dim attString As String = typeString
                                                    If i = 1 Then attString &= "Allowed" Else attString &= "NotAllowed"
                                                    Dim attTagIds As String = SafeItem(sqlDR, attString, "")
                                                    If attTagIds > "" Then
                                                        ' IDs are pipe-separated and parsed with Val, so
                                                        ' zero, negative and non-numeric parts are dropped.
                                                        ' For example, "12|x|7" gives 12 and 7, but for
                                                        ' Presenters only the first positive ID is kept,
                                                        ' giving just 12.
                                                        Dim ids As String() = attTagIds.Split("|"c)
                                                        Dim newIDs As New List(Of Integer)
                                                        For Each id In ids
                                                            If Val(id) > 0 Then
                                                                newIDs.Add(Val(id))
                                                                If attribTypes = AttributeTypeInfo.AttributesTypeEnum.Presenters Then Exit For
                                                            End If
                                                        Next
                                                        If newIDs.Count > 0 Then
                                                            ' Each attribute type appears once in attTypes, so
                                                            ' Add never meets a duplicate key. A type whose
                                                            ' column gives no positive IDs gets no entry at all.
                                                            If i = 1 Then allowedAtts.Add(attribTypes, newIDs) Else notAllowedAtts.Add(attribTypes, newIDs)
                                                        End If
                                                    End If
                                                Next
                                            Next

                                            Select Case .ItemType
                                                Case MyriadItemTypes.ClockHook
                                                    ' ItemReference holds the target clock's reference,
                                                    ' trimmed and lowercased to match the dictionary
                                                    ' keys. Information(1) is set only when that clock
                                                    ' is among the ones being imported here.
                                                    Dim clockName As String = SafeItem(sqlDR, "ItemReference", "")
                                                    If clockName > "" Then
                                                        Dim refString As String = clockName.Trim.ToLower
                                                        If clocks.ContainsKey(refString) Then
                                                            .Information(1) = clocks(refString).ClockReference
                                                        End If
                                                    End If

                                                Case MyriadItemTypes.Song
                                                    ' The Song number comes from Information1, read as a
                                                    ' Double and converted with CInt.
                                                    Dim songId As Integer = CInt(SafeItem(Of Double)(sqlDR, "Information1", 0))
                                                    If songId > 0 Then
                                                        Try
                                                            ' The song's media ID is its HDReference. The query
                                                            ' runs on lookupConn because sqlDR is still open on
                                                            ' sqlConn.
                                                            Using songCmd As New SqlCommand("SELECT [HDReference]  FROM [dbo].[Songs] WHERE [ItemNumber]=@ItemNumber", lookupConn)
                                                                songCmd.Parameters.AddWithValue("@ItemNumber", songId)
                                                                Dim result As Object = Await DatabaseFn.ExecuteScalarRetryAsync(songCmd, 5, 250)
                                                                Dim songMediaId As Integer = 0
                                                                ' A result that does not parse to a positive integer
                                                                ' leaves MediaId at its default. A thrown error
                                                                ' aborts the import and rolls the scope back.
                                                                Integer.TryParse(CStr(result), songMediaId)
                                                                If songMediaId > 0 Then
                                                                    .MediaId = songMediaId
                                                                End If
                                                            End Using
                                                        Catch ex As Exception
                                                            ReportError($"reading the Song ID {songId} from the Myriad v4/SE database for Clock '{thisClockLine.ClockName}'", ex, silentMode)
                                                            ExitMethod2(DebugMode.Normal, "Failed to read Song")
                                                            Return False
                                                        End Try
                                                    End If

                                                Case MyriadItemTypes.Link
                                                    ' Link lines resolve their media ID the same way as
                                                    ' Song lines, but through the Links table.
                                                    Dim linkId As Integer = CInt(SafeItem(Of Double)(sqlDR, "Information1", 0))
                                                    If linkId > 0 Then
                                                        Try
                                                            Using linkCmd As New SqlCommand("SELECT [HDReference]  FROM [dbo].[Links] WHERE [ItemNumber]=@ItemNumber", lookupConn)
                                                                linkCmd.Parameters.AddWithValue("@ItemNumber", linkId)
                                                                Dim result As Object = Await DatabaseFn.ExecuteScalarRetryAsync(linkCmd, 5, 250)
                                                                Dim linkMediaId As Integer = 0
                                                                Integer.TryParse(CStr(result), linkMediaId)
                                                                If linkMediaId > 0 Then
                                                                    .MediaId = linkMediaId
                                                                End If
                                                            End Using
                                                        Catch ex As Exception
                                                            ReportError($"reading the Link ID {linkId} from the Myriad v4/SE database for Clock '{thisClockLine.ClockName}'", ex, silentMode)
                                                            ExitMethod2(DebugMode.Normal, "Failed to read Link")
                                                            Return False
                                                        End Try
                                                    End If

                                                Case MyriadItemTypes.Picture
                                                    ' Picture and Jingle lines take the media ID parsed
                                                    ' directly from ItemReference above.
                                                    .MediaId = mediaId

                                                Case MyriadItemTypes.Jingle
                                                    .MediaId = mediaId

                                                Case MyriadItemTypes.Crossfade, MyriadItemTypes.SubHour, MyriadItemTypes.SpendTime
                                                    ' Information1 holds a number of seconds. It is
                                                    ' stored as that many seconds added to the default
                                                    ' Date converted to UTC, so the item carries the
                                                    ' duration as a time value; for example, 90 adds 90
                                                    ' seconds to that base.
                                                    .ReferenceDateTimeUtc = New Date().ToUniversalTime.AddSeconds(SafeItem(Of Double)(sqlDR, "Information1", 0))

                                                Case MyriadItemTypes.CrossfadeLink, MyriadItemTypes.Position
                                                    .ReferenceDateTimeUtc = New Date().ToUniversalTime.AddSeconds(SafeItem(Of Double)(sqlDR, "Information1", 0))

                                                Case MyriadItemTypes.Macro
                                                    ' Macro lines keep the number parsed from
                                                    ' ItemReference in Information(1) rather than as a
                                                    ' media ID.
                                                    .Information(1) = mediaId

                                                Case MyriadItemTypes.TwitterUpdate
                                                    ' The text goes into InformationString(1).
                                                    ' ItemReference is rebuilt from case-insensitive
                                                    ' substrings of the old reference: "twit" adds Twit
                                                    ' and "face" adds Face. A reference naming both
                                                    ' gives TwitFace, and one naming neither leaves it
                                                    ' empty.
                                                    Dim text As String = SafeItem(sqlDR, "InformationString1", "")
                                                    Dim mediaRef As String = SafeItem(sqlDR, "ItemReference", "")
                                                    .InformationString(1) = text
                                                    .ItemReference = ""
                                                    If mediaRef.IndexOf("twit", StringComparison.InvariantCultureIgnoreCase) >= 0 Then .ItemReference &= "Twit"
                                                    If mediaRef.IndexOf("face", StringComparison.InvariantCultureIgnoreCase) >= 0 Then .ItemReference &= "Face"

                                                Case MyriadItemTypes.Note
                                                    Dim note As String = SafeItem(sqlDR, "Notes", "")
                                                    ' An empty note adds nothing, so the Note item is
                                                    ' still added to the clock but with no ItemNote.
                                                    If note > "" Then
                                                        .Notes.Add(New ItemNote(note, NoteType.NotesTypeEnum.Notes))
                                                    End If

                                                Case MyriadItemTypes.FixedTime
                                                    ' Information1 is copied as a Single. Information2
                                                    ' is copied only when it is exactly 0, 1, 2 or 3,
                                                    ' and any other value leaves Information(2)
                                                    ' untouched.
                                                    .Information(1) = CSng(SafeItem(Of Double)(sqlDR, "Information1", 0))
                                                    Dim info2 As Double = SafeItem(Of Double)(sqlDR, "Information2", 0)
                                                    If info2 = 0 Then
                                                        .Information(2) = 0
                                                    ElseIf info2 = 1 Then
                                                        .Information(2) = 1
                                                    ElseIf info2 = 2 Then
                                                        .Information(2) = 2
                                                    ElseIf info2 = 3 Then
                                                        .Information(2) = 3
                                                    End If

                                                Case MyriadItemTypes.AutoHook
                                                    ' String columns are parsed with Val, so blank or
                                                    ' non-numeric values give 0. Mode 1 maps to Next, 2
                                                    ' to Random and 4097 to NextReverse, and any other
                                                    ' value keeps the AutoHookParams default. The whole
                                                    ' object is stored as JSON in InformationString(1).
                                                    Dim info As New AutoHookParams
                                                    With info
                                                        .NumberItems = SafeItem(Of Double)(sqlDR, "Information1", 0)
                                                        .NumberHours = SafeItem(Of Double)(sqlDR, "Information3", 0)
                                                        .StartMediaId = Val(SafeItem(sqlDR, "InformationString1", ""))
                                                        .EndMediaId = Val(SafeItem(sqlDR, "InformationString3", ""))
                                                        .SeparatorMediaId = Val(SafeItem(sqlDR, "InformationString2", ""))
                                                        .AlternateMediaId = Val(SafeItem(sqlDR, "InformationString4", ""))
                                                        Dim mode As Double = SafeItem(Of Double)(sqlDR, "Information2", 0)
                                                        If mode = 1 Then
                                                            .SelectionMode = AutoHookParams.SelectionModeEnum.Next
                                                        ElseIf mode = 2 Then
                                                            .SelectionMode = AutoHookParams.SelectionModeEnum.Random
                                                        ElseIf mode = 4097 Then
                                                            .SelectionMode = AutoHookParams.SelectionModeEnum.NextReverse
                                                        End If
                                                    End With
                                                    .InformationString(1) = Newtonsoft.Json.JsonConvert.SerializeObject(info)

                                                ' ChartLive, FloatList and Fill lines are not
                                                ' imported. Continue Do skips them before they are
                                                ' added to the clock.
                                                Case MyriadItemTypes.ChartLive
                                                    Continue Do

                                                Case MyriadItemTypes.FloatList
                                                    Continue Do

                                                Case MyriadItemTypes.Fill
                                                    Continue Do
                                            End Select

                                            If .ItemType = MyriadItemTypes.Link OrElse .ItemType = MyriadItemTypes.Song Then
                                                Dim startYear As Integer = SafeItem(Of Integer)(sqlDR, "StartYear", 0)
                                                Dim endYear As Integer = SafeItem(Of Integer)(sqlDR, "EndYear", 0)
                                                ' StartYear -1 is carried to both years as -1, and 0
                                                ' clears both. Any other start uses EndYear only
                                                ' when it is positive. For example, 1985 with 0
                                                ' gives 1985 to 1985, while 1980 with 1989 gives
                                                ' 1980 to 1989.
                                                If startYear = -1 Then
                                                    .SchedulerSettings.StartYear = -1
                                                    .SchedulerSettings.EndYear = -1
                                                ElseIf startYear = 0 Then
                                                    .SchedulerSettings.StartYear = Nothing
                                                    .SchedulerSettings.EndYear = Nothing
                                                Else
                                                    .SchedulerSettings.StartYear = startYear
                                                    .SchedulerSettings.EndYear = If(endYear > 0, endYear, startYear)
                                                End If
                                            End If

                                            Select Case .ItemType
                                                ' Collected attributes are attached only for these
                                                ' item types. For any other type, such as Jingle,
                                                ' the IDs read above are discarded.
                                                Case MyriadItemTypes.Link,
                                                     MyriadItemTypes.CrossfadeLink,
                                                     MyriadItemTypes.Song,
                                                     MyriadItemTypes.Position,
                                                     MyriadItemTypes.Picture

                                                    ' The counter gives each ID its 1-based position in
                                                    ' the list, so IDs 12 and 7 become attribute 1 = 12
                                                    ' and attribute 2 = 7.
                                                    For Each attributePairs In allowedAtts
                                                        If attributePairs.Value.Count > 0 Then
                                                            For attCounter = 1 To attributePairs.Value.Count
                                                                .SchedulerSettings.ItemAttributes.Add(New ItemAttribute(stationId, attributePairs.Key, attCounter, attributePairs.Value(attCounter - 1)))
                                                            Next
                                                        End If
                                                    Next
                                                    For Each attributePairs In notAllowedAtts
                                                        If attributePairs.Value.Count > 0 Then
                                                            For attCounter = 1 To attributePairs.Value.Count
                                                                .SchedulerSettings.PreventedAttributes.Add(New ItemAttribute(stationId, attributePairs.Key, attCounter, attributePairs.Value(attCounter - 1)))
                                                            Next
                                                        End If
                                                    Next
                                            End Select

                                            ' EndType defaults to Auto when missing. For a clock
                                            ' whose header set clockExisted, a Stop is relaxed to
                                            ' Auto.
                                            .ChainType = SafeItem(Of LogItemChainTypeEnum)(sqlDR, "EndType", LogItemChainTypeEnum.Auto)
                                            If clockExisted And .ChainType = LogItemChainTypeEnum.Stop Then
                                                .ChainType = LogItemChainTypeEnum.Auto
                                            End If

                                        End With

                                        ' Items are appended in LineNumber order because of the
                                        ' query's ORDER BY.
                                        thisClockLine.ClockItems.Add(item)
                                    Loop
                                End Using
                            End Using
                        Catch ex As Exception
                            ' Any error in the line pass aborts the import, and the scope rolls
                            ' back the empty clocks written earlier.
                            ReportError("reading each Clock's lines from the Myriad v4/SE database", ex, silentMode)
                            Return False
                        End Try

                        ' Clocks with no items are skipped because the first write already stored
                        ' them empty.
                        For Each thisClock In clocks.Values
                            If Not thisClock.ClockItems.Any Then Continue For

                            If Not database.ScheduleStorage.WriteClockInternal(thisClock, transaction, silentMode) Then
                                Dim message As String = $"Failed to write Clock '{thisClock.ClockName}'"
                                Append(message, DebugMode.Normal, DebugIndent.None)
                                ExitMethod2(DebugMode.Normal, "Failed to write clock")
                                Return False
                            End If
                        Next

                        ' Now do the Clock Assignment Grid
                        Dim mainGridName As String = ReadSettingFromDatabase(sqlConn, "Schedule.DefaultAssignmentGrid", "main", True)
                        ' A blank grid name skips the assignment step, but the clock import is
                        ' still completed.
                        If Not String.IsNullOrWhiteSpace(mainGridName) Then
                            Try
                                Dim clockInfos As List(Of ClockInfo)
                                ' Set reference 0 is read, and a new set is created when none
                                ' comes back. A set whose SetReference is 0 is marked as the
                                ' default for this station.
                                Dim mainGridSet As ClockAssignmentSet = Await database.ScheduleStorage.ReadClockAssignmentSetAsync(0, stationId, silentMode)
                                If mainGridSet Is Nothing Then
                                    mainGridSet = New ClockAssignmentSet
                                End If
                                If mainGridSet.SetReference = 0 Then
                                    mainGridSet.IsDefault = True
                                    mainGridSet.StationId = stationId
                                End If

                                ' The lookup covers all stored clocks of the station, so a grid
                                ' hour can also point at a clock that was skipped because it
                                ' already existed.
                                clockInfos = Await database.ScheduleStorage.ReadClockInfosAsync(stationId, False)
                                If clockInfos Is Nothing Then
                                    ExitMethod2(DebugMode.Normal, "Failed to read ClockInfos")
                                    Return False
                                End If

                                ' Only week 1 of the named grid is imported. This reader is
                                ' synchronous, unlike the ones above.
                                Using sqlCmd As New SqlCommand("SELECT * FROM ClockAssignment WHERE AssignmentReference=@AssignmentReference AND Week=1 ORDER BY [Week],[Day],[Hour]", sqlConn)

                                    sqlCmd.Parameters.AddWithValue("@AssignmentReference", mainGridName)

                                    Using sqlDR As SqlDataReader = sqlCmd.ExecuteReader

                                        Do While sqlDR.Read

                                            Dim weekNum As Integer = SafeItem(Of Integer)(sqlDR, "Week", 0)
                                            Dim dayNum As Integer = SafeItem(Of Integer)(sqlDR, "Day", 0)
                                            Dim hour As Integer = SafeItem(Of Integer)(sqlDR, "hour", 0)
                                            Dim clockReference As String = SafeItem(sqlDR, "ClockReference", "").Trim

                                            ' Get the assigned Clock for this hour, if any
                                            Dim assignedClockInfo As ClockInfo = clockInfos.Where(Function(ci) ci.ClockName.Split(":"c)(0).Trim.ToLower = clockReference.ToLower).FirstOrDefault
                                            ' The match uses the part of each stored ClockName
                                            ' before its first colon, compared case-insensitively.
                                            ' For example, "BREAKFAST: Weekday" matches
                                            ' ClockReference breakfast. Hours whose reference
                                            ' matches no stored clock are left unassigned.
                                            If assignedClockInfo Is Nothing Then Continue Do

                                            ' The Day column is 1-based and is passed to the
                                            ' helper as a 0-based day.
                                            Dim startTime As Date = Storage.GetHourDateTimeFromDayAndHour(dayNum - 1, hour)
                                            ' An hour that already has an assignment keeps it, so
                                            ' existing grid entries and repeated rows for the same
                                            ' hour are not overwritten.
                                            If Not mainGridSet.ClockAssignmentItems.Where(Function(c) c.HourDateTimeUtc = startTime).Any Then
                                                mainGridSet.ClockAssignmentItems.Add(New ClockAssignmentItem(mainGridSet.SetReference, startTime, Nothing) With {.ClockReference = assignedClockInfo.ClockReference})
                                            End If

                                        Loop
                                    End Using
                                End Using
                                ' A failed write returns before Complete, so the clocks written in
                                ' the scope are rolled back as well.
                                Dim writeOK = Await database.ScheduleStorage.WriteClockAssignmentSetAsync(mainGridSet, silentMode)
                                If Not writeOK Then
                                    ExitMethod2(DebugMode.Normal, "Failed to write Clock Assignment Grid")
                                    Return False
                                End If
                            Catch ex As Exception
                                ReportError($"reading the Clock Assignment Grid '{mainGridName}' from the Myriad v4/SE database", ex, silentMode)
                                Return False
                            End Try
                        End If

                        ' Complete is the only point at which the work in the scope is committed.
                        transaction.Complete()
                    End Using
                End Using
            End Using

        Catch ex As Exception
            ' Catches anything not handled by the inner blocks, such as a failed connection open,
            ' the duplicate-name check or the first clock write.
            ReportError($"opening a connection to the Myriad v4/SE database '{dbName}'", ex, silentMode)
            ExitMethod2(DebugMode.Normal, "Failed to open AT db")
            Return False
        End Try

        ' Reached only after the scope has been completed.
        ExitMethod2(DebugMode.Normal, "Success")
        Return True
    End Function

End Class

End Namespace
