' Saves and prepares station scheduling data in SQL Server. A clock assignment set is written in
' one transaction: its header row is inserted or updated, the reference that comes back is used to
' delete the set's old hourly items, and the current items are inserted again. Commit happens only
' after every step succeeds. Log item titles are derived from item content according to item type.
' Rule rows are turned into typed rule objects, rule sets are written as rows over a connection
' the caller supplies, and a new StationRules can be built with optional default weightings.
Imports System.ComponentModel
Imports System.Data.Common
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic.ControlChars
Imports GaldeLio.Common5
Imports GaldeLio.Multimedia5
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadDatabaseCore5.Schedule.Rules
Imports GaldeLio.MyriadMediaEngineCore5

Namespace Schedule
Partial Public Class Storage
    Implements INotifyPropertyChanged

#Region "Clock assignments"

    ''' <summary>
    ''' Upsert keyed on SetReference. When no row has that reference, a new set is inserted and its
    ''' identity is returned as int. Otherwise the row is updated and the same reference is
    ''' returned. Either way the scalar is the set's reference, which the caller reads as its
    ''' result.
    ''' </summary>
    Private Const WRITE_CLOCK_ASSIGNMENT_SQL = "
IF NOT EXISTS(SELECT TOP 1 1 FROM [ClockAssignmentSets] WHERE SetReference=@SetReference  )
   BEGIN 
     INSERT INTO [dbo].[ClockAssignmentSets]
           ([SetName]
           ,[StationId]
           ,[IsDefault])
     VALUES
           (@SetName
           ,@StationId
           ,@IsDefault)
     SELECT CAST(SCOPE_IDENTITY() AS int)
   END
ELSE
   BEGIN
        UPDATE [dbo].[ClockAssignmentSets]
            SET [SetName] = @SetName 
               ,[StationId] = @StationId
               ,[IsDefault] = @IsDefault
        WHERE SetReference=@SetReference 
      SELECT @SetReference
   END
