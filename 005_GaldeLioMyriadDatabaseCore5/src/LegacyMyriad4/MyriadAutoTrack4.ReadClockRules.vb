' Loads a clock rules set from a Myriad v4/SE database into a ClockRulesSet. The public method
' checks the connection settings and database name, opens a connection, and falls back to the
' "Schedule.DefaultClockRules" setting when no reference is given. It then passes the open
' connection to the private reader, which fetches one Settings string from the ClockRules table.
' The reader parses key=value entries from that string for link and song categories, song and link
' attributes, and song style maxima.
Imports System.Data.SqlClient
Imports System.Windows
Imports GaldeLio.Common5
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadMediaEngineCore5.AttributeTypeInfo

Namespace LegacyMyriad4

Partial Public Class MyriadAutoTrack4


#Region "Methods"

    ''' <summary>
    ''' Missing connection settings or a blank database name return Nothing before any connection is
    ''' attempted. silentMode is passed through to the connection, the message box and error
    ''' reporting.
    ''' </summary>
    Public Shared Async Function ReadClockRulesSetFromAutoTrackAsync(database As MyriadDatabase, sqlConnSettings As SqlConnectionSettings, dbName As String, clockRulesReference As String, silentMode As Boolean) As Task(Of ClockRulesSet)
        EnterMethod2(DebugMode.Normal, "")
        If sqlConnSettings Is Nothing Then
            ExitMethod2(DebugMode.Normal, "No sqlConn Info")
            Return Nothing
        End If
        If String.IsNullOrWhiteSpace(dbName) Then
            ExitMethod2(DebugMode.Normal, "No DB Name")
            Return Nothing
        End If

        Try 'to open a connection to the AT database
            Using atCn As SqlConnection = Await sqlConnSettings.GetDatabaseConnectionAsync(dbName, silentMode)

                ' The parameter is reassigned here, so a blank reference means the database's own
                ' default clock rules are used.
                If String.IsNullOrWhiteSpace(clockRulesReference) Then 'for detault clock rules)
                    clockRulesReference = DatabaseFn.ReadSettingFromDatabase(atCn, "Schedule.DefaultClockRules", "", True)
                End If

                If String.IsNullOrWhiteSpace(clockRulesReference) Then
                    ' This message box appears only when silentMode is not set.
                    If Not silentMode Then
                        MessageBox.Show("The 'Default Clock Rules' is not set in the Myriad v4/SE database so rules cannot be imported", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    End If
                    ExitMethod2(DebugMode.Normal, "No Def Clock Rules")
                    Return Nothing
                End If

                ' Returning inside the Using block keeps the connection open until the awaited
                ' read finishes, and disposes it afterwards.
                Dim clockRulesResult = Await ReadClockRulesSetFromATInternalAsync(clockRulesReference, atCn, silentMode)
                ExitMethod2(DebugMode.Normal, "")
                ' The null-conditional returns Nothing if no result object comes back.
                Return clockRulesResult?.Result
            End Using
        Catch e As Exception 'to report the error opening the connection 
            ReportError($"opening a connection to the Myriad v4/SE database '{dbName}'", e, silentMode)
            ExitMethod2(DebugMode.Normal, "Failed to open AT db")
            Return Nothing
        End Try
    End Function

    ''' <summary> Loads the specified Clock Rules from the in-use Myriad v4/SE database. </summary>
    Private Shared Async Function ReadClockRulesSetFromATInternalAsync(clockRulesReference As String, atCn As SqlConnection, silentMode As Boolean) As Task(Of ObjectResult(Of ClockRulesSet))
        ' The set is created before the query, so a missing or whitespace Settings value skips all
        ' parsing and still returns a successful result with none of the entries below added.
        Dim rulesSet As New ClockRulesSet

        Try 'to read the single VB6 "Clock rules" string for the specifoed clockRulesReference from [ClockRules] table
            Dim sqlString As String = "SELECT [Settings] FROM [ClockRules] "
            sqlString &= " WHERE [Reference]=@ClockRulesReference"
            Using cmd As New SqlCommand(sqlString, atCn)
                cmd.Parameters.AddWithValue("@ClockRulesReference", clockRulesReference)
                Dim clockRulesString As String = Await DatabaseFn.ExecuteScalarRetryAsync(cmd, 5, 250) 'ruleString = "LCAT-001-M=2,,,LCAT-001-X=14,,,LCAT-001-W=33,,,"
                If Not String.IsNullOrWhiteSpace(clockRulesString) Then
                    'For Link Cats - the values Min, Max, Weight are stored as: e.g. "LCAT-001-M=1"
                    For i As Integer = 1 To 64
                        ' The zero-padded infix gives i=7 the text "-007-", so the keys searched
                        ' for look like "LCAT-007-M".
                        Dim j As String = "-" & i.ToString("000") & "-"

                        Dim minMax = New ClockRulesSet.RULES_MINMAXWEIGHT
                        Dim minStr As String = GetStringSection2(clockRulesString, "LCAT" & j & "M", "=", False, " ", True)
                        ' Val turns a missing or non-numeric section into 0, so absent keys leave
                        ' the value at 0 rather than failing.
                        minMax.Min = Val(minStr)
                        Dim maxStr As String = GetStringSection2(clockRulesString, "LCAT" & j & "X", "=", False, " ", True)
                        minMax.Max = Val(maxStr)
                        Dim weightStr As String = GetStringSection2(clockRulesString, "LCAT" & j & "W", "=", False, " ", True)
                        minMax.Weight = Val(weightStr)
                        rulesSet.LinkCategoriesWeightings.Add(i, minMax)

                        ' Song categories use the same pattern with the "SCAT" prefix, plus a
                        ' Separation value read from the "S" suffix.
                        Dim minMaxSep = New ClockRulesSet.RULES_MINMAXWEIGHT
                        minStr = GetStringSection2(clockRulesString, "SCAT" & j & "M", "=", False, " ", True)
                        minMaxSep.Min = Val(minStr)
                        maxStr = GetStringSection2(clockRulesString, "SCAT" & j & "X", "=", False, " ", True)
                        minMaxSep.Max = Val(maxStr)
                        weightStr = GetStringSection2(clockRulesString, "SCAT" & j & "W", "=", False, " ", True)
                        minMaxSep.Weight = Val(weightStr)
                        Dim sepStr As String = GetStringSection2(clockRulesString, "SCAT" & j & "S", "=", False, " ", True)
                        minMaxSep.Separation = Val(sepStr)
                        rulesSet.SongCategoriesWeightings.Add(i, minMaxSep)
                    Next

                    'For Attributes - the values Min, Max, Separation are stored as: e.g. "SGENRE-001-M=1"
                    For i As Integer = 1 To 2
                        ' A fresh map of attribute type to per-category rules is built for each
                        ' item type, so the song and link entries do not share dictionaries.
                        Dim TypeMMS = New Dictionary(Of AttributesTypeEnum, Dictionary(Of Integer, ClockRulesSet.RULES_MINMAXWEIGHT))
                        For j As Integer = 1 To 3
                            Dim categoryMMS = New Dictionary(Of Integer, ClockRulesSet.RULES_MINMAXWEIGHT)
                            For k As Integer = 1 To 64
                                Dim m As String = "-" & k.ToString("000") & "-"
                                Dim minMax = New ClockRulesSet.RULES_MINMAXWEIGHT
                                ' Choose uses 1-based indexes, so i=1, j=2 and k=5 build the key
                                ' "SGEN-005-M".
                                Dim minStr As String = GetStringSection2(clockRulesString, Choose(i, "S", "L") & Choose(j, "TYP", "GEN", "ERA") & m & "M", "=", False, " ", True)
                                minMax.Min = Val(minStr)
                                Dim maxStr As String = GetStringSection2(clockRulesString, Choose(i, "S", "L") & Choose(j, "TYP", "GEN", "ERA") & m & "X", "=", False, " ", True)
                                minMax.Max = Val(maxStr)
                                Dim sepStr As String = GetStringSection2(clockRulesString, Choose(i, "S", "L") & Choose(j, "TYP", "GEN", "ERA") & m & "S", "=", False, " ", True)
                                minMax.Separation = Val(sepStr)
                                categoryMMS.Add(k, minMax)
                            Next
                            ' The key is the integer 1 + j, so Type, Genre and Era are stored
                            ' under enum values 2, 3 and 4.
                            TypeMMS.Add(1 + j, categoryMMS) 'For Type (STYPE or LTYPE) => j=1, For Genre (SGENRE or LGENRE) => j=2, For Era (SERA or LERA) => j=3
                        Next j
                        rulesSet.AttributeMinMax.Add(If(i = 1, MyriadItemTypes.Song, MyriadItemTypes.Link), TypeMMS) 'i=1 => "S", i=2 => "L"
                    Next i

                    'For SongStyleMax -the value Max is stored as e.g. "STMM-004-X=4"
                    For i As Integer = 1 To 64
                        ' Format with "000" gives the same padding as ToString above, for example
                        ' "-004-" for i=4.
                        Dim ij As String = "-" & Format(i, "000") & "-"
                        Dim minMax = New ClockRulesSet.RULES_MINMAXWEIGHT
                        Dim minStr As String = GetStringSection2(clockRulesString, "STMM" & ij & "X", "=", False, " ", True)
                        ' Only Max is read for song styles, so Min, Weight and Separation keep the
                        ' values of a new RULES_MINMAXWEIGHT.
                        minMax.Max = Val(minStr)
                        ' This entry is assigned by index rather than added, unlike the category
                        ' and attribute collections above.
                        rulesSet.SongStyleMax(i) = minMax
                    Next
                End If 'If Not String.IsNullOrWhiteSpace(clockRulesString) Then
            End Using 'Sql Cmd
            ' The result is reported as successful even when no rules string was found.
            Return New ObjectResult(Of ClockRulesSet)(rulesSet)

        Catch ex As Exception
            ' The exception is stored in the result, and FailMessage takes the text returned by
            ' ReportError. ReportError also reports the failure according to silentMode.
            Return New ObjectResult(Of ClockRulesSet)(ex) With {.FailMessage = ReportError("reading the Clock Rules from the Myriad v4/SE database", ex, silentMode)}
        End Try

    End Function

#End Region

End Class 'End of Partial Class MyriadAutoTrack4

End Namespace
