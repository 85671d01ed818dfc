Imports System.Data.SqlClient
Imports System.Windows
Imports GaldeLio.Common5
Imports GaldeLio.MyriadCore5.Connections.Responses

Namespace LegacyMyriad4
Partial Public Class MyriadAutoTrack4

    ''' <summary>
    ''' Values are set explicitly, so adding or reordering members does not change the number of any
    ''' existing member.
    ''' </summary>
    Private Enum Legacy4SeparationRulesEnum
        srSongSeparation = 2111
        srSongYestTomSimTime = 2112
        srSongNearestSimTime = 2116
        srSongTitleSeparation = 2211
        srSongTitleYestTomSimTime = 2212
        srSongTitleNearestSimTime = 2216
        srArtistSeparation = 2311
        srArtistYestTomSimTime = 2312
        srArtistNearestSimTime = 2316
        srArtistGroupSeparation = 2411
        srArtistGroupNearestSimTime = 2416
        srAlbumSeparation = 2611
        srAlbumYestTomSimTime = 2612
        srAlbumNearestSimTime = 2616
        srLinkSeparation = 2911
        rnStylesBase = 1060
        rnStylesAllowedLegacy = 1061 ' Still exist, but at the clock level
        rnStylesMinMax = 1062
        rnStyleForceClock = 1068
        rnTypeRulesBase = 3100 ' Still exist, but at the clock level
        rnSongTypeRulesBase = 3110
        rnSongTypeFollow = 3111
        rnSongTypeMinMax = 3112
        rnSongTypeForceClock = 3118
        rnLinkTypeRulesBase = 3120
        rnLinkTypeFollow = 3121
        rnLinkTypeMinMax = 3122
        rnLinkTypeForceClock = 3128
        rnGenderRulesBase = 3200 ' Still exist, but at the clock level
        rnSongGenderRulesBase = 3210
        rnSongGenderFollow = 3211
        rnSongGenderMinMax = 3212
        rnSongGenderForceClock = 3218
        rnLinkGenderRulesBase = 3220
        rnLinkGenderFollow = 3221
        rnLinkGenderMinMax = 3222
        rnLinkGenderForceClock = 3228
        rnEraRulesBase = 3300 ' Still exist, but at the clock level
        rnSongEraRulesBase = 3310
        rnSongEraFollow = 3311
        rnSongEraMinMax = 3312
        rnSongEraForceClock = 3318
        rnLinkEraRulesBase = 3320
        rnLinkEraFollow = 3321
        rnLinkEraMinMax = 3322
        rnLinkEraForceClock = 3328
    End Enum

    ''' <summary>
    ''' Import the Global Rules from AutoTrack
    ''' </summary>
    Public Shared Async Function ImportGlobalRulesFromAutoTrackAsync(database As MyriadDatabase, stationId As Integer, schedulePlusEnabled As Boolean,
                                                                     sqlConnSettings As SqlConnectionSettings, dbName$, silentMode As Boolean) As Task(Of BooleanResult)

        ___BRDebug.EnterMethod2(DebugMode.Normal, "")

        ' Check the database
        If database Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "No database")
            ' The guard clauses return Nothing, not a failed BooleanResult, so callers must check
            ' for Nothing before reading Result.
            Return Nothing
        End If

        ' Check the SqlConnSettings
        If sqlConnSettings Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "No sqlConn Info")
            Return Nothing
        End If

        ' Check the dbName
        If String.IsNullOrWhiteSpace(dbName) Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "No DB Name")
            Return Nothing
        End If

        ' One Try covers both connections and all reads and writes, so any exception is reported
        ' as a failure to open the database.
        Try

            ' A list of station rules, by reference
            Dim rulesInfos As New Dictionary(Of String, GaldeLio.MyriadDatabaseCore5.Schedule.Rules.StationRules)

            ' Open a connection to the database
            Using sqlConn As SqlConnection = Await sqlConnSettings.GetDatabaseConnectionAsync(dbName, silentMode)

                ' Create the command
                Using sqlCmdByte As New SqlCommand("SELECT reference,description FROM GlobalRules", sqlConn)

                    ' Data reading...
                    Using dataReader As SqlDataReader = Await sqlCmdByte.ExecuteReaderAsync

                        ' [v5.32.8] 2021-06-02 - Declare ahead
                        Dim ref$

                        ' Go through all the records in the database and read the fields
                        While Await dataReader.ReadAsync

                            ' Ensure values for the reference
                            ref = DatabaseFn.SafeItem(dataReader, "Reference", "")
                            ' Rows with no reference are skipped and never become a rule set.
                            If (ref > "") Then

                                ' Build the name of the rules set
                                Dim rulesName$ = $"{ref}: {DatabaseFn.SafeItem(dataReader, "Description", "")}"

                                ' Check whether we already have it
                                Dim exists = Await database.ScheduleStorage.ReadStationRulesInformationByNameAsync(stationId, rulesName, silentMode)
                                ' The name check uses the combined reference and description.
                                ' Silent mode always skips and continues. Otherwise, answering No
                                ' (the default) stops the whole import, and nothing has been
                                ' written yet.
                                If exists IsNot Nothing Then
                                    If Not silentMode AndAlso MessageBox.Show($"There is already a Station Rules set called '{rulesName}', so it will not be imported, do you want to continue with the process?", ___BRGeneral.GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then
                                        ___BRDebug.ExitMethod2(DebugMode.Normal, $"Rules '{rulesName}' already exists")
                                        Return (New BooleanResult(False, $"Station Rules set '{rulesName}' already exists"))
                                    End If

                                Else

                                    ' Create a new set
                                    Dim rules = database.ScheduleStorage.GetNewStationRules(stationId, schedulePlusEnabled, False)
                                    ' The list is keyed by reference. A repeated reference makes
                                    ' the Add throw, which ends the import through the Catch.
                                    rules.RulesName = rulesName

                                    ' Add it to the list
                                    rulesInfos.Add(ref, rules)

                                End If

                            End If

                        End While

                    End Using

                End Using

            End Using

            ' Do we have rules to import?
            If rulesInfos.Count = 0 Then
                ' This is also reached when every set already existed or every reference was
                ' empty.
                ___BRDebug.ExitMethod2(DebugMode.Normal, "No rules to import")
                Return New BooleanResult(False, "There were no Global Rules to import")
            End If

            ' Open a connection to the AutoTrack 4 database
            Using sqlConn2 As SqlConnection = Await sqlConnSettings.GetDatabaseConnectionAsync(dbName, silentMode)

                ' Go through each rules set and try to read anything stored in the database for it
                For Each rules In rulesInfos

                    ' Read the current rules from AutoTrack
                    Dim res = Await MyriadAutoTrack4.ReadAutoTrackGlobalRulesAsync(database, schedulePlusEnabled, sqlConn2, rules.Key, rules.Value, silentMode)
                    ' All headers are collected before any set is written, so the duplicate
                    ' prompts happen first. Writes then happen one set at a time, and a failure
                    ' stops the loop, leaving earlier sets stored.
                    If res.Result Then

                        ' Try and write the rules to the database
                        If Not database.ScheduleStorage.WriteStationRules(rules.Value, silentMode) Then
                            ___BRDebug.ExitMethod2(DebugMode.Normal, "Failed to write Station Rules")
                            Return New BooleanResult(False, $"Failed to write Station Rules '{rules.Key}' to the database")
                        End If

                    Else
                        ' Failed to read anything
                        ___BRDebug.ExitMethod2(DebugMode.Normal, "Failed to read from AT")
                        ' The read result is passed back unchanged, keeping its own message.
                        Return res
                    End If

                Next

            End Using

            ' Job done!
            Return New BooleanResult(True)

        Catch ex As Exception
            ' The wording says "opening", even though the exception may come from a read or a
            ' write.
            Dim msg = ___BRDebug.ReportError($"opening a connection to the Myriad v4/SE database '{dbName}'", ex, silentMode)
            ___BRDebug.ExitMethod2(DebugMode.Normal, "Failed to open AT db")
            Return New BooleanResult(False, msg)
        End Try

    End Function

End Class
End Namespace
