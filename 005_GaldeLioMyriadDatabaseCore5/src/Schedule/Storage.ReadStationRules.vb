Imports GaldeLio.Common5
Imports GaldeLio.HardwareServiceCore5
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadDatabaseCore5.Schedule.Rules
Imports GaldeLio.MyriadDatabaseCore5.Stations
Imports GaldeLio.MyriadMediaEngineCore5
Imports Newtonsoft.Json
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.IO.Compression
Imports System.Xml.XPath

Namespace Schedule
Partial Public Class Storage
    Implements INotifyPropertyChanged

    ' *************************************************************************************************
    '
    '   ReadDefaultStationRulesAsync(StationID,SilentMode)
    '
    '       Asynchronously reads the default Rule Set for the given Station ID
    '
    ' *************************************************************************************************

    Public Async Function ReadDefaultStationRulesAsync(stationId As Integer, silentMode As Boolean) As Task(Of StationRules)
        Const DefaultKey As Boolean = True
        Dim stationDetails As StationInfo

        ___BRDebug.EnterMethod2(DebugMode.Normal, "", "ReadDefaultStationRulesAsync")

        '   Get StationInfo so as to get the Family Station ID... which in many cases is the same
        '   as the stationID

        stationDetails = _MyriadDatabase.GetStationInfo(stationId)
        ' Default rule sets are stored under the family station ID. If the station info is not
        ' found, the ID passed in is used unchanged.
        If stationDetails IsNot Nothing Then
            stationId = stationDetails.FamilyStationId
        End If

        Try

            '   Start by getting a connection

            Using _
                DBConn As SqlConnection = Await _MyriadDatabase.GetNewDbConnectionAsync(False),
                DBCmd As [SqlCommand] = New SqlCommand("SELECT RulesReference FROM StationRules WHERE StationId=@StationId AND IsDefault=@IsDefault", DBConn)

                Dim result As Object
                Dim ruleSetReference As Integer
                Dim _returnData As StationRules

                DBCmd.Parameters.AddWithValue("@StationId", stationId)
                DBCmd.Parameters.AddWithValue("@IsDefault", DefaultKey)

                result = Await DBCmd.ExecuteScalarAsync()

                ' ExecuteScalarAsync returns Nothing when no StationRules row is marked as default
                ' for the station.
                If result Is Nothing Then Return Nothing

                '   See if we got a non-zero field...()
                '   ... which could be zero?

                If Val(result) = 0 Then Return Nothing

                ' This runs only after the zero check, so a zero reference never reaches
                ' ReadStationRulesAsync.
                ruleSetReference = CInt(result)

                _returnData = Await ReadStationRulesAsync(ruleSetReference, silentMode)

                ' ReadStationRulesAsync can return Nothing, so the name is read with a
                ' null-conditional.
                ___BRDebug.Append($"Found Set '{_returnData?.RulesName}'", DebugMode.Normal, DebugIndent.None)
                Return _returnData

            End Using

        Catch ex As Exception
            ReportError($"reasding the default Station Rules for {stationId} from the database", ex, silentMode)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Normal, "", "ReadDefaultStationRulesAsync")
        End Try
        ' This is reached only after an exception has been reported.
        Return Nothing

    End Function

    ' *************************************************************************************************
    '
    '   ReadStationRulesAsync(RulesReference, SilentMode)
    '
    '       Asynchronously reads the given Rule Set into a StationRules object...
    '       Gets all of the standard Song categories plus all of the Playlist Commercials, songs and
    '       similarly for the Link Categories.  These all assume a LogicType of LogicOR
    '
    ' *************************************************************************************************

    Public Async Function ReadStationRulesAsync(rulesReference As Integer, silentMode As Boolean) As Task(Of StationRules)
        Dim loadedRules As StationRules

        If _MyriadDatabase Is Nothing Then Return Nothing
        ' Zero or negative references return Nothing without opening a connection.
        If rulesReference <= 0 Then Return Nothing

        Try

            ' *************************************************************************************************
            '
            '   Start by getting the Station Rules record for the given Rule Reference
            '
            ' *************************************************************************************************

            Using _
                DBConn As SqlConnection = Await _MyriadDatabase.GetNewDbConnectionAsync(False)

                loadedRules = Nothing

                Using _
                    DBCmd As [SqlCommand] = New SqlCommand(
                    "SELECT * FROM StationRules WHERE RulesReference=@rulesReference", DBConn)

                    Dim RDR As [SqlDataReader]

                    DBCmd.Parameters.AddWithValue("@rulesReference", rulesReference)

                    Try

                        RDR = Await DBCmd.ExecuteReaderRetryAsync(5, 250)

                        ' Check is data is returned or no more record
                        Using _
                            RDR
                            ' Only the first matching row is read. With no row, loadedRules stays
                            ' Nothing and the method returns Nothing below.
                            If Await RDR.ReadAsync() Then

                                loadedRules = New StationRules
                                ' If the fill fails, Nothing is returned rather than a partly
                                ' filled object.
                                If Not FillStationRulesFromReader(loadedRules, RDR) Then
                                    Return Nothing
                                End If
                            End If
                        End Using

                    Catch ex As Exception
                        ReportError($"reading Station Rules {rulesReference}", ex, silentMode)
                        Return Nothing
                    End Try

                End Using

                If loadedRules Is Nothing Then Return Nothing

                '   Read each of the Rule Sets for this rule code
                '   and put them in this object

                Try

                    ' Both reads start before either is awaited, so the song and link queries run
                    ' at the same time.
                    Dim SongCategoriesTask As Task(Of List(Of RuleSet)) = ReadRuleSetsAsync(loadedRules.StationId, MediaItemTypes.Song, RuleSet.SetTypeEnum.Standard, rulesReference, Nothing, False, silentMode)
                    ' Link category overrides are read with the Commercial item type.
                    Dim LinkCategoriesTask As Task(Of List(Of RuleSet)) = ReadRuleSetsAsync(loadedRules.StationId, MediaItemTypes.Link, RuleSet.SetTypeEnum.Standard, rulesReference, Nothing, False, silentMode)

                    Await Task.WhenAll(SongCategoriesTask, LinkCategoriesTask)

                    ' If either read throws, WhenAll rethrows and the catch below skips both
                    ' loops. The rules are then returned without any overrides.
                    If SongCategoriesTask.Result IsNot Nothing Then
                        For Each songRuleSet As RuleSet In SongCategoriesTask.Result
                            '   Mark this as being overriden
                            songRuleSet.OverrideDefaultRules = True

                            ' Remove before Add replaces any existing entry for the attribute
                            ' number, because Add throws on a duplicate key. If an attribute
                            ' number repeats in the results, the last one wins.
                            loadedRules.SongCategoriesRuleSet.Remove(songRuleSet.AttributeNumber)
                            loadedRules.SongCategoriesRuleSet.Add(songRuleSet.AttributeNumber, songRuleSet)
                        Next
                    End If

                    If LinkCategoriesTask.Result IsNot Nothing Then
                        For Each linkRuleSet As RuleSet In LinkCategoriesTask.Result
                            '   Mark this as being overriden
                            linkRuleSet.OverrideDefaultRules = True

                            loadedRules.LinkCategoriesRuleSet.Remove(linkRuleSet.AttributeNumber)
                            loadedRules.LinkCategoriesRuleSet.Add(linkRuleSet.AttributeNumber, linkRuleSet)
                        Next
                    End If

                Catch ex As Exception
                    ' Failing to read the overrides does not abort the load. The rule set is still
                    ' completed and returned.
                    ReportError($"reading the Rules for the Station Rules {loadedRules.RulesName}", ex, silentMode)
                End Try

                '   Next, based on the enabler code, make sure that this rule set has
                '   the right stuff on the right...

                Dim ScheduleEx As Boolean

                ' Whether SchedulePlus is enabled decides which attributes are added when they are
                ' missing.
                ScheduleEx = Await _MyriadDatabase.IsStationFeatureEnabledAsync(loadedRules.StationId, EnablerCodeFeaturesFlags.SchedulePlus)
                EnsureStationRulesHasAllAttributes(loadedRules, ScheduleEx, False)

                Return loadedRules

            End Using

        Catch ex As Exception
            ' This catches a failed connection and any other exception not handled inside.
            ReportError($"getting an asynchronous connection to the database to read the Clock {rulesReference}", ex, silentMode)
            Return Nothing
        End Try

    End Function

End Class
End Namespace
