' Loads a station's scheduling criteria and category rules from a legacy automation SQL database
' into the StationRules passed in. The first stage reads one GlobalRules row for the reference and
' parses its space-separated Settings text. From it, it sets search depth, allowed flags and
' prevent-follow lists on criteria already present in the station settings. The second stage runs
' once for songs and once for links. It queries GlobalRulesInfo for a fixed list of legacy rule
' numbers, longer when Schedule Plus is enabled, creates a category rule set where none exists,
' and maps each row onto a separation, min/max or follow rule. Only the second stage is inside the
' Try, so only its errors become a failed BooleanResult; errors in the first stage reach the
' caller as an exception.
Imports System.Data.SqlClient
Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.MyriadDatabaseCore5.Schedule.Templates2.Internal
Imports GaldeLio.MyriadDatabaseCore5.Schedule.Rules
Imports GaldeLio.MyriadDatabaseCore5.Schedule
Imports GaldeLio.MyriadMediaEngineCore5

Namespace LegacyMyriad4
Partial Public Class MyriadAutoTrack4

    ''' <summary>
    ''' Reads the Global rules for the station and generates a list of criteria (and in future, settings) to apply to the current generated schedule
    ''' </summary>
    ''' <param name="atCn">SQL connection to the v4/SE automation database</param>
    ''' <param name="globalRulesReference">Global Reference number for Global Rules</param>
    ''' <param name="stationRules">The station rules.</param>
    Private Shared Async Function ReadAutoTrackGlobalRulesAsync(database As MyriadDatabase, schedulePlusEnabled As Boolean, atCn As SqlConnection, globalRulesReference As String, stationRules As StationRules, silentMode As Boolean) As Task(Of BooleanResult)

        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' SCHEDULE PARAMS
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Dim settings As StationRules = stationRules

        ' The reference is bound as an NVarChar parameter, not joined into the query text.
        Using globalRulesCmd As New Data.SqlClient.SqlCommand("SELECT * FROM GlobalRules WHERE Reference=@Reference", atCn)
            globalRulesCmd.Parameters.Add("@Reference", SqlDbType.NVarChar).Value = globalRulesReference

            ' Read all available Station Rules settings for the chosen schedule
            Using reader = Await globalRulesCmd.ExecuteReaderAsync
                ' ReadAsync is called once, so only the first matching row is used; with no row,
                ' every criterion is left as it was and the method goes straight to the rule
                ' stage.
                If Await reader.ReadAsync Then

                    ' Following are settings (not rules)
                    ' String additions must be separated by spaces (" ")
                    ' After reading this data, it is parsed (at some performance loss) to produce the final result.

                    Dim s = SafeItem(reader, "Settings", "")
                    If s > "" Then
                        ' Categories are numbered 1 to 64, and a number with no entry in
                        ' SongCategoryCriteria is skipped, so its settings keys have no effect.
                        For i As Integer = 1 To 64
                            Dim sed As PerAttributeCriteria = Nothing
                            If settings.Settings.SongCategoryCriteria.TryGetValue(i, sed) Then

                                ' The count is fetched for every configured category, whether or
                                ' not it has an SCSD key, because it drives both the allowed flag
                                ' and the percentage depth below.
                                Dim scsdItems As Integer = database.ScheduleStorage.GetSchedulableItemCountInCategory(settings.StationId, MediaItemTypes.Song, i)

                                'can the Schedule Generate order use the Category
                                If scsdItems > 0 Then
                                    ' The flag is only ever raised here, never cleared, so a
                                    ' criterion that was already allowed stays allowed when its
                                    ' category has no schedulable songs.
                                    sed.AttributeIsAllowed = True
                                End If

                                ' The key is "SCSD" plus the category number padded to three
                                ' digits, so category 7 looks up "SCSD007"; an absent key leaves
                                ' SearchDepth unchanged.
                                Dim scsd = GetStringSection2(s, "SCSD" & Format(i, "000"), "=", False, " ", True)
                                If scsd > "" Then
                                    ' Val reads leading numeric text and gives 0 for text it
                                    ' cannot parse, so "0" and "abc" both fall back to a depth of
                                    ' 50, while "25x" gives 25 and "-20" gives -20.
                                    If Val(scsd) = 0 Then
                                        sed.SearchDepth = 50
                                    Else
                                        sed.SearchDepth = CInt(Val(scsd))
                                    End If
                                    'At this point, the Search depth value allowed is a relative -100 means item limit
                                    If sed.SearchDepth < 0 Then
                                        'convert percent but get at least one AVAILABLE UNUSED song in list
                                        If scsdItems <= 0 Then
                                            ' A percentage of an empty category cannot give a
                                            ' usable size, so the depth falls back to 50.
                                            sed.SearchDepth = 50
                                        Else
                                            ' A negative depth is a percentage of the category
                                            ' size. For example, -20 with 200 songs gives 200 *
                                            ' (20 / 100) = 40. CInt rounds to the nearest whole
                                            ' number, and a .5 goes to the even neighbour. The
                                            ' result is never below one.
                                            sed.SearchDepth = Math.Max(1, CInt(scsdItems * (-sed.SearchDepth / 100)))
                                        End If
                                    End If
                                End If
                                Dim scpf = GetStringSection2(s, "SCCF" & Format(i, "000"), "=", False, " ", True)
                                ' Any SCCF value marks the criterion allowed, even when the
                                ' category has no schedulable songs.
                                If scpf > "" Then
                                    'Prevent Follow By 'X' characters
                                    'array consists of 64 places 00001-00064
                                    '"X" represent a prevention level
                                    '"O" represents an allowed level
                                    If sed.AttributeIsAllowed = False Then
                                        sed.AttributeIsAllowed = True
                                    End If
                                    ' Character position j stands for category j, because Mid is
                                    ' 1-based.
                                    For j As Integer = 1 To 64
                                        If i = j Then
                                            'do not process if the same item
                                        Else
                                            ' For category 2 with the mask "XOX", j=1 and j=3 are
                                            ' added and j=2 is skipped as self. If the mask is
                                            ' shorter than j, Mid returns "", so missing positions
                                            ' count as allowed. Entries are added on top of
                                            ' whatever the list already held.
                                            If Mid(scpf, j, 1) = "X" Then sed.PreventFollowBy.Add(j) ' Prevented
                                        End If
                                    Next

                                End If
                            End If
                        Next

                        'step up through the Link Category criteria where applicable
                        If schedulePlusEnabled = True Then
                            ' Category 1 selects songs and 2 selects links. Limit 1 to 3 selects
                            ' the three attribute types that follow Category in
                            ' AttributesTypeEnum, by integer addition to the enum value.
                            For category As Integer = 1 To 2
                                For limit As Integer = 1 To 3
                                    ' A Nothing result means there are no criteria for that item
                                    ' and attribute type, so it is skipped.
                                    Dim attributeCriteria As Dictionary(Of Integer, PerAttributeCriteria) = settings.Settings.GetAttributeTypeCriteria(If(category = 1, MyriadItemTypes.Song, MyriadItemTypes.Link), CType(AttributeTypeInfo.AttributesTypeEnum.Category + limit, AttributeTypeInfo.AttributesTypeEnum))

                                    ' allow Songs only list criteria test
                                    ' (code from legacy v4/SE system conversion)
                                    If attributeCriteria Is Nothing Then
                                        'nothing here
                                    Else
                                        For ln = 1 To 64
                                            Dim sed As PerAttributeCriteria = Nothing
                                            If attributeCriteria.TryGetValue(ln, sed) Then
                                                ' The key is built from the item letter, the type
                                                ' letter, "CF" and the padded number: category 2,
                                                ' limit 3 and ln 5 give "LECF005", and category 1,
                                                ' limit 1 and ln 12 give "STCF012".
                                                Dim scsh As String = Choose(category, "S", "L") & Choose(limit, "T", "G", "E") & "CF" & Format(ln, "000")
                                                ' An absent key leaves scpf empty, so the loop below
                                                ' adds nothing. Unlike the SCCF pass, this pass does
                                                ' not touch AttributeIsAllowed; the pass further
                                                ' down raises it.
                                                Dim scpf = GetStringSection2(s, scsh, "=", False, " ", True)
                                                For j As Integer = 1 To 64
                                                    If ln = j Then
                                                        'do not process if the same item
                                                    Else
                                                        If Mid(scpf, j, 1) = "X" Then sed.PreventFollowBy.Add(j) ' Prevented
                                                    End If
                                                Next
                                            End If
                                        Next
                                    End If
                                Next
                            Next
                        End If

                        'allow every attribute criteria that has been set up for songs and links
                        For Each allowItemType In New MyriadItemTypes() {MyriadItemTypes.Song, MyriadItemTypes.Link}
                            ' This pass runs only when Settings is non-empty, because it sits
                            ' inside that If.
                            For Each attributeType In Storage.GetAvailableAttributeTypes(schedulePlusEnabled, True)
                                ' Category criteria are left out, so their flags stay as set above
                                ' by the item count and SCCF; every other criterion for songs and
                                ' links becomes allowed.
                                If attributeType <> AttributeTypeInfo.AttributesTypeEnum.Category Then
                                    Dim typeCriteria As Dictionary(Of Integer, PerAttributeCriteria) = settings.Settings.GetAttributeTypeCriteria(allowItemType, attributeType)
                                    If typeCriteria IsNot Nothing AndAlso typeCriteria.Count <> 0 Then
                                        For Each criteria As PerAttributeCriteria In typeCriteria.Values
                                            If Not criteria.AttributeIsAllowed Then
                                                criteria.AttributeIsAllowed = True
                                            End If
                                        Next
                                    End If
                                End If
                            Next
                        Next

                    End If

                End If
            End Using
        End Using

        ' Only the rule stage is guarded. An exception from the GlobalRules query or from the
        ' settings parsing above leaves the method as a faulted task, not as a False result.
        Try
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            '' Category Rules
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Dim globalRulesInfoSql As String

            ' Songs are handled before links, each with its own query and reader on the same
            ' connection. The GlobalRules reader has already been disposed by its Using block.
            For Each itemType In New MyriadItemTypes() {MyriadItemTypes.Song, MyriadItemTypes.Link}


                'read the associated rules from GlobalRulesInfo

                globalRulesInfoSql = <sql>SELECT [Category],[RuleNumber],[RuleSeconds],[RuleInfo1],[RuleSecondsExtra1],[RuleSecondsExtra2],[RuleSecondsExtra3],[RuleEnforced]
                                        FROM [GlobalRulesInfo] 
                                        WHERE [Reference]=@Reference AND [ItemType]=@ItemType</sql>.Value

                ' The OR list appended here limits the rows to rule numbers valid for this item
                ' type, so other rules stored in the table never reach the reader.
                Select Case itemType

                    Case MyriadItemTypes.Link
                        globalRulesInfoSql &= " AND ("
                        Dim validRules As New List(Of Legacy4SeparationRulesEnum)(
                            {Legacy4SeparationRulesEnum.srLinkSeparation})

                        ' Without Schedule Plus, only link separation rows are read; with it,
                        ' min/max and follow rules for three link attribute groups are added.
                        If schedulePlusEnabled = True Then
                            validRules.AddRange(New Legacy4SeparationRulesEnum() {
                                            Legacy4SeparationRulesEnum.rnLinkTypeMinMax, Legacy4SeparationRulesEnum.rnLinkGenderMinMax, Legacy4SeparationRulesEnum.rnLinkEraMinMax,
                                            Legacy4SeparationRulesEnum.rnLinkTypeFollow, Legacy4SeparationRulesEnum.rnLinkGenderFollow, Legacy4SeparationRulesEnum.rnLinkEraFollow})
                        End If
                        ' Each enum value is passed through Val and joined, giving text of the
                        ' form "[RuleNumber]=a OR [RuleNumber]=b"; a single rule produces no OR.
                        ' These numbers go into the SQL text itself, and only the reference and
                        ' item type are parameters.
                        globalRulesInfoSql &= "[RuleNumber]=" & String.Join(" OR [RuleNumber]=", validRules.Select(Function(i) Val(i)))
                        globalRulesInfoSql &= " )"
                    Case MyriadItemTypes.Song
                        globalRulesInfoSql &= " AND ("
                        Dim validRules As New List(Of Legacy4SeparationRulesEnum)(
                                        {Legacy4SeparationRulesEnum.srSongSeparation, Legacy4SeparationRulesEnum.srSongTitleSeparation,
                                         Legacy4SeparationRulesEnum.srArtistSeparation, Legacy4SeparationRulesEnum.srArtistGroupSeparation,
                                         Legacy4SeparationRulesEnum.srSongYestTomSimTime, Legacy4SeparationRulesEnum.srSongTitleYestTomSimTime, Legacy4SeparationRulesEnum.srArtistYestTomSimTime,
                                         Legacy4SeparationRulesEnum.srSongNearestSimTime, Legacy4SeparationRulesEnum.srSongTitleNearestSimTime})

                        If schedulePlusEnabled = True Then
                            validRules.AddRange(New Legacy4SeparationRulesEnum() {
                                Legacy4SeparationRulesEnum.rnSongTypeMinMax, Legacy4SeparationRulesEnum.rnSongGenderMinMax, Legacy4SeparationRulesEnum.rnSongEraMinMax,
                                Legacy4SeparationRulesEnum.rnSongTypeFollow, Legacy4SeparationRulesEnum.rnSongGenderFollow, Legacy4SeparationRulesEnum.rnSongEraFollow})
                            '(rnStylesMinMax is to be supported but these user-defined tags sit outside the preset attribute groups)
                        End If

                        'apply song style detail regardless of Schedule Plus enabled flag
                        'we must at least treat user defined Styles the same regardless of whether SP is running or not
                        validRules.Add(Legacy4SeparationRulesEnum.rnStylesMinMax)
                        ' The song list includes srSongSeparation, srArtistGroupSeparation,
                        ' srSongYestTomSimTime, srSongNearestSimTime and
                        ' srSongTitleNearestSimTime, which have no Case below. Their rows are read
                        ' but end in Case Else.
                        globalRulesInfoSql &= "[RuleNumber]=" & String.Join(" OR [RuleNumber]=", validRules.Select(Function(i) Val(i)))
                        globalRulesInfoSql &= " )"
                    Case Else
                        Continue For
                End Select

                ' Sorting by category keeps all rows for one category together.
                globalRulesInfoSql &= " ORDER BY [Category]"
                Using globalRulesInfoCmd As New SqlCommand(globalRulesInfoSql, atCn)
                    With globalRulesInfoCmd
                        .Parameters.AddWithValue("@Reference", globalRulesReference)
                        ' AddWithValue takes the parameter type from the enum value passed in.
                        .Parameters.AddWithValue("@ItemType", itemType)
                    End With
                    Using dr As SqlDataReader = Await globalRulesInfoCmd.ExecuteReaderAsync

                        Do While Await dr.ReadAsync
                            ' A row with a category of 0 or less is skipped without touching any
                            ' rule set.
                            Dim ruleSetCat As Integer = SafeItem(Of Integer)(dr, "Category", 0)
                            If ruleSetCat > 0 Then
                                ' An existing set is updated in place, so values from
                                ' GlobalRulesInfo overwrite matching rules already held in it.
                                Dim ruleSet As RuleSet = settings.GetRuleSet(itemType, ruleSetCat)
                                'If schedule rules aren't Set Up in the schedule xml then create them
                                If ruleSet Is Nothing Then
                                    'default to rules ignored if the rules weren't supplied via our xml
                                    ruleSet = New RuleSet(itemType, RuleSet.SetTypeEnum.StationRules, 0, ruleSetCat) With {.OverrideDefaultRules = True}
                                    ' A new set starts from the defaults for its item type and
                                    ' schedulePlusEnabled. Rules from this row and later rows are
                                    ' then added to it or overwrite its rules.
                                    ruleSet.SetToDefaults(itemType, schedulePlusEnabled)

                                    ' The new set is stored, keyed by category number, in the
                                    ' collection that matches the item type. It is created and
                                    ' stored even when this row's rule number is then ignored by
                                    ' Case Else.
                                    If itemType = MyriadItemTypes.Song Then
                                        'check for category items
                                        settings.SongCategoriesRuleSet.Add(ruleSetCat, ruleSet)
                                    Else
                                        settings.LinkCategoriesRuleSet.Add(ruleSetCat, ruleSet)
                                    End If
                                End If
                                With ruleSet
                                    ' A rule number with no matching Case below jumps to
                                    ' notProcessed.
                                    Dim ruleNumber As Legacy4SeparationRulesEnum = SafeItem(Of Legacy4SeparationRulesEnum)(dr, "RuleNumber", CType(0, Legacy4SeparationRulesEnum))
                                    Select Case ruleNumber
                                        Case Legacy4SeparationRulesEnum.srSongTitleSeparation
                                            ' Each separation case follows the same pattern: look
                                            ' up the rule by its new number, add a fresh rule if
                                            ' it is missing, then overwrite its breakability and
                                            ' separation from this row.
                                            Dim rule As SeparationRule = .GetRule(RuleBase.RuleNumberEnum.SongTitleSeparation)
                                            If rule Is Nothing Then
                                                rule = New SeparationRule(RuleBase.RuleNumberEnum.SongTitleSeparation)
                                                ruleSet.Rules.Add(rule)
                                            End If
                                            ' RuleEnforced is inverted, so an enforced row gives
                                            ' an unbreakable rule. The fallback True passed to
                                            ' SafeItem makes a row with no usable value count as
                                            ' enforced.
                                            rule.IsBreakable = Not SafeItem(Of Boolean)(dr, "RuleEnforced", True)
                                            ' RuleSeconds holds whole seconds, so 3600 gives a
                                            ' one-hour separation; the fallback 0 gives no
                                            ' separation.
                                            rule.Settings.Separation = TimeSpan.FromSeconds(SafeItem(Of Integer)(dr, "RuleSeconds", 0))

                                        Case Legacy4SeparationRulesEnum.srSongTitleYestTomSimTime
                                            Dim rule As SeparationRule = .GetRule(RuleBase.RuleNumberEnum.SongTitleAdjacentDaySeparation)
                                            If rule Is Nothing Then
                                                rule = New SeparationRule(RuleBase.RuleNumberEnum.SongTitleAdjacentDaySeparation)
                                                ruleSet.Rules.Add(rule)
                                            End If
                                            rule.IsBreakable = Not SafeItem(Of Boolean)(dr, "RuleEnforced", True)
                                            rule.Settings.Separation = TimeSpan.FromSeconds(SafeItem(Of Integer)(dr, "RuleSeconds", 0))


                                        Case Legacy4SeparationRulesEnum.srArtistSeparation
                                            ' ruleSet here is the same object that the With block
                                            ' refers to.
                                            Dim rule As SeparationRule = ruleSet.GetRule(RuleBase.RuleNumberEnum.SongArtistSeparation)
                                            If rule Is Nothing Then
                                                rule = New SeparationRule(RuleBase.RuleNumberEnum.SongArtistSeparation)
                                                ruleSet.Rules.Add(rule)
                                            End If
                                            rule.IsBreakable = Not SafeItem(Of Boolean)(dr, "RuleEnforced", True)
                                            rule.Settings.Separation = TimeSpan.FromSeconds(SafeItem(Of Integer)(dr, "RuleSeconds", 0))

                                        Case Legacy4SeparationRulesEnum.srArtistYestTomSimTime
                                            Dim rule As SeparationRule = ruleSet.GetRule(RuleBase.RuleNumberEnum.SongArtistAdjacentDaySeparation)
                                            If rule Is Nothing Then
                                                rule = New SeparationRule(RuleBase.RuleNumberEnum.SongArtistAdjacentDaySeparation)
                                                ruleSet.Rules.Add(rule)
                                            End If
                                            rule.IsBreakable = Not SafeItem(Of Boolean)(dr, "RuleEnforced", True)
                                            rule.Settings.Separation = TimeSpan.FromSeconds(SafeItem(Of Integer)(dr, "RuleSeconds", 0))

                                        ' Min/max rules, and the follow rules below, take only
                                        ' breakability from the row; RuleSeconds, RuleInfo1 and
                                        ' the extra seconds columns are not read for them.
                                        Case Legacy4SeparationRulesEnum.rnSongTypeMinMax, Legacy4SeparationRulesEnum.rnSongGenderMinMax,
                                             Legacy4SeparationRulesEnum.rnSongEraMinMax,
                                             Legacy4SeparationRulesEnum.rnLinkTypeMinMax, Legacy4SeparationRulesEnum.rnLinkGenderMinMax, Legacy4SeparationRulesEnum.rnLinkEraMinMax,
                                             Legacy4SeparationRulesEnum.rnStylesMinMax

                                            Dim ruleNum As RuleBase.RuleNumberEnum
                                            Select Case ruleNumber
                                                Case Legacy4SeparationRulesEnum.rnSongTypeMinMax
                                                    ruleNum = RuleBase.RuleNumberEnum.SongTypeMinMaxSep
                                                Case Legacy4SeparationRulesEnum.rnSongGenderMinMax
                                                    ruleNum = RuleBase.RuleNumberEnum.SongGenderMinMaxSep
                                                Case Legacy4SeparationRulesEnum.rnSongEraMinMax
                                                    ruleNum = RuleBase.RuleNumberEnum.SongEraMinMaxSep
                                                Case Legacy4SeparationRulesEnum.rnStylesMinMax
                                                    ruleNum = RuleBase.RuleNumberEnum.SongTagMax
                                                Case Legacy4SeparationRulesEnum.rnLinkTypeMinMax
                                                    ruleNum = RuleBase.RuleNumberEnum.LinkTypeMinMaxSep
                                                Case Legacy4SeparationRulesEnum.rnLinkGenderMinMax
                                                    ruleNum = RuleBase.RuleNumberEnum.LinkGenderMinMaxSep
                                                Case Legacy4SeparationRulesEnum.rnLinkEraMinMax
                                                    ruleNum = RuleBase.RuleNumberEnum.LinkEraMinMaxSep
                                                Case Else
                                                    GoTo notProcessed
                                            End Select

                                            ' If the set already holds a rule under this number
                                            ' that is not a MinMaxRule, CType throws, and the
                                            ' Catch returns a failed result.
                                            Dim rule As MinMaxRule = CType(ruleSet.GetRule(ruleNum), MinMaxRule)
                                            If rule Is Nothing Then
                                                rule = New MinMaxRule(ruleNum)
                                                ruleSet.Rules.Add(rule)
                                            End If
                                            rule.IsBreakable = Not SafeItem(Of Boolean)(dr, "RuleEnforced", True)

                                        Case Legacy4SeparationRulesEnum.rnSongTypeFollow, Legacy4SeparationRulesEnum.rnSongGenderFollow, Legacy4SeparationRulesEnum.rnSongEraFollow,
                                             Legacy4SeparationRulesEnum.rnLinkTypeFollow, Legacy4SeparationRulesEnum.rnLinkGenderFollow, Legacy4SeparationRulesEnum.rnLinkEraFollow

                                            Dim ruleNum As RuleBase.RuleNumberEnum
                                            Select Case ruleNumber
                                                Case Legacy4SeparationRulesEnum.rnSongTypeFollow
                                                    ruleNum = RuleBase.RuleNumberEnum.SongTypeFollow
                                                Case Legacy4SeparationRulesEnum.rnSongGenderFollow
                                                    ruleNum = RuleBase.RuleNumberEnum.SongGenderFollow
                                                Case Legacy4SeparationRulesEnum.rnSongEraFollow
                                                    ruleNum = RuleBase.RuleNumberEnum.SongEraFollow
                                                Case Legacy4SeparationRulesEnum.rnLinkTypeFollow
                                                    ruleNum = RuleBase.RuleNumberEnum.LinkTypeFollow
                                                Case Legacy4SeparationRulesEnum.rnLinkGenderFollow
                                                    ruleNum = RuleBase.RuleNumberEnum.LinkGenderFollow
                                                Case Legacy4SeparationRulesEnum.rnLinkEraFollow
                                                    ruleNum = RuleBase.RuleNumberEnum.LinkEraFollow
                                                Case Else
                                                    GoTo notProcessed
                                            End Select

                                            ' The same applies here: an existing rule of another
                                            ' type under this number makes CType throw.
                                            Dim rule As FollowRule = CType(ruleSet.GetRule(ruleNum), FollowRule)
                                            If rule Is Nothing Then
                                                rule = New FollowRule(ruleNum)
                                                ruleSet.Rules.Add(rule)
                                            End If
                                            rule.IsBreakable = Not SafeItem(Of Boolean)(dr, "RuleEnforced", True)
                                        ' srLinkSeparation only appears in the Link pass, because
                                        ' only the link filter includes it.
                                        Case Legacy4SeparationRulesEnum.srLinkSeparation
                                            Dim rule As SeparationRule = ruleSet.GetRule(RuleBase.RuleNumberEnum.LinkSeparation)
                                            If rule Is Nothing Then
                                                rule = New SeparationRule(RuleBase.RuleNumberEnum.LinkSeparation)
                                                ruleSet.Rules.Add(rule)
                                            End If
                                            rule.IsBreakable = Not SafeItem(Of Boolean)(dr, "RuleEnforced", True)
                                            rule.Settings.Separation = TimeSpan.FromSeconds(SafeItem(Of Integer)(dr, "RuleSeconds", 0))

                                        Case Else
                                            ' Unrecognised rule numbers are ignored without an
                                            ' error.
                                            GoTo notProcessed
                                    End Select
                                End With
                            End If
' The label sits at the end of the loop body, so each GoTo moves on to the next row.
notProcessed:
                        Loop
                    End Using
                End Using
            Next

            ' Success is returned only after the rows for both item types have been applied.
            Return New BooleanResult(True)

        Catch ex As Exception
            ' ReportError receives silentMode, and its returned text is carried in the failed
            ' result. Changes made to settings before the failure are not undone.
            Dim errText = ReportError("reading the Global Rules from the Myriad v4/SE database", ex, silentMode)
            Return New BooleanResult(False, errText)
        End Try
    End Function


End Class
End Namespace
