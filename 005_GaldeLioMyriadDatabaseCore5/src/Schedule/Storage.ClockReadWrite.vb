' Reads clocks and their per-category scheduling rules from SQL Server, and writes clocks inside a
' transaction. ReadClockByName finds a ClockReference by station and name and passes it to
' ReadClock. FillClockFromReader builds a Clock from one reader row, then
' PopulateClockWithAttributes merges in the station's current category counts.
' ReadClockScheduleRulesFromConnection fills the clock's song and link rule dictionaries, keyed by
' attribute number, from the ScheduleRules table. Failures go to ReportError with the caller's
' silentMode flag and come back as False or Nothing rather than as exceptions.
Imports System.ComponentModel
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Runtime.CompilerServices
Imports System.Transactions
Imports GaldeLio.Common5.LinqExtensions
Imports GaldeLio.MyriadDatabaseCore5.Schedule.Conditions
Imports GaldeLio.MyriadDatabaseCore5.Schedule.Rules
Imports GaldeLio.MyriadMediaEngineCore5
Imports Newtonsoft.Json
Imports XDSearchTermOperators = GaldeLio.MyriadMediaEngineCore5.SearchTermOperators

Namespace Schedule
    Partial Public Class Storage
        Implements INotifyPropertyChanged

#Region "SCHEDULER RULES"
        ''' <summary>
        ''' newClock must already carry StationId and ClockReference, because both are query keys.
        ''' Rule sets already in newClock's dictionaries are reused and appended to, not replaced.
        ''' Songs are read before links, so a failure on links returns False with the song rules
        ''' already loaded.
        ''' </summary>
        Private Function ReadClockScheduleRulesFromConnection(cn As SqlConnection, newClock As Clock, silentMode As Boolean) As Boolean

            For Each ItemType In {MyriadItemTypes.Songs, MyriadItemTypes.Links}
                ' Sorting by AttributeNumber groups each category's rows together, so the rule set
                ' only has to be looked up when the number changes. RuleIndex keeps the rules of
                ' one category in their stored order.
                Using cmdLoadRules As New SqlCommand("SELECT * FROM ScheduleRules WHERE StationId=@stationId AND itemType=@itemType AND setType=@setType AND setReference=@setReference ORDER BY AttributeNumber,RuleIndex", cn)
                    cmdLoadRules.Parameters.AddWithValue("@stationId", newClock.StationId)
                    cmdLoadRules.Parameters.AddWithValue("@itemType", CInt(ItemType))
                    cmdLoadRules.Parameters.AddWithValue("@setType", 2001)
                    cmdLoadRules.Parameters.AddWithValue("@setReference", newClock.ClockReference)
                    Try
                        Dim currentCategoryRule As Rules.RuleSet = Nothing
                        Using rdrRules As SqlDataReader = ExecuteReaderRetry(cmdLoadRules, 5, 250)
                            While rdrRules.Read
                                Dim attributeNumber As Integer = SafeItem(Of Integer)(rdrRules, "attributeNumber", 0)
                                'if we have changed attributenumber, try to get our corresponding ruleset...
                                If currentCategoryRule Is Nothing OrElse currentCategoryRule.AttributeNumber <> attributeNumber Then

                                    ' A category with no rule set yet gets a new ClockCategory
                                    ' set, registered in the clock at once so later rows for the
                                    ' same attribute number find it.
                                    Select Case ItemType
                                        Case MyriadItemTypes.Links
                                            If newClock.LinkCategoryRules.TryGetValue(attributeNumber, currentCategoryRule) = False Then

                                                currentCategoryRule = New RuleSet(CType(ItemType, MediaItemTypes),
                                                                                  Rules.RuleSet.SetTypeEnum.ClockCategory,
                                                                                  newClock.ClockReference,
                                                                                  attributeNumber)
                                                newClock.LinkCategoryRules.Add(attributeNumber, currentCategoryRule)

                                            End If
                                        Case MyriadItemTypes.Songs
                                            If newClock.SongCategoryRules.TryGetValue(attributeNumber, currentCategoryRule) = False Then

                                                currentCategoryRule = New RuleSet(CType(ItemType, MediaItemTypes),
                                                                                  Rules.RuleSet.SetTypeEnum.ClockCategory,
                                                                                  newClock.ClockReference,
                                                                                  attributeNumber)
                                                newClock.SongCategoryRules.Add(attributeNumber, currentCategoryRule)

                                            End If
                                    End Select

                                End If

                                If currentCategoryRule IsNot Nothing Then

                                    ' Any row that yields a rule marks the set as overriding the
                                    ' defaults, even a NoRulesRule. A NoRulesRule drops the rules
                                    ' gathered so far for that category. For rows A, NoRules, B
                                    ' the set ends with only [B] and OverrideDefaultRules True.
                                    Dim theNewRule As Rules.RuleBase = ReadRuleFromReader(rdrRules)
                                    If theNewRule IsNot Nothing Then
                                        currentCategoryRule.OverrideDefaultRules = True
                                        If TypeOf theNewRule Is NoRulesRule Then
                                            currentCategoryRule.Rules.Clear()
                                        Else
                                            currentCategoryRule.Rules.Add(theNewRule)
                                        End If
                                    End If

                                End If
                            End While
                        End Using
                    Catch ex As Exception
                        ' Stops at the first failing item type; the Using blocks still dispose the
                        ' reader and command.
                        ReportError($"reading {EnumFunctions.EnumDescription(ItemType)} Category Rules for Clock {newClock.ClockName}", ex, silentMode)
                        Return False
                    End Try
                End Using
            Next

            Return True
        End Function