"

    ''' <summary>
    ''' Returns True only after the header and all items are committed. Every failure path reports
    ''' through ReportError (silenced when silentMode is set) and returns False, leaving the
    ''' database unchanged.
    ''' </summary>
    Public Function WriteClockAssignmentSet(assignmentSet As ClockAssignmentSet, silentMode As Boolean) As Boolean
        Const METHOD_NAME = "WriteClockAssignmentSet"
        Const MAX_RETRIES = 5
        Const RETRY_DELAY_MS = 250

        ' A missing set cannot be written, so the method returns before any connection or
        ' transaction is created.
        If assignmentSet Is Nothing Then
            MethodReturn("No Hour assignments object", METHOD_NAME)
            Return False
        End If

        Try
            ' Commands on the connection opened inside this scope enlist in its transaction.
            ' Leaving the scope through any Return before scope.Complete() rolls back the header
            ' upsert, the delete and any inserted items together.
            Using scope = DatabaseFn.CreateTransactionScope(System.Transactions.IsolationLevel.ReadCommitted)
                Try
                    ' The connection is opened inside the scope so that it joins the ambient
                    ' transaction.
                    Using cn = _MyriadDatabase.GetNewDbConnection(False)
                        With assignmentSet
                            ' A blank name is replaced on the caller's object itself, so the
                            ' caller sees "Untitled Set" afterwards.
                            If String.IsNullOrWhiteSpace(.SetName) Then
                                .SetName = "Untitled Set"
                            End If
                            Append(String.Format("Trying to update Clock Assignment Set'{0}'", .SetName))

                            Using cmd = New SqlCommand(WRITE_CLOCK_ASSIGNMENT_SQL, cn)
                                ' A set that has never been saved carries SetReference 0, which
                                ' sends the SQL down its insert path.
                                cmd.Parameters.Add("@SetReference", SqlDbType.Int).Value = .SetReference
                                cmd.Parameters.Add("@StationId", SqlDbType.Int).Value = .StationId
                                cmd.Parameters.Add("@SetName", SqlDbType.NVarChar).Value = .SetName
                                cmd.Parameters.Add("@IsDefault", SqlDbType.Bit).Value = .IsDefault

                                Try
                                    ' The scalar is the set's reference from either branch of the
                                    ' upsert, retried up to MAX_RETRIES times.
                                    Dim result = CInt(DatabaseFn.ExecuteScalarRetry(cmd, MAX_RETRIES, 10))
                                    ' A zero result means no usable reference came back, and the
                                    ' write stops before any items are touched.
                                    If result = 0 Then
                                        Append("failed to update/insert Clock assignment set somehow")
                                        ReportError($"adding the new Clock assignment set '{ .SetName }' to the database", silentMode:=silentMode)
                                        MethodReturn("Failed to write", METHOD_NAME)
                                        Return False
                                    End If
                                    ' For a new set the returned identity is copied onto the
                                    ' object before items are written, so the items point at the
                                    ' new row. Example: a new set comes back as 42, so
                                    ' SetReference becomes 42 and every item row is inserted with
                                    ' 42.
                                    If .SetReference = 0 Then
                                        'newly created Set
                                        .SetReference = result

                                    End If
                                    'now delete all the old assignments
                                    Using deleteCmd = New SqlCommand("DELETE FROM [ClockAssignmentSetItems] WHERE SetReference=@SetReference", cn)
                                        ' Removing every existing item first makes the write
                                        ' replace the stored list rather than merge with it.
                                        ' Assignments removed in memory therefore disappear from
                                        ' the table too.
                                        deleteCmd.Parameters.AddWithValue("@SetReference", .SetReference)
                                        Try
                                            DatabaseFn.ExecuteNonQueryRetry(deleteCmd, MAX_RETRIES, 10)
                                        Catch ex As Exception
                                            ReportError($"deleting all old Clock Assignments from the database for the Set '{ .SetName }", ex, silentMode)
                                            Return False
                                        End Try
                                    End Using

                                    ' A single parameterised insert is reused for every item; only
                                    ' the hour and clock values change between executions.
                                    Dim sql = "INSERT INTO [dbo].[ClockAssignmentSetItems]
                                                           ([SetReference],[HourDateTimeUtc],[ClockReference])
                                                        VALUES
                                                           (@SetReference, @HourDateTimeUtc, @ClockReference)"

                                    Using addCmd = New SqlCommand(sql, cn)
                                        ' This reads SetReference after the assignment above, so a
                                        ' newly inserted set's identity is used rather than 0.
                                        addCmd.Parameters.Add("@SetReference", SqlDbType.Int).Value = assignmentSet.SetReference
                                        addCmd.Parameters.Add("@HourDateTimeUtc", SqlDbType.DateTime)
                                        addCmd.Parameters.Add("@ClockReference", SqlDbType.Int)

                                        ' The loop is 1-based and indexes with i - 1, covering
                                        ' each item exactly once.
                                        For i = 1 To .ClockAssignmentItems.Count
                                            With .ClockAssignmentItems(i - 1)
                                                ' Hours with ClockReference 0 have no clock assigned
                                                ' and get no row, because the old rows were already
                                                ' deleted above.
                                                If .ClockReference = 0 Then
                                                    'do nothing
                                                Else
                                                    addCmd.Parameters("@HourDateTimeUtc").Value = .HourDateTimeUtc
                                                    addCmd.Parameters("@ClockReference").Value = .ClockReference
                                                    Try
                                                        ' A failed item is reported and the write stops.
                                                        ' Returning skips scope.Complete(), so nothing
                                                        ' is committed.
                                                        Dim NumRowsChanged As Boolean = DatabaseFn.ExecuteNonQueryRetry(addCmd, MAX_RETRIES, RETRY_DELAY_MS)
                                                    Catch ex As Exception
                                                        ReportError($"adding Assignment for {.HourDateTimeUtc} to '{assignmentSet.SetName}'", ex, silentMode:=silentMode)
                                                        Return False
                                                    End Try
                                                End If
                                            End With
                                        Next
                                    End Using

                                    ' Completing the scope commits the transaction when it is
                                    ' disposed. IsEdited is cleared only after this point, so a
                                    ' failed write leaves the set marked as edited.
                                    scope.Complete()
                                    assignmentSet.IsEdited = False
                                    MethodReturn("Success", METHOD_NAME)
                                    Return True

                                Catch ex As Exception
                                    ' Catches failures from the upsert or anything else not
                                    ' handled by the inner catches. The return skips Complete, so
                                    ' the transaction rolls back.
                                    ReportError($"adding the new Clock Assignment Set '{.SetName}' to the database", ex, silentMode)
                                    MethodReturn("Failed to write (with exception)", METHOD_NAME)
                                    Return False
                                End Try
                            End Using
                        End With
                    End Using

                Catch ex As Exception
                    ' Catches failures in opening the connection or in the With block outside the
                    ' command's own handler.
                    ReportError($"getting an Async connection to the database to write the Clock Assignment Set '{ assignmentSet.SetName }'", ex, silentMode:=silentMode)
                    MethodReturn("Failed", METHOD_NAME)
                    Return False
                End Try
            End Using
        Catch ex As Exception
            ' Catches failures in creating the transaction scope itself.
            ReportError($"creating a connection to the database to save the Clock Assignment Set '{assignmentSet.SetName}'", ex, silentMode:=silentMode)
            MethodReturn("Failed", METHOD_NAME)
            Return False
        End Try

    End Function

#End Region

    ''' <summary>
    ''' Sets ItemTitle from the item's content for message, generic text, line and audio clock
    ''' items. Items of any other type keep their current title.
    ''' </summary>
    Public Sub UpdateClockLineTitle(stationId As Integer, item As LogItem)
        With item
            Select Case .ItemType
                Case MediaItemTypes.Message
                    'scrub the title line removing everything after the first carriage return/ newline
                    Dim title = .InformationString(1)
                    ' CRLF and lone CR are both turned into LF, so the single-character split
                    ' below finds the first line whatever line endings were used.
                    title = Replace(title, CR & LF, LF)
                    title = Replace(title, CR, LF)
                    ' Text longer than 254 characters is cut to 250 and given "...", so the result
                    ' is 253 characters. For example, 300 characters become 253.
                    If Len(title) > 254 Then
                        title = Left(title, 250) & "..."
                    End If
                    ' Takes field 1 of the text split on LF, which is the first line.
                    .ItemTitle = ModGeneral.ParseLine(title, 1, LF, 0, True, True)
                Case MediaItemTypes.GenericTextItem
                    'scrub the title line removing everything after the first carriage return/ newline
                    Dim noteItem = .Notes.FirstOrDefault(Function(i) i.NoteType = NoteType.NotesTypeEnum.ItemDescriptionNote)
                    If noteItem Is Nothing Then
                        .ItemTitle = ""
                    Else
                        Dim title = noteItem.Notes
                        title = Replace(title, CR & LF, LF)
                        title = Replace(title, CR, LF)
                        If Len(title) > 254 Then
                            title = Left(title, 250) & "..."
                        End If
                        .ItemTitle = ModGeneral.ParseLine(title, 1, LF, 0, True, True)
                    End If
                Case MediaItemTypes.Line
                    Dim info = ""
                    ' Line items read as "Line" followed by the first information value, then the
                    ' state word.
                    info &= $"Line {.Information(1)}"

                    ' Enum.Parse throws if the second information value is not a name or number of
                    ' HardwareLineStateEnum. The method catches nothing, so the exception reaches
                    ' the caller.
                    Dim state = CType(System.Enum.Parse(GetType(HardwareLineStateEnum), .Information(2)), HardwareLineStateEnum)
                    Select Case state
                        Case HardwareLineStateEnum.Open
                            info &= " Off"

                        Case HardwareLineStateEnum.Closed
                            info &= " On"

                        Case Else
                            info &= " " & EnumDescription(state)

                    End Select

                    .ItemTitle = info
                Case MyriadItemTypes.AudioClock
                    ' A clock reference above zero is looked up by name. Zero or less leaves the
                    ' title empty.
                    If .Information(1) > 0 Then
                        Dim ClockName = ReadClockName(.Information(1), True)
                        ' An empty name means the lookup found nothing, so the title says which
                        ' clock reference was not found, e.g. "Clock 7 not found.".
                        If ClockName > "" Then
                            .ItemTitle = ClockName
                        Else
                            .ItemTitle = $"Clock {.Information(1)} not found."
                        End If
                    Else
                        .ItemTitle = ""
                    End If
            End Select
        End With
    End Sub

#Region "Rules and Criteria reading and writing"

    ''' <summary>
    ''' Reads settings for a specific rule from a SQL table.
    ''' expects the following fields: Ruleindex [int], RuleNumber [int], IsBreakable [bit] OPTIONAL, Settings [string] OPTIONAL
    ''' </summary>
    ''' <param name="reader"></param>
    ''' <returns></returns>
    Private Function ReadRuleFromReader(reader As SqlDataReader) As RuleBase
        ' A missing reader yields no rule rather than an exception.
        If reader Is Nothing Then
            Return Nothing
        End If

        Dim newRule As RuleBase = Nothing
        ' When the RuleNumber column is missing, the value falls back to NoRules. NoRules, like
        ' any number not listed below, matches no case, so the function returns Nothing.
        Dim ruleNumber As RuleBase.RuleNumberEnum = SafeItem(reader, "RuleNumber", RuleBase.RuleNumberEnum.NoRules)
        Select Case ruleNumber
            Case RuleBase.RuleNumberEnum.LinkSeparation,
            RuleBase.RuleNumberEnum.SongSeparation, RuleBase.RuleNumberEnum.SongTitleSeparation,
            RuleBase.RuleNumberEnum.SongTitleAdjacentDaySeparation, RuleBase.RuleNumberEnum.SongArtistSeparation, RuleBase.RuleNumberEnum.SongArtistAdjacentDaySeparation,
            RuleBase.RuleNumberEnum.SongArtistGroupSeparation, RuleBase.RuleNumberEnum.SongArtistGroupAdjacentDaySeparation,
            RuleBase.RuleNumberEnum.SongAlbumSeparation
                ' Each separation rule number shares one class, and the number passed in tells the
                ' instances apart.
                newRule = New SeparationRule(ruleNumber)

            Case RuleBase.RuleNumberEnum.LinkCategoryMinMaxSep, RuleBase.RuleNumberEnum.LinkTypeMinMaxSep,
            RuleBase.RuleNumberEnum.LinkGenderMinMaxSep, RuleBase.RuleNumberEnum.LinkEraMinMaxSep,
            RuleBase.RuleNumberEnum.SongCategoryMinMaxSep, RuleBase.RuleNumberEnum.SongTypeMinMaxSep,
            RuleBase.RuleNumberEnum.SongGenderMinMaxSep, RuleBase.RuleNumberEnum.SongEraMinMaxSep,
            RuleBase.RuleNumberEnum.SongTagMax, RuleBase.RuleNumberEnum.LinkTagMax
                ' Category, type, gender and era min/max rules and both tag-max rules share
                ' MinMaxRule.
                newRule = New MinMaxRule(ruleNumber)
            Case RuleBase.RuleNumberEnum.LinkTypeFollow,
            RuleBase.RuleNumberEnum.LinkGenderFollow, RuleBase.RuleNumberEnum.LinkEraFollow,
            RuleBase.RuleNumberEnum.SongTypeFollow, RuleBase.RuleNumberEnum.SongGenderFollow, RuleBase.RuleNumberEnum.SongEraFollow
                ' Follow rules exist only for type, gender and era, for both links and songs.
                newRule = New FollowRule(ruleNumber)
        End Select
        If newRule IsNot Nothing Then
            ' The rule's own IsBreakable default is passed as the fallback, so a row without that
            ' column keeps the class default. Settings falls back to an empty string before it is
            ' parsed by the rule.
            newRule.IsBreakable = SafeItem(reader, "IsBreakable", newRule.IsBreakable)
            newRule.SetSettings(SafeItem(reader, "Settings", ""))
        End If
        Return newRule

    End Function

    ''' <summary>
    ''' Inserts one row per rule for each overriding rule set, using the caller's connection. A
    ''' missing connection returns False and a missing list returns True. The first failed insert is
    ''' reported and returns False, leaving any earlier rows in place.
    ''' </summary>
    Private Function WriteRuleSetsToConnection(stationId As Integer, ruleSets As List(Of RuleSet), cn As SqlConnection, silentMode As Boolean) As Boolean
        If cn Is Nothing Then Return False
        If ruleSets Is Nothing Then Return True

        Dim sql = "INSERT INTO [dbo].[ScheduleRules] 
                                       ([StationId],[ItemType],[SetType],[SetReference],[AttributeNumber],[RuleIndex],[RuleNumber],[IsBreakable],[Settings])
                                 VALUES
                                       (@StationId, @ItemType, @SetType, @SetReference, @AttributeNumber, @RuleIndex, @RuleNumber, @IsBreakable, @Settings)"
        ' Every parameter is declared once with a placeholder value and then overwritten for each
        ' row, so one command serves the whole loop.
        Using cmd = New SqlCommand(sql, cn)
            'fill in non-changing parameters
            cmd.Parameters.AddWithValue("@StationId", stationId)
            cmd.Parameters.AddWithValue("@ItemType", 0)
            cmd.Parameters.AddWithValue("@SetType", 0)
            cmd.Parameters.AddWithValue("@SetReference", 0)
            cmd.Parameters.AddWithValue("@AttributeNumber", 0)
            cmd.Parameters.AddWithValue("@RuleIndex", 0)
            cmd.Parameters.AddWithValue("@RuleNumber", 0)
            cmd.Parameters.Add("@IsBreakable", SqlDbType.Bit).Value = 0
            cmd.Parameters.Add("@Settings", SqlDbType.NVarChar).Value = ""

            For Each ruleSet In ruleSets
                With ruleSet
                    ' Sets that do not override the defaults are not stored.
                    If Not ruleSet.OverrideDefaultRules Then Continue For

                    cmd.Parameters("@ItemType").Value = .ItemType
                    cmd.Parameters("@SetType").Value = .SetType
                    cmd.Parameters("@SetReference").Value = .SetReference
                    cmd.Parameters("@attributeNumber").Value = .AttributeNumber

                    ' An overriding set with no rules is still written, as a single NoRulesRule
                    ' row with RuleIndex 0. This keeps a record that the set overrides the
                    ' defaults with nothing.
                    If ruleSet.Rules.Count = 0 Then
                        'we have to write a NoRules
                        Dim noRuleItem = New NoRulesRule()
                        cmd.Parameters("@RuleIndex").Value = 0
                        cmd.Parameters("@RuleNumber").Value = noRuleItem.RuleNumber
                        cmd.Parameters("@IsBreakable").Value = noRuleItem.IsBreakable
                        ' A null settings string from GetSettings is stored as an empty string.
                        cmd.Parameters("@Settings").Value = If(noRuleItem.GetSettings(), "")
                        Try
                            Dim rowsChanged As Boolean = DatabaseFn.ExecuteNonQueryRetry(cmd, 5, 250)
                        Catch ex As Exception
                            ReportError($"adding {EnumDescription(ruleSet.SetType)} Rule for {ruleSet.SetReference} ", ex, silentMode:=silentMode)
                            Return False
                        End Try
                    Else

                        ' RuleIndex is the rule's 1-based position in the list, so three rules are
                        ' stored with indexes 1, 2 and 3. This keeps them apart from the 0 used
                        ' for the NoRules row.
                        For i = 1 To ruleSet.Rules.Count
                            Dim rule = ruleSet.Rules(i - 1)

                            cmd.Parameters("@RuleIndex").Value = i
                            cmd.Parameters("@RuleNumber").Value = rule.RuleNumber
                            cmd.Parameters("@IsBreakable").Value = rule.IsBreakable
                            cmd.Parameters("@Settings").Value = rule.GetSettings()
                            Try
                                Dim rowsChanged As Boolean = DatabaseFn.ExecuteNonQueryRetry(cmd, 5, 250)
                            Catch ex As Exception
                                ReportError($"adding {EnumDescription(ruleSet.SetType)} Rule for {ruleSet.SetReference} ", ex, silentMode:=silentMode)
                                Return False
                            End Try

                        Next
                    End If
                End With
            Next
            ' Reached only when every insert succeeded, including when no set overrides the
            ' defaults.
            Return True
        End Using

    End Function

    ''' <summary>
    ''' Builds rules for a station in memory without writing anything. The result is Nothing when no
    ''' database is attached.
    ''' </summary>
    Public Function GetNewStationRules(stationId As Integer, schedulePlusEnabled As Boolean, setToDefaults As Boolean) As StationRules
        If _MyriadDatabase Is Nothing Then Return Nothing

        Dim rules = New StationRules()

        With rules
            .StationId = stationId
            ' Fills in every attribute the station needs before defaults are applied, so the loops
            ' below find their criteria.
            EnsureStationRulesHasAllAttributes(rules, schedulePlusEnabled, setToDefaults)
            If setToDefaults Then
                'set some useful defaults

                For Each ruleset In .Settings.SongCategoryCriteria
                    ' Only categories that currently have schedulable songs get weighting 50.
                    ' Empty categories keep whatever EnsureStationRulesHasAllAttributes gave them.
                    If GetSchedulableItemCountInCategory(stationId, MediaItemTypes.Song, ruleset.Key) > 0 Then
                        'apply this criteria if there are songs in this category

                        ruleset.Value.Weighting = 50
                    End If
                Next

                ' Link categories follow the same rule as song categories, counting schedulable
                ' links instead.
                For Each ruleset In .Settings.LinkCategoryCriteria
                    If GetSchedulableItemCountInCategory(stationId, MediaItemTypes.Link, ruleset.Key) > 0 Then
                        'there are schedulable items in this category

                        ruleset.Value.Weighting = 50
                    End If
                Next


                ' Songs and links have every available attribute criterion marked as allowed,
                ' except Eras.
                Dim ItemTypesToReset As MyriadItemTypes() = {MediaItemTypes.Song, MediaItemTypes.Link}
                For Each itemType In ItemTypesToReset
                    For Each attrib In GetAvailableAttributeTypes(schedulePlusEnabled, False)
                        'all of these should be always allowed, not changed by rules
                        If attrib = AttributeTypeInfo.AttributesTypeEnum.Eras Then Continue For

                        Dim criteria = .Settings.GetAttributeTypeCriteria(itemType, attrib)
                        ' Attribute types that have no criteria for this item type are skipped.
                        If criteria Is Nothing OrElse criteria.Count = 0 Then Continue For
                        For Each criterion In criteria.Values
                            criterion.AttributeIsAllowed = True
                        Next
                    Next
                Next
            End If

        End With

        Return rules

    End Function

#End Region

End Class
End Namespace
