' Reads and writes schedule rule sets kept as rows of the ScheduleRules table, as part of the
' Storage class. Reading groups the rows, taken in RuleIndex order, into RuleSet objects keyed by
' set type, set reference and attribute number. Writing replaces one set's rows inside a
' transaction: it deletes them, then inserts them again only when the set overrides the default
' rules. Both methods move legacy default sets of a positive station to its attributes id, so a
' set is read from the same station id it was written to. Errors go to ReportError, which honours
' silentMode, and the caller gets Nothing or False instead of an exception.
Imports System.ComponentModel
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Transactions
Imports GaldeLio.Common5
Imports GaldeLio.MyriadDatabaseCore5.Schedule.Events
Imports GaldeLio.MyriadDatabaseCore5.Schedule.Rules
Imports GaldeLio.MyriadDatabaseCore5.Schedule.Tracks
Imports GaldeLio.MyriadMediaEngineCore5


Namespace Schedule

Partial Public Class Storage : Implements INotifyPropertyChanged

#Region "Rules"

    ''' <summary>
    ''' Returns Nothing when there is no database, the station id is negative or any step fails;
    ''' when no rows match, it returns an empty list. The setReference and attributeNumber filters
    ''' are added only when they have a value, so leaving them out returns every set of the given
    ''' type.
    ''' </summary>
    Public Async Function ReadRuleSetsAsync(stationId As Integer, itemType As MediaItemTypes, setType As RuleSet.SetTypeEnum, setReference As Integer?, attributeNumber As Integer?, ensureHasAllRules As Boolean, silentMode As Boolean) As Task(Of List(Of RuleSet))
        If _MyriadDatabase Is Nothing Then Return Nothing
        If stationId < 0 Then Return Nothing
        If stationId > 0 AndAlso (setType = RuleSet.SetTypeEnum.LegacyCategoryDefault Or
                                  setType = RuleSet.SetTypeEnum.LegacyStationDefault) Then
            stationId = _MyriadDatabase.GetStationAttributesId(stationId)
        End If
        Try
            Using dbConnection = Await _MyriadDatabase.GetNewDbConnectionAsync(False)
                Dim ruleSets As New List(Of RuleSet)

                ' Ordering by RuleIndex means each set receives its rules in stored index order,
                ' because rows are appended as they arrive.
                Dim cmdText = "SELECT * FROM ScheduleRules WHERE StationId=@stationId AND ItemType=@ItemType AND setType=@setType"
                If setReference.HasValue Then cmdText += " AND setReference=@setReference"
                If attributeNumber.HasValue Then cmdText += " AND AttributeNumber=@AttributeNumber"
                cmdText += " ORDER BY RuleIndex"
                Using dbCommand = New SqlCommand(cmdText, dbConnection)
                    dbCommand.Parameters.AddWithValue("@stationId", stationId)
                    dbCommand.Parameters.AddWithValue("@ItemType", CInt(itemType))
                    dbCommand.Parameters.AddWithValue("@setType", CInt(setType))
                    If setReference.HasValue Then
                        dbCommand.Parameters.AddWithValue("@setReference", setReference)
                    End If
                    If attributeNumber.HasValue Then
                        dbCommand.Parameters.AddWithValue("@attributeNumber", attributeNumber)
                    End If
                    Try
                        Using dbReader = Await DatabaseFn.ExecuteReaderRetryAsync(dbCommand, 5, 250)
                            '' Now create the rules
                            Do While Await dbReader.ReadAsync
                                ' A row that ReadRuleFromReader turns into Nothing is skipped
                                ' completely and creates no set.
                                Dim rule = ReadRuleFromReader(dbReader)
                                If rule IsNot Nothing Then
                                    ' The key columns are read per row with defaults: the
                                    ' requested setType for SetType, and 0 for the other two.
                                    Dim _setType = DatabaseFn.SafeItem(Of RuleSet.SetTypeEnum)(dbReader, "SetType", setType)
                                    Dim _setReference = DatabaseFn.SafeItem(Of Integer)(dbReader, "SetReference", 0)
                                    Dim _attributeNumber = DatabaseFn.SafeItem(Of Integer)(dbReader, "AttributeNumber", 0)
                                    ' Linear search over the sets built so far; for example, rows
                                    ' keyed (3,0), (3,0), (4,0) give two sets, the first with two
                                    ' rules.
                                    Dim matchingSet = (From thisRuleSet As RuleSet In ruleSets Where thisRuleSet.SetType = _setType AndAlso thisRuleSet.SetReference = _setReference AndAlso thisRuleSet.AttributeNumber = _attributeNumber).FirstOrDefault
                                    If matchingSet Is Nothing Then
                                        ' Stored rows exist only for sets that override the
                                        ' defaults, because WriteRuleSetAsync inserts rows only in
                                        ' that case, so every set built here is marked as
                                        ' overriding.
                                        matchingSet = New RuleSet(itemType, _setType, _setReference, _attributeNumber) With {.OverrideDefaultRules = True}
                                        ruleSets.Add(matchingSet)
                                    End If
                                    ' A NoRulesRule row discards the rules gathered so far and is
                                    ' not kept itself; rules on later rows are still added. A set
                                    ' can therefore override the defaults while holding no rules.
                                    If TypeOf rule Is NoRulesRule Then
                                        matchingSet.Rules.Clear()
                                    Else
                                        matchingSet.Rules.Add(rule)
                                    End If
                                End If
                            Loop
                        End Using
                    Catch ex As Exception
                        ReportError($"reading {EnumFunctions.EnumDescription(setType)} Rules {setReference} for station {stationId}", ex, silentMode)
                        Return Nothing
                    End Try
                End Using
                If ensureHasAllRules Then
                    ' For legacy default sets, the feature check uses the mapped attributes id,
                    ' not the original station id.
                    Dim isEnabled = Await _MyriadDatabase.IsStationFeatureEnabledAsync(stationId, Stations.EnablerCodeFeaturesFlags.SchedulePlus)
                    For Each eachSet In ruleSets
                        eachSet.EnsureHasAllRules(isEnabled)
                    Next
                End If
                Return ruleSets
            End Using
        Catch ex As Exception
            ' This handler also catches failures from the feature check and from
            ' EnsureHasAllRules, not only from opening the connection.
            ReportError($"getting a connection to the database to read {EnumFunctions.EnumDescription(setType)} Rules {setReference} for station {stationId}", ex, silentMode)
            Return Nothing
        End Try
    End Function

    'to save the rules, remove all the original rules of the set
    '     and then write the rules out again if the set overrides the default rules
    Public Async Function WriteRuleSetAsync(stationId As Integer, ruleSet As RuleSet, silentMode As Boolean) As Task(Of Boolean)
        ' Each return path below calls ExitMethod2 with this id, so the trace calls stay paired.
        Const methodId As String = "WriteRuleSetAsync"
        EnterMethod2(DebugMode.Normal, "", methodId)
        If _MyriadDatabase Is Nothing Then
            ExitMethod2(DebugMode.Normal, "No database object", methodId)
            Return False
        End If
        If ruleSet Is Nothing Then
            ExitMethod2(DebugMode.Normal, "No rules object", methodId)
            Return False
        End If
        If stationId < 0 Then
            ExitMethod2(DebugMode.Normal, "Invalid stationId", methodId)
            Return False
        End If
        ' Legacy default sets of a positive station are written under its attributes id, for both
        ' the delete and the insert, matching where they are read.
        If stationId > 0 AndAlso (ruleSet.SetType = RuleSet.SetTypeEnum.LegacyCategoryDefault Or
                                  ruleSet.SetType = RuleSet.SetTypeEnum.LegacyStationDefault) Then
            stationId = _MyriadDatabase.GetStationAttributesId(stationId)
        End If

        ' The scope exists before the connection opens, so the delete and the insert share one
        ' transaction. They commit only if Complete is reached.
        Dim ruleTransactionScope As TransactionScope = DatabaseFn.CreateTransactionScope(IsolationLevel.ReadCommitted)
        Using ruleTransactionScope
            Try
                Using dbConnection = Await _MyriadDatabase.GetNewDbConnectionAsync(False)
                    Try
                        ' Matching all five key columns removes exactly this set. A set that no
                        ' longer overrides is left with no rows, so ReadRuleSetsAsync yields no
                        ' set for it.
                        Using dbCommand = New SqlCommand("DELETE FROM ScheduleRules WHERE StationId=@stationId AND ItemType=@ItemType AND SetType=@SetType AND SetReference=@SetReference AND AttributeNumber=@AttributeNumber", dbConnection)
                            dbCommand.Parameters.AddWithValue("@StationId", stationId)
                            dbCommand.Parameters.AddWithValue("@ItemType", CInt(ruleSet.ItemType))
                            dbCommand.Parameters.AddWithValue("@SetType", CInt(ruleSet.SetType))
                            dbCommand.Parameters.AddWithValue("@SetReference", ruleSet.SetReference)
                            dbCommand.Parameters.AddWithValue("@AttributeNumber", ruleSet.AttributeNumber)
                            If DatabaseFn.ExecuteNonQueryRetry(dbCommand, 5, 250) = False Then
                                'failed to update the database
                            End If
                        End Using
                    Catch ex As Exception
                        ReportError($"removing the existing {EnumFunctions.EnumDescription(ruleSet.SetType)} Rules {ruleSet.SetReference} for station {stationId}", ex, silentMode)
                        ExitMethod2(DebugMode.Normal, "failed", methodId)
                        Return False
                    End Try
                    If ruleSet.OverrideDefaultRules Then
                        ' The set is wrapped in a one-element list so the shared insert helper can
                        ' run on this connection, inside the same transaction.
                        If WriteRuleSetsToConnection(stationId, {ruleSet}.ToList(), dbConnection, silentMode) = False Then
                            ExitMethod2(DebugMode.Normal, "failed", methodId)
                            Return False
                        End If
                    End If
                End Using
                ' Complete is reached only after both steps succeed; an earlier Return disposes
                ' the scope without completing, which rolls the delete back.
                ruleTransactionScope.Complete()
                ExitMethod2(DebugMode.Normal, "Success", methodId)
                Return True
            Catch ex1 As Exception
                ' Reached when the connection cannot be opened, or when the insert helper throws.
                ReportError($"getting an asynchronous conection to the database to write the {EnumFunctions.EnumDescription(ruleSet.SetType)} Rules {ruleSet.SetReference} for station {stationId}", ex1, silentMode)
                ExitMethod2(DebugMode.Normal, "Failed to write (with exception)", methodId)
                Return False
            End Try
        End Using
    End Function


#End Region

End Class

End Namespace