#End Region
#Region "READ/WRITE Clocks"
        ''' <summary>
        ''' Builds one clock line from the current row. A missing column falls back to the default
        ''' passed to SafeItem, and ChainType falls back to Auto.
        ''' </summary>
        Private Function FillClockLineFromReader(reader As SqlDataReader, silentMode As Boolean) As LogItem
            Dim outputVal As New LogItem With {.ItemType = SafeItem(Of MyriadItemTypes)(reader, "Type", 0),
                                               .ChainType = SafeItem(Of LogItemChainTypeEnum)(reader, "ChainType", LogItemChainTypeEnum.Auto)}

            With outputVal
                .MediaId = SafeItem(Of Integer)(reader, "MediaId", 0)
                .ItemReference = SafeItem(Of String)(reader, "ItemReference", Nothing)
                ' An empty reference becomes Nothing, so callers only need to test for one "no
                ' reference" case.
                If .ItemReference = "" Then .ItemReference = Nothing
                ' The length is stored in seconds, so 185.5 gives 3 minutes 5.5 seconds.
                .ReferenceLength = TimeSpan.FromSeconds(SafeItem(Of Double)(reader, "ReferenceLength", 0))
                ' DateTime.MinValue stands for "no date". A real value is marked as UTC, because
                ' the reader returns it with an unspecified kind.
                Dim dtTmp As DateTime = SafeItem(Of DateTime)(reader, "ReferenceDateUtc", DateTime.MinValue)
                If dtTmp > DateTime.MinValue Then .ReferenceDateTimeUtc = DateTime.SpecifyKind(dtTmp, DateTimeKind.Utc)
                ' Information slots 1 to 6 each get a type-dependent default. Songs, ID cards and
                ' links default slots 2 to 6 to -1. Jingles and advertisements default only slot 2
                ' to -1, and every other case defaults to 0. For example, a jingle missing slot 3
                ' reads 0.
                For i As Integer = 1 To 6

                    Dim defaultValue As Integer = 0
                    Select Case .ItemType
                        Case MediaItemTypes.Songs, MediaItemTypes.IDCards, MediaItemTypes.Links
                            defaultValue = If(i >= 2 And i <= 6, -1, 0)
                        Case MediaItemTypes.Jingles, MediaItemTypes.Advertisements
                            defaultValue = If(i = 2, -1, 0)
                    End Select
                    .Information(i) = SafeItem(Of Single)(reader, "Information" & i.ToString, defaultValue)
                    .InformationString(i) = SafeItem(Of String)(reader, "InformationString" & i.ToString, "")
                Next
            End With

            ' The Settings JSON is optional. VB string comparison treats Nothing like "", so both
            ' skip this block.
            Dim clientSettingsString As String = SafeItem(Of String)(reader, "Settings", Nothing)
            If clientSettingsString > "" Then
                Try
                    ' Settings are applied after the column values, so they can change what was
                    ' just read. A malformed value is ignored and the line keeps its column
                    ' values.
                    Dim settings As ClockItemSettings = JsonConvert.DeserializeObject(Of ClockItemSettings)(clientSettingsString)
                    If settings IsNot Nothing Then settings.SetIntoLogItem(outputVal)
                Catch ex As Exception
                    'too bad
                End Try
            End If
            Return outputVal
        End Function

        ''' <summary>
        ''' Returns Nothing without touching the database when there is no database object, the
        ''' station id is negative or the name is blank.
        ''' </summary>
        Public Function ReadClockByName(stationId As Integer, clockName As String, silentMode As Boolean) As Clock
            If _MyriadDatabase Is Nothing Then Return Nothing
            If stationId < 0 Then Return Nothing
            If String.IsNullOrWhiteSpace(clockName) Then Return Nothing

            Try
                Using cn As SqlConnection = _MyriadDatabase.GetNewDbConnection(False)
                    Using cmd As New SqlCommand("SELECT ClockReference FROM Clocks " +
                                                "WHERE StationId=@stationId AND ClockName=@clockName ",
                                                cn)
                        cmd.Parameters.AddWithValue("@stationId", stationId)
                        cmd.Parameters.AddWithValue("@clockName", clockName)
                        Try
                            Dim clockReference As Integer = CInt(ExecuteScalarRetry(cmd, 5, 250))
                            ' Category data comes from the station id returned by
                            ' GetStationAttributesId, which need not equal stationId.
                            Return ReadClock(clockReference, _MyriadDatabase.GetStationAttributesId(stationId), False, silentMode)
                        Catch ex As Exception
                            ReportError($"reading Clock by name '{clockName}'", ex, silentMode)
                            Return Nothing
                        End Try
                    End Using
                End Using
            Catch ex As Exception
                ' Catches failures in creating the connection; the inner handler covers the query
                ' and the clock read.
                ReportError($"getting an asynchronous connection to the database to read the Clock '{clockName}'", ex, silentMode)
                Return Nothing
            End Try

        End Function

        ''' <summary>
        ''' Builds a Clock from the current row of a Clocks query. It then adds category weightings
        ''' for attributesStationId, so the clock's counts match the current library.
        ''' </summary>
        Private Function FillClockFromReader(reader As SqlDataReader,
                                             attributesStationId As Integer) As Clock

            Dim result As New Clock With {.ClockReference = SafeItem(Of Integer)(reader, "ClockReference", 0),
                                          .ClockName = SafeItem(Of String)(reader, "ClockName", ""),
                                          .StationId = SafeItem(Of Integer)(reader, "StationId", 0),
                                          .HourMode = SafeItem(Of Clock.AvailableHourModes)(reader, "Mode", Clock.AvailableHourModes.AutoFade),
                                          .ClockType = SafeItem(Of Clock.ClockTypeEnum)(reader, "Type", Clock.ClockTypeEnum.SimpleClock),
                                          .StationRulesReference = SafeItem(Of Integer)(reader, "StationRulesReference", 0)}

            ' BackColor is only set when the column holds a value; otherwise the Clock keeps its
            ' own default colour.
            If SafeItem(Of String)(reader, "BackColor", Nothing) IsNot Nothing Then result.BackColor = SafeItem(Of System.Windows.Media.Color)(reader, "BackColor", Nothing)

            Try
                ' If the JSON fails to parse, Settings keeps whatever the Clock already held. If
                ' parsing gives Nothing, PopulateClockWithAttributes replaces it with a blank
                ' ClockSettings.
                result.Settings = JsonConvert.DeserializeObject(Of ClockSettings)(SafeItem(Of String)(reader, "settings", ""))
            Catch ex As Exception
                'OK...
            End Try

            PopulateClockWithAttributes(result, attributesStationId)
            Return result
        End Function

        ''' <summary>
        ''' Public so a clock built elsewhere can be brought up to date with the station's
        ''' categories.
        ''' </summary>
        Public Sub PopulateClockWithAttributes(result As Clock, attributesStationId As Integer)
            'if we have no settings, start with a completely blank one...
            If result.Settings Is Nothing Then result.Settings = New ClockSettings

            ' Checked before anything is added, so only a clock that began with no weightings gets
            ' the half-way defaults.
            Dim clockSettingsWereEmpty As Boolean = (result.Settings.CategoryWeightings.Count = 0)

            'find any category weightings that are in the system but not in this clock...
            'so newly added categories don't simply disappear.
            If AllStationsItemCountPerCategory.ContainsKey(attributesStationId) Then
                ' Ordering by type, then category, adds the new weightings in a stable order.
                For Each newCat In AllStationsItemCountPerCategory(attributesStationId).OrderBy(Function(i) i.ItemType).ThenBy(Function(i) i.ItemCategory)
                    If newCat.ItemCategory = 0 Then Continue For
                    Dim catWeighting As AttributeWeighting = result.Settings.CategoryWeightings.FirstOrDefault(Function(c) _
                            c.ItemType = newCat.ItemType AndAlso c.ItemCategory = newCat.ItemCategory)
                    If catWeighting Is Nothing Then
                        catWeighting = New AttributeWeighting(newCat.ItemType, newCat.ItemCategory, newCat.SchedulableAverageLength)
                        'give the default weighting up to half way by default...
                        If clockSettingsWereEmpty Then catWeighting.Weighting = CInt(catWeighting.MaxAllowedWeighting / 2)
                        result.Settings.CategoryWeightings.Add(catWeighting)
                    End If
                    ' Existing and new weightings alike get fresh info, counts and average length,
                    ' so stored figures never go stale.
                    catWeighting.AttributeInfo = newCat.AttributeInfo
                    catWeighting.ItemCount = newCat.SchedulableItemCount
                    catWeighting.AverageLength = newCat.SchedulableAverageLength
                Next
            End If

            ' ToList takes a copy first, because removing items while looping over the live
            ' collection would throw. This removes category 0 entries that came from stored
            ' settings.
            For Each catWeighting As AttributeWeighting In result.Settings.CategoryWeightings.Where(Function(c) c.ItemCategory = 0).ToList
                result.Settings.CategoryWeightings.Remove(catWeighting)
            Next

        End Sub
        Public Function WriteClock(clock As Clock, silentMode As Boolean) As Boolean

            Try
                ' Every write made by WriteClockInternal joins this ReadCommitted scope and
                ' commits or rolls back as one unit.
                Using ts As TransactionScope = CreateTransactionScope(System.Transactions.IsolationLevel.ReadCommitted)
                    'Write the clock...
                    If WriteClockInternal(clock, ts, silentMode) = False Then Return False
                    ' Returning False before Complete lets the Using dispose the scope without
                    ' committing, which rolls back the partial write.
                    ts.Complete()
                    Return True
                End Using
            Catch ex As Exception
                ' The null-conditional keeps the error message safe to build when clock itself is
                ' Nothing.
                ReportError($"creating a transaction to write the Clock '{If(clock?.ClockName, "")}' to the database", ex, silentMode)
                Return False
            End Try
        End Function
#End Region

    End Class
End Namespace
