' Saves a clock assignment set and reads a schedule rule set, as two async members of the partial
' Storage class that share its database object and error reporting. The save runs inside one
' ReadCommitted transaction scope: it writes the set header, takes the new reference back when the
' set had none, deletes the set's old items and then inserts the current ones. The scope is
' completed only after every step succeeds, so any failure leaves nothing half written. The read
' selects stored rules in RuleIndex order, builds them into a RuleSet and can top it up with the
' station's full rule list.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Transactions
Imports GaldeLio.Common5.Logging
Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.MyriadDatabaseCore5.Schedule.Rules
Imports GaldeLio.MyriadMediaEngineCore5

Namespace Schedule

Partial Public Class Storage
    Implements INotifyPropertyChanged

#Region "clocks and clock assignments"


#Region "Clock Assignments"

    ''' <summary>
    ''' Returns True only when the header and every item were written and the transaction was
    ''' completed. Returns False on a Nothing set or on any failure, reporting the error unless
    ''' silentMode is set. On success the set may gain a default name and a new SetReference.
    ''' </summary>
    Public Async Function WriteClockAssignmentSetAsync(ByVal assignmentSet As ClockAssignmentSet, ByVal silentMode As Boolean) As Task(Of Boolean)
        Dim method As DebugMode = DebugMode.Normal

        EnterMethod2(method, "", "WriteClockAssignmentSetAsync")

        If assignmentSet Is Nothing Then
            ExitMethod2(DebugMode.Normal, "No Hour assignments object", "WriteClockAssignmentSetAsync")
            Return False
        End If

        Try
            ' The connection is created inside this scope so that, when opened there, its header
            ' write, delete and inserts all share one transaction. That transaction commits only
            ' through scope.Complete below.
            Using scope As TransactionScope = DatabaseFn.CreateTransactionScope(System.Transactions.IsolationLevel.ReadCommitted)
                Try
                    Using dbConnection As SqlConnection = Await _MyriadDatabase.GetNewDbConnectionAsync(False)
                        With assignmentSet
                            ' This blank-name default is written back to the caller's object as
                            ' well as to the database.
                            If String.IsNullOrWhiteSpace(.SetName) Then .SetName = "Untitled Set"
                            Append(String.Format("Trying to update Clock Assignment Set'{0}'", .SetName))

                            Using cmd As New SqlCommand(WRITE_CLOCK_ASSIGNMENT_SQL, dbConnection)
                                cmd.Parameters.Add("@SetReference", SqlDbType.Int).Value = .SetReference
                                cmd.Parameters.Add("@StationId", SqlDbType.Int).Value = .StationId
                                cmd.Parameters.Add("@SetName", SqlDbType.NVarChar).Value = .SetName
                                cmd.Parameters.Add("@IsDefault", SqlDbType.Bit).Value = .IsDefault
                                Try
                                    ' The scalar result has two uses. Zero is treated as a failed
                                    ' write. For a set with no reference yet, it becomes the set's
                                    ' new reference.
                                    Dim count As Integer = Await DatabaseFn.ExecuteScalarRetryAsync(cmd, 5, 10)
                                    If count = 0 Then
                                        Append("failed to update/insert Clock assignment set somehow")
                                        ReportError(String.Format("adding the new Clock assignment set '{0}' to the database", .SetName), silentMode:=silentMode)
                                        ExitMethod2(DebugMode.Normal, "Failed to write", "WriteClockAssignmentSetAsync")
                                        Return False
                                    End If

                                    ' For example, a new set arrives with SetReference 0 and the
                                    ' scalar returns 42. The set becomes 42, and the delete and
                                    ' item inserts below then use 42.
                                    If .SetReference = 0 Then
                                        .SetReference = count
                                    End If
                                    ' Items are replaced wholesale: all rows for the set are
                                    ' removed here and the current list is inserted below. A set
                                    ' with an empty item list therefore ends up with no rows.
                                    Using delCmd As New SqlCommand("DELETE FROM [ClockAssignmentSetItems] WHERE SetReference=@SetReference", dbConnection)
                                        delCmd.Parameters.AddWithValue("@SetReference", .SetReference)
                                        Try
                                            Dim delCount As Integer = Await DatabaseFn.ExecuteNonQueryRetryAsync(delCmd, 5, 10)
                                        Catch ex As Exception
                                            ReportError(String.Format("deleting all old Clock Assignments from the database for the Set '{0}", .SetName), ex, silentMode:=silentMode)
                                            Return False
                                        End Try
                                    End Using
                                    ' Now add all the Clock Assignments back in again...
                                    Dim sql As String = "INSERT INTO [dbo].[ClockAssignmentSetItems]
                                                           ([SetReference],[HourDateTimeUtc],[ClockReference])
                                                        VALUES
                                                           (@SetReference, @HourDateTimeUtc, @ClockReference)"

                                    ' One command is reused for all items. The set reference is
                                    ' fixed once, after any new reference has been assigned, and
                                    ' only the hour and clock values change per item.
                                    Using itemCmd As New SqlCommand(sql, dbConnection)
                                        With itemCmd.Parameters
                                            .Add("@SetReference", SqlDbType.Int).Value = assignmentSet.SetReference
                                            .Add("@HourDateTimeUtc", SqlDbType.DateTime)
                                            .Add("@ClockReference", SqlDbType.Int)
                                        End With
                                        For i As Integer = 1 To assignmentSet.ClockAssignmentItems.Count
                                            With assignmentSet.ClockAssignmentItems(i - 1)
                                                ' The integer ClockReference is tested as a Boolean,
                                                ' so items with a zero reference are skipped and
                                                ' only non-zero ones are inserted.
                                                If .ClockReference Then
                                                    itemCmd.Parameters("@HourDateTimeUtc").Value = .HourDateTimeUtc
                                                    itemCmd.Parameters("@ClockReference").Value = .ClockReference
                                                    Try
                                                        Dim itemCount As Integer = Await DatabaseFn.ExecuteNonQueryRetryAsync(itemCmd, 5, 250)
                                                    Catch ex As Exception
                                                        ' A failed insert is reported and the save stops
                                                        ' without completing the scope, so the whole set
                                                        ' write is rolled back.
                                                        ReportError(String.Format("adding Assignment for {0} to '{1}'", .HourDateTimeUtc, assignmentSet.SetName), ex, silentMode:=silentMode)
                                                        ExitMethod2(DebugMode.Normal, "Failed to write item", "WriteClockAssignmentSetAsync")
                                                        Return False
                                                    End Try
                                                End If
                                            End With
                                        Next i
                                    End Using

                                    ' Reached only after the header, the delete and every insert
                                    ' succeeded. Every earlier Return leaves the scope
                                    ' uncompleted, so disposing it rolls the writes back.
                                    scope.Complete()  ' See http://blogs.msdn.com/b/dataaccess/archive/2006/08/12/system-transactions-system-data-sqlclient-integration-part-5.aspx
                                    ' The edited flag is cleared only after a completed save, so a
                                    ' failed save leaves the set marked as changed.
                                    assignmentSet.IsEdited = False
                                    ExitMethod2(DebugMode.Normal, "Success", "WriteClockAssignmentSetAsync")
                                    Return True
                                Catch ex As Exception
                                    ReportError(String.Format("adding the new Clock Assignment Set '{0}' to the database", .SetName), ex, silentMode:=silentMode)
                                    ExitMethod2(DebugMode.Normal, "Failed to write (with exception)", "WriteClockAssignmentSetAsync")
                                    Return False
                                End Try
                            End Using
                        End With
                    End Using
                Catch ex As Exception
                    ReportError(String.Format("getting an Async connection to the database to write the Clock Assignment Set '{0}'", assignmentSet.SetName), ex, silentMode:=silentMode)
                    ExitMethod2(DebugMode.Normal, "Failed", "WriteClockAssignmentSetAsync")
                    Return False
                End Try
            End Using
        Catch ex As Exception
            ReportError(String.Format("creating a connection to the database to save the Clock Assignment Set '{0}'", assignmentSet.SetName), ex, silentMode:=silentMode)
            ExitMethod2(DebugMode.Normal, "Failed", "WriteClockAssignmentSetAsync")
            Return False
        End Try
    End Function

#End Region


#End Region


#Region "Rules"


    ''' <summary>
    ''' Gives an error result for a missing database object or a negative station ID. It gives an
    ''' empty result when no rules are stored, and otherwise a result holding the built set. Read
    ''' errors are reported silently and returned with their exception.
    ''' </summary>
    Public Async Function ReadRuleSetAsync(ByVal stationId As Integer, ByVal itemType As MediaItemTypes, ByVal setType As GaldeLio.MyriadDatabaseCore5.Schedule.Rules.RuleSet.SetTypeEnum, ByVal setReference As Integer, ByVal attributeNumber As Integer, ByVal ensureHasAllRules As Boolean) As Task(Of ObjectResult(Of RuleSet))
        If _MyriadDatabase Is Nothing Then
            Return New ObjectResult(Of RuleSet)("No database object", Nothing)
        End If

        If stationId < 0 Then Return New ObjectResult(Of RuleSet)("Not a valid Station ID", Nothing)

        'next lines are a nasty legacy bug - old DBs originally noted the default rules as setType 0 for the station id
        ' this would lead to situations where you i.e. wanted a set for category 0, and that would actually be applied
        ' and copied into station 0 - which clearly would confuse the programme
        ' however.. if this database was updated from older versions, then stationDefault rules were 'converted' to point
        ' at the correct default set for the stationid and that must be tested for in this reader
        If stationId > 0 Then
            ' For a positive station ID and either legacy default set type, the lookup runs on the
            ' station-attributes ID returned for that station instead of the station's own ID.
            If setType = RuleSet.SetTypeEnum.LegacyCategoryDefault Or setType = RuleSet.SetTypeEnum.LegacyStationDefault Then
                stationId = _MyriadDatabase.GetStationAttributesId(stationId)
            End If
        End If

        Try
            Using dbConnection As SqlConnection = Await _MyriadDatabase.GetNewDbConnectionAsync(False)

                ' The set is built before the query, so rows can be added in the order the reader
                ' returns them.
                Dim set1 As New RuleSet(itemType, setType, setReference, attributeNumber)

                Using cmd As New SqlCommand("SELECT * FROM ScheduleRules WHERE StationId=@stationId AND ItemType=@ItemType AND setType=@setType AND setReference=@setReference AND AttributeNumber=@AttributeNumber ORDER BY RuleIndex", dbConnection)
                    cmd.Parameters.AddWithValue("@stationId", stationId)
                    cmd.Parameters.AddWithValue("@ItemType", CInt(itemType))
                    cmd.Parameters.AddWithValue("@setType", CInt(setType))
                    cmd.Parameters.AddWithValue("@setReference", setReference)
                    cmd.Parameters.AddWithValue("@attributeNumber", attributeNumber)
                    Try
                        Using reader As SqlDataReader = Await DatabaseFn.ExecuteReaderRetryAsync(cmd, 5, 250)

                            While Await reader.ReadAsync
                                ' Rows that ReadRuleFromReader turns into Nothing are skipped and
                                ' do not mark the set as overriding.
                                Dim ruleOn As RuleBase = ReadRuleFromReader(reader)
                                If ruleOn IsNot Nothing Then
                                    ' Any row that gives a rule marks the set as overriding the
                                    ' defaults, even when that rule is a NoRulesRule.
                                    set1.OverrideDefaultRules = True
                                    If TypeOf (ruleOn) Is NoRulesRule Then
                                        ' A NoRulesRule discards all rules read so far and is not
                                        ' added itself. For example, stored rows A, NoRules, B
                                        ' give Rules = [B]. A lone NoRulesRule gives an empty set
                                        ' that still overrides the defaults.
                                        set1.Rules.Clear()
                                    Else
                                        set1.Rules.Add(ruleOn)
                                    End If
                                End If
                            End While
                        End Using
                    Catch ex As Exception
                        Return New ObjectResult(Of RuleSet)(ReportError(String.Format("reading {0} Rules {1} for station {2}", setType.EnumDescription, setReference, stationId), ex, silentMode:=True), ex)
                    End Try
                End Using

                ' Because any parsed row sets the override flag, a set is returned whenever at
                ' least one row gave a rule, even if it holds no rules. With no such rows, an
                ' empty result is returned instead of an error.
                If set1.Rules.Count > 0 Or set1.OverrideDefaultRules Then
                    ' The feature check runs for every returned set, though its value is only used
                    ' when ensureHasAllRules asks for the set to be filled out.
                    Dim usingStationFeature As Boolean = Await _MyriadDatabase.IsStationFeatureEnabledAsync(stationId, Stations.EnablerCodeFeaturesFlags.SchedulePlus)
                    If ensureHasAllRules Then set1.EnsureHasAllRules(usingStationFeature)
                    Return New ObjectResult(Of RuleSet)(set1)
                Else
                    Return New ObjectResult(Of RuleSet)
                End If

            End Using
        Catch ex As Exception
            ' Connection failures are reported silently, like read failures, and the report text
            ' is returned together with the exception.
            Return New ObjectResult(Of RuleSet)(ReportError(String.Format("getting a connection to the database to read {0} Rules {1} for station {2}", setType.EnumDescription, setReference, stationId), ex, silentMode:=True), ex)
        End Try
    End Function

#End Region


End Class
End Namespace
