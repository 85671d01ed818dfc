Imports System.ComponentModel
Imports System.Data.SqlClient
Imports GaldeLio.Common5
Imports GaldeLio.MyriadDatabaseCore5.Schedule.Rules
Imports GaldeLio.MyriadMediaEngineCore5

Namespace Schedule

    Partial Public Class Storage
        Implements INotifyPropertyChanged

#Region "Station rules"

        ''' <summary>Fills the name, station and default flag of a StationRules row.</summary>
        Private Function FillStationRulesFromReader(info As StationRulesInformation, reader As SqlDataReader) As Boolean
            If info Is Nothing OrElse reader Is Nothing Then Return False
            With info
                .RulesReference = DatabaseFn.SafeItem(reader, "RulesReference", 0)
                .StationId = DatabaseFn.SafeItem(reader, "StationId", 0)
                .RulesName = DatabaseFn.SafeItem(reader, "RulesName", "")
                .IsDefault = DatabaseFn.SafeItem(reader, "IsDefault", False)
            End With
            Return info.RulesReference > 0
        End Function

        ''' <summary>Fills a StationRules row, its criteria coming from the JSON Settings column.</summary>
        Private Function FillStationRulesFromReader(rules As StationRules, reader As SqlDataReader) As Boolean
            ' The cast to the base type makes the call pick the StationRulesInformation overload;
            ' passing rules as it is would pick this same, more specific overload and recurse
            ' without end.
            If Not FillStationRulesFromReader(CType(rules, StationRulesInformation), reader) Then Return False
            ' Settings is applied only once the base fields have given a positive reference, so a
            ' row that fails that check never has its JSON applied.
            rules.SetSettingsJson(DatabaseFn.SafeItem(reader, "Settings", ""))
            Return True
        End Function

        ''' <summary>
        ''' Gives the rules criteria for every song and link attribute of the station (categories,
        ''' and the attribute types in use), and a rule set for every song and link category. New
        ''' category rule sets get the default rules when setToDefaults is set.
        ''' </summary>
        Private Sub EnsureStationRulesHasAllAttributes(rules As StationRules, schedulePlusEnabled As Boolean, setToDefaults As Boolean)
            ' Without rules or a database the method does nothing and reports nothing.
            If rules Is Nothing OrElse _MyriadDatabase Is Nothing Then Return
            ' Attributes are read under the station id that GetStationAttributesId returns, which
            ' can differ from rules.StationId.
            Dim attributesStationId = _MyriadDatabase.GetStationAttributesId(rules.StationId)
            ' Category is put first, and Union drops repeats, so Category is visited once even
            ' when GetAvailableAttributeTypes also returns it.
            Dim attributeTypes = {AttributeTypeInfo.AttributesTypeEnum.Category}.Union(GetAvailableAttributeTypes(schedulePlusEnabled, True)).ToList
            For Each itemType In {MyriadItemTypes.Song, MyriadItemTypes.Link}
                For Each attributeType In attributeTypes
                    Dim criteria = rules.Settings.GetAttributeTypeCriteria(itemType, attributeType)
                    Dim attributes = _MyriadDatabase.GetStationAttributes(attributesStationId, CType(itemType, MediaItemTypes), attributeType)
                    ' An attribute type with no attribute list is skipped, and its existing
                    ' criteria are left as they are.
                    If attributes Is Nothing Then Continue For
                    For Each attribute In attributes
                        ' Entries are only added, never replaced or removed, so criteria and rule
                        ' sets already present keep their settings, and entries for attributes no
                        ' longer listed stay.
                        If Not criteria.ContainsKey(attribute.AttributeNumber) Then
                            criteria.Add(attribute.AttributeNumber, New PerAttributeCriteria With {.AttributeNumber = attribute.AttributeNumber})
                        End If
                        If attributeType = AttributeTypeInfo.AttributesTypeEnum.Category Then
                            ' Song and link category rule sets are held in separate dictionaries,
                            ' each keyed by category number.
                            Dim sets = If(itemType = MyriadItemTypes.Song, rules.SongCategoriesRuleSet, rules.LinkCategoriesRuleSet)
                            If Not sets.ContainsKey(attribute.AttributeNumber) Then
                                ' A new set is created as a Standard set of this rules reference,
                                ' the same type and reference that WriteStationRules later stamps
                                ' on every category set.
                                Dim newSet As New RuleSet(itemType, RuleSet.SetTypeEnum.Standard, rules.RulesReference, attribute.AttributeNumber)
                                ' Without setToDefaults, the new set keeps whatever rules and
                                ' OverrideDefaultRules value its constructor gives it.
                                If setToDefaults Then
                                    newSet.SetToDefaults(itemType, schedulePlusEnabled)
                                    newSet.OverrideDefaultRules = True
                                End If
                                sets.Add(attribute.AttributeNumber, newSet)
                            End If
                        End If
                    Next
                Next
            Next
        End Sub

        ''' <summary>
        ''' The reference of the station's default rules (of its family station), 0 when there are
        ''' none or they cannot be read.
        ''' </summary>
        Public Function ReadDefaultStationRulesReference(stationId As Integer, silentMode As Boolean) As Integer
            ' 0 stands both for "no default rules" and for a failure, so callers cannot tell them
            ' apart.
            If _MyriadDatabase Is Nothing Then Return 0
            Dim stationDetails As StationInfo = _MyriadDatabase.GetStationInfo(stationId)
            ' The query runs against the family station, for example station 7 with
            ' FamilyStationId 3 is looked up under 3; when no station info is found, the given id
            ' is used.
            If stationDetails IsNot Nothing Then stationId = stationDetails.FamilyStationId
            Try
                Using connection As SqlConnection = _MyriadDatabase.GetNewDbConnection(False),
                      command As New SqlCommand("SELECT TOP 1 RulesReference FROM StationRules WHERE StationId=@StationId AND IsDefault=1 ORDER BY RulesReference", connection)
                    command.Parameters.AddWithValue("@StationId", stationId)
                    ' A query with no row gives Nothing, which the If turns into 0 before Val and
                    ' CInt convert the scalar.
                    Return CInt(Val(If(DatabaseFn.ExecuteScalarRetry(command, 5, 250), 0)))
                End Using
            Catch ex As Exception
                ReportError($"reading the default Station Rules reference for station {stationId}", ex, silentMode)
                Return 0
            End Try
        End Function

        ''' <summary>
        ''' Inserts or updates the StationRules row (a new one takes its reference from the
        ''' database), makes it the only default of its station when IsDefault is set, and rewrites
        ''' its category rule sets as Standard sets of the rules reference. All of it is one
        ''' transaction.
        ''' </summary>
        Public Function WriteStationRules(rules As StationRules, silentMode As Boolean) As Boolean
            If _MyriadDatabase Is Nothing OrElse rules Is Nothing Then Return False
            ' A reference that matches no row, such as 0 for new rules, inserts a row and returns
            ' its new identity, for example 42; the insert ignores @RulesReference. A matching
            ' reference updates that row and returns the reference unchanged.
            Const upsertSql As String = "
IF NOT EXISTS(SELECT TOP 1 1 FROM [StationRules] WHERE RulesReference=@RulesReference)
   BEGIN
     INSERT INTO [dbo].[StationRules] ([StationId],[RulesName],[IsDefault],[Settings])
     VALUES (@StationId, @RulesName, @IsDefault, @Settings)
     SELECT CAST(SCOPE_IDENTITY() AS int)
   END
ELSE
   BEGIN
     UPDATE [dbo].[StationRules] SET [StationId]=@StationId, [RulesName]=@RulesName, [IsDefault]=@IsDefault, [Settings]=@Settings
     WHERE RulesReference=@RulesReference
     SELECT @RulesReference
   END"
            Try
                ' The scope is created before the connection so that the work on the connection
                ' takes part in its transaction. Leaving without scope.Complete, through an early
                ' return or an exception, rolls back the upsert, the default flags and the
                ' rule-set rewrite together.
                Using scope = DatabaseFn.CreateTransactionScope(System.Transactions.IsolationLevel.ReadCommitted),
                      connection As SqlConnection = _MyriadDatabase.GetNewDbConnection(False)
                    Using command As New SqlCommand(upsertSql, connection)
                        command.Parameters.Add("@RulesReference", SqlDbType.Int).Value = rules.RulesReference
                        command.Parameters.Add("@StationId", SqlDbType.Int).Value = rules.StationId
                        ' A name of Nothing is stored as an empty string.
                        command.Parameters.Add("@RulesName", SqlDbType.NVarChar).Value = If(rules.RulesName, "")
                        command.Parameters.Add("@IsDefault", SqlDbType.Bit).Value = rules.IsDefault
                        command.Parameters.Add("@Settings", SqlDbType.NVarChar).Value = rules.GetSettingsJson
                        ' A missing or non-positive result counts as failure, and the return below
                        ' leaves the scope uncompleted.
                        Dim reference = CInt(Val(If(DatabaseFn.ExecuteScalarRetry(command, 5, 250), 0)))
                        If reference <= 0 Then
                            ReportError($"writing the Station Rules '{rules.RulesName}'", silentMode:=silentMode)
                            Return False
                        End If
                        ' The reference is stored back before the later steps, because the default
                        ' reset and the rule sets need it. rules keeps this reference even if the
                        ' transaction later rolls back.
                        rules.RulesReference = reference
                    End Using
                    ' Other rows are cleared only when this row is the default. Saving with
                    ' IsDefault off can leave the station with no default, and
                    ' ReadDefaultStationRulesReference then returns 0.
                    If rules.IsDefault Then
                        Using command As New SqlCommand("UPDATE [StationRules] SET IsDefault=0 WHERE StationId=@StationId AND RulesReference<>@RulesReference", connection)
                            command.Parameters.AddWithValue("@StationId", rules.StationId)
                            command.Parameters.AddWithValue("@RulesReference", rules.RulesReference)
                            DatabaseFn.ExecuteNonQueryRetry(command, 5, 250)
                        End Using
                    End If
                    ' Every Standard set of this reference is deleted before the current ones are
                    ' written, so categories removed from the dictionaries also leave
                    ' ScheduleRules.
                    Using command As New SqlCommand("DELETE FROM [ScheduleRules] WHERE StationId=@StationId AND SetType=@SetType AND SetReference=@SetReference", connection)
                        command.Parameters.AddWithValue("@StationId", rules.StationId)
                        command.Parameters.AddWithValue("@SetType", CInt(RuleSet.SetTypeEnum.Standard))
                        command.Parameters.AddWithValue("@SetReference", rules.RulesReference)
                        DatabaseFn.ExecuteNonQueryRetry(command, 5, 250)
                    End Using
                    Dim ruleSets As New List(Of RuleSet)
                    ' Each dictionary is paired with its item type, so a set is written as Song or
                    ' Link according to the dictionary that holds it.
                    For Each pair In {New KeyValuePair(Of MyriadItemTypes, Dictionary(Of Integer, RuleSet))(MyriadItemTypes.Song, rules.SongCategoriesRuleSet),
                                      New KeyValuePair(Of MyriadItemTypes, Dictionary(Of Integer, RuleSet))(MyriadItemTypes.Link, rules.LinkCategoriesRuleSet)}
                        For Each categorySet In pair.Value
                            With categorySet.Value
                                ' The caller's RuleSet objects are overwritten here so the rows
                                ' match their position. For example, a set under key 5 in
                                ' LinkCategoriesRuleSet is written as Link, Standard, this
                                ' reference and attribute 5, whatever it held before.
                                .ItemType = pair.Key
                                .SetType = RuleSet.SetTypeEnum.Standard
                                .SetReference = rules.RulesReference
                                .AttributeNumber = categorySet.Key
                            End With
                            ruleSets.Add(categorySet.Value)
                        Next
                    Next
                    ' The same connection is passed so the rule-set rows join the transaction; on
                    ' failure the scope is left uncompleted.
                    If Not WriteRuleSetsToConnection(rules.StationId, ruleSets, connection, silentMode) Then Return False
                    ' Complete only marks the transaction; it is committed when the scope is
                    ' disposed at the end of the Using.
                    scope.Complete()
                    Return True
                End Using
            Catch ex As Exception
                ReportError($"writing the Station Rules '{rules.RulesName}' to the database", ex, silentMode)
                Return False
            End Try
        End Function

#End Region

#Region "Clocks and assignments"

        ''' <summary>The reference, name, type, hour mode and rules of every clock of the station (-1: all stations).</summary>
        Public Async Function ReadClockInfosAsync(stationId As Integer, silentMode As Boolean) As Task(Of List(Of ClockInfo))
            ' Nothing is returned when there is no database or on error, and an empty list when
            ' the station has no clocks, so callers need to check for both.
            If _MyriadDatabase Is Nothing Then Return Nothing
            Try
                ' The StationId filter and its parameter are both added only when stationId is not
                ' -1. Clocks with a reference of 0 or less are never returned.
                Using connection As SqlConnection = Await _MyriadDatabase.GetNewDbConnectionAsync(False),
                      command As New SqlCommand("SELECT ClockReference,ClockName,Mode,Type,StationRulesReference FROM Clocks WHERE ClockReference>0" &
                                                If(stationId <> -1, " AND StationId=@StationId", "") & " ORDER BY ClockName", connection)
                    If stationId <> -1 Then command.Parameters.AddWithValue("@StationId", stationId)
                    Dim infos As New List(Of ClockInfo)
                    Using reader = Await DatabaseFn.ExecuteReaderRetryAsync(command, 5, 250)
                        While Await reader.ReadAsync
                            infos.Add(New ClockInfo With {
                                .ClockReference = DatabaseFn.SafeItem(reader, "ClockReference", 0),
                                .ClockName = DatabaseFn.SafeItem(reader, "ClockName", ""),
                                .HourMode = CType(DatabaseFn.SafeItem(reader, "Mode", CInt(Clock.AvailableHourModes.AutoFade)), Clock.AvailableHourModes),
                                .ClockType = CType(DatabaseFn.SafeItem(reader, "Type", 0), Clock.ClockTypeEnum),
                                .StationRulesReference = DatabaseFn.SafeItem(reader, "StationRulesReference", 0)})
                        End While
                    End Using
                    Return infos
                End Using
            Catch ex As Exception
                ReportError($"reading the Clocks of station {stationId}", ex, silentMode)
                Return Nothing
            End Try
        End Function

        ''' <summary>The first day (a Monday) of the week that clock assignments are stored in.</summary>
        Private Shared ReadOnly DefaultBaseWeekStart As New Date(2001, 1, 1)

        ''' <summary>The stored hour (HourDateTimeUtc) of a clock assignment: the UTC time of that local hour in the base week, day 0 being Monday.</summary>
        Public Shared Function GetHourDateTimeFromDayAndHour(dayNumber As Integer, hourNumber As Integer) As Date
            ' The day and hour are taken as local time and converted to UTC, so the stored value
            ' depends on the machine's offset in the base week. For example, at UTC+1, day 0 hour
            ' 9 is stored as 08:00 UTC of the base Monday. Out-of-range values roll over: hour 25
            ' gives 01:00 of the next day.
            Return Date.SpecifyKind(DefaultBaseWeekStart.AddDays(dayNumber).AddHours(hourNumber), DateTimeKind.Local).ToUniversalTime()
        End Function

        ''' <summary>The stored hour of the assignment that covers a local date and time: same weekday and hour in the base week.</summary>
        Public Shared Function ConvertHourDateTimeToDefaultBaseHourDateTime(hourDateTime As Date) As Date
            ' With Monday first, Weekday returns 1 for Monday through 7 for Sunday, so subtracting
            ' 1 gives days 0 to 6. Minutes and seconds are dropped, so Sunday 14:35 maps to day 6,
            ' hour 14.
            Return GetHourDateTimeFromDayAndHour(Weekday(hourDateTime, FirstDayOfWeek.Monday) - 1, hourDateTime.Hour)
        End Function

#End Region

#Region "Decks"

        ''' <summary>Fills a deck item from a MediaDeck row; StationId and ItemType are left to the caller.</summary>
        Public Shared Sub FillMediaDeckItemFromReader(reader As SqlDataReader, item As Media.MediaDeckItem)
            ' A missing reader or item leaves the call without effect or error.
            If reader Is Nothing OrElse item Is Nothing Then Return
            With item
                .MediaId = DatabaseFn.SafeItem(reader, "MediaId", 0)
                .CategoryIndex = DatabaseFn.SafeItem(reader, "CategoryIndex", 0)
                .CategoryNumber = DatabaseFn.SafeItem(reader, "CategoryNumber", 0)
                .Position = DatabaseFn.SafeItem(reader, "Position", 0)
                .CurTimesTested = DatabaseFn.SafeItem(reader, "CurTimesTested", 0)
                .AvgTimesTestedBeforeSchedule = DatabaseFn.SafeItem(reader, "AvgTimesTestedBeforeSchedule", 0)
                .NumTimesInAverage = DatabaseFn.SafeItem(reader, "NumTimesInAverage", 0)
            End With
        End Sub

        ''' <summary>The last position in a category's deck, 0 when it is empty and -1 when it cannot be read.</summary>
        Public Function ReadLastDeckPosition(stationId As Integer, itemType As MediaItemTypes, categoryNumber As Integer, silentMode As Boolean) As Integer
            ' -1 marks no database or a read failure, kept apart from 0 for an empty deck.
            If _MyriadDatabase Is Nothing Then Return -1
            Try
                Using connection As SqlConnection = _MyriadDatabase.GetNewDbConnection(False),
                      command As New SqlCommand("SELECT TOP 1 Position FROM MediaDeck WHERE StationId=@StationId AND ItemType=@ItemType AND CategoryNumber=@CategoryNumber ORDER BY Position DESC", connection)
                    command.Parameters.AddWithValue("@StationId", stationId)
                    command.Parameters.AddWithValue("@ItemType", CInt(itemType))
                    command.Parameters.AddWithValue("@CategoryNumber", categoryNumber)
                    ' An empty deck gives no row, so Nothing becomes 0; a deck whose highest
                    ' position is 0 also returns 0.
                    Return CInt(Val(If(DatabaseFn.ExecuteScalarRetry(command, 5, 250), 0)))
                End Using
            Catch ex As Exception
                ReportError($"reading the last deck position of category {categoryNumber}", ex, silentMode)
                ' Any exception, including one from opening the connection, is reported and
                ' returns -1.
                Return -1
            End Try
        End Function

#End Region

    End Class

End Namespace
