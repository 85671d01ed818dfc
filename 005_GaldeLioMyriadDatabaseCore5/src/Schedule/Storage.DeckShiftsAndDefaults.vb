' Persists schedule data for one station: it replaces a category deck's hourly shift values and
' creates starting rules, clocks and a clock assignment set when they are missing.
' WriteDeckShiftsAsync deletes every row for the deck's station, item type, category and shift
' type, then inserts one row per day and hour with a positive count, all in one transaction that
' commits only after every insert succeeds. CheckCreateDefaultsAsync works in a fixed order: rules
' first, then clocks, then the assignment set. The assignment set can only be filled with the
' General clock created earlier in the same call, because it needs that clock's reference. Both
' methods report failures through the debug entry object and stop at the first failure.
Imports System.Data.SqlClient
Imports GaldeLio.MyriadDatabaseCore5.Media
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadDatabaseCore5.Schedule.Rules
Imports GaldeLio.MyriadDatabaseCore5.Stations

Namespace Schedule
Partial Public Class Storage
        Implements System.ComponentModel.INotifyPropertyChanged


    ''' <summary>
    ''' Writes the Deck shifts of a single category deck to the database, based on the provided object.
    ''' </summary>
    ''' <param name="shifts"></param>
    ''' <returns>true if successful.  </returns>
    Public Async Function WriteDeckShiftsAsync(shifts As CategoryDeckShifts, silentMode As Boolean) As Task(Of Boolean)

        Dim cDebug As New DebugFuncEntry()

        ' Without a database object nothing is attempted and the caller gets False.
        If _MyriadDatabase Is Nothing Then
            cDebug.ExitFunction("No DB Object")
            Return False
        End If
        If shifts Is Nothing Then
            cDebug.ExitFunction("No items specified")
            Return False
        End If

        '-------------------------------------------------------
        '   Open a database connection
        '-------------------------------------------------------
        Try
            ' Any exception while opening the connection, or any exception escaping the inner
            ' blocks, ends in the outer Catch and returns False.
            Using _SqlConnection As SqlConnection = Await _MyriadDatabase.GetNewDbConnectionAsync(False)
                '-------------------------------------------------------
                '   Start a transaction
                '-------------------------------------------------------
                Using _SqlTransaction As SqlTransaction = _SqlConnection.BeginTransaction
                    '-------------------------------------------------------
                    '   Delete the old items...
                    '  -------------------------------------------------------
                    Try
                        ' The delete matches on all four identifiers, so only this one deck's
                        ' shifts of this shift type are cleared. Other decks and shift types for
                        ' the station keep their rows.
                        Dim _sqlCommand As New SqlClient.SqlCommand  _
                        ("DELETE FROM MediaDeckShifts WHERE StationId=@StationId AND ItemType=@itemType AND CategoryNumber=@categoryNumber AND ShiftType=@shiftType",
                        _SqlConnection, _SqlTransaction)
                        ' -------------------------------------------------------
                        _sqlCommand.Parameters.Add("@stationid", SqlDbType.Int).Value = shifts.StationId
                        _sqlCommand.Parameters.Add("@itemType", SqlDbType.Int).Value = shifts.ItemType
                        _sqlCommand.Parameters.Add("@categoryNumber", SqlDbType.Int).Value = shifts.CategoryNumber
                        _sqlCommand.Parameters.Add("@shiftType", SqlDbType.Int).Value = shifts.ShiftType
                        ' -------------------------------------------------------
                        Dim iResult As Integer = Await DatabaseFn.ExecuteNonQueryRetryAsync(_sqlCommand, 5, 250)
                        ' Zero rows just means the deck had no stored shifts yet, for example on
                        ' its first save.
                        If iResult = 0 Then
                            ' no rows affected... but that's not an error at all... so continue 
                        End If
                    Catch ex As Exception
                        cDebug.ReportError("removing the old Deck Shifts from the database", ex, silentMode)
                        ' Rolling back here stops the transaction going further. Disposal of the
                        ' Using blocks then closes the connection.
                        _SqlTransaction.Rollback()
                        ' -------------------------------------------------------
                        cDebug.ExitFunction()
                        Return False
                    End Try

                    ' -------------------------------------------------------
                    '   Insert the existing items...
                    ' -------------------------------------------------------
                    Dim cCommand As New SqlCommand _
                            (
                        "INSERT INTO [dbo].[MediaDeckShifts]
           ([StationId],[ItemType],[CategoryNumber],[ShiftType],[DayNumber],[HourNumber],[ShiftValue])
VALUES
           (@StationId, @ItemType, @CategoryNumber, @ShiftType, @DayNumber, @HourNumber, @ShiftValue)
", _SqlConnection, _SqlTransaction)

                    ' Parameters are created once and the command is reused for every row. Only
                    ' day, hour and value change inside the loop.
                    cCommand.Parameters.Add("@stationid", SqlDbType.Int).Value = shifts.StationId
                    cCommand.Parameters.Add("@itemType", SqlDbType.Int).Value = shifts.ItemType
                    cCommand.Parameters.Add("@categoryNumber", SqlDbType.Int).Value = shifts.CategoryNumber
                    cCommand.Parameters.Add("@ShiftType", SqlDbType.Int).Value = shifts.ShiftType
                    cCommand.Parameters.Add("@DayNumber", SqlDbType.Int)
                    cCommand.Parameters.Add("@HourNumber", SqlDbType.Int)
                    cCommand.Parameters.Add("@ShiftValue", SqlDbType.Int)

                    ' Each DeckShiftPerDaySettings entry gives the rows for one day, stored under
                    ' its DayOfWeek value.
                    For Each tDay As DeckShiftPerDaySettings In shifts.DayShifts

                        For iHour As Integer = 0 To 23
                            ' Hours beyond the end of ItemCount and hours whose count is not
                            ' positive get no row. For example, a day whose ItemCount has 12
                            ' entries, 3 of them above zero, writes exactly 3 rows, all within
                            ' hours 0 to 11.
                            If iHour < tDay.ItemCount.Count AndAlso tDay.ItemCount(iHour) > 0 Then
                                cCommand.Parameters("@DayNumber").Value = tDay.DayOfWeek
                                cCommand.Parameters("@HourNumber").Value = iHour
                                cCommand.Parameters("@ShiftValue").Value = tDay.ItemCount(iHour)

                                Try
                                    Dim iResult As Integer = Await DatabaseFn.ExecuteNonQueryRetryAsync(cCommand, 5, 250)
                                    If iResult = 0 Then
                                        ' no rows affected... but that's not an error at all... so continue 
                                    End If
                                Catch ex As Exception
                                    ' The rollback has its own Try so that a failing rollback
                                    ' cannot replace the insert error that is reported next.
                                    Try
                                        _SqlTransaction.Rollback()
                                    Catch

                                    End Try
                                    cDebug.ReportError("writing deck item shifts to the category  deck", ex, silentMode)
                                    Return False
                                End Try

                            End If
                        Next

                    Next
                    ' -------------------------------------------------------
                    '   Commit
                    ' -------------------------------------------------------
                    Try
                        ' Committing here makes the delete and all inserts visible together. If
                        ' the commit throws, the method reports it and returns False.
                        _SqlTransaction.Commit()
                        cDebug.ExitFunction("result: true")
                        Return True
                    Catch ex As Exception
                        cDebug.ReportError("saving the changes to the category deck shifts", ex, silentMode)
                        cDebug.ExitFunction("Failed")
                        Return False
                    End Try
                End Using
            End Using
        Catch ex As Exception
            cDebug.ReportError("opening a connection to the database to write the changes to the decks", ex, silentMode)
            cDebug.ExitFunction()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Makes sure a station has rules, clocks and a default clock assignment set. It returns
    ''' nothing, and any failure ends the method early, so the later steps are skipped.
    ''' </summary>
    Public Async Function CheckCreateDefaultsAsync(stationId As Integer, silentMode As Boolean) As Task

        Dim cDebug As New DebugFuncEntry()

        If _MyriadDatabase Is Nothing Then
            cDebug.ExitFunction("No DB Object")
            Exit Function
        End If

        ' A Nothing result and an empty list are treated alike: either way a default rules object
        ' is built.
        Dim aList As List(Of StationRulesInformation) = Await ReadStationRulesInformationAsync(stationId, silentMode)
        Dim lTypes As List(Of Tuple(Of Integer, String))
        Dim cRules As StationRules

        If aList Is Nothing OrElse aList.Count = 0 Then
            ' at least one must exist Lets generate a default

            Dim bSchedulePosPlus As Boolean = Await _MyriadDatabase.IsStationFeatureEnabledAsync(stationId, EnablerCodeFeaturesFlags.SchedulePlus)
            Dim cStationInfo As StationInfo = _MyriadDatabase.GetStationInfo(stationId)
            cRules = GetNewStationRules(stationId, bSchedulePosPlus, False)
            cRules.IsDefault = True
            ' With a station named North this gives "'North' Station Rules". Without station info
            ' it gives just "Station Rules".
            cRules.RulesName = $"{If(cStationInfo IsNot Nothing, $"'{cStationInfo.StationName}' ", "")}Station Rules"

            ' Every song category rule set is completed to the full rule list for the station's
            ' feature level.
            For Each cRuleSet As RuleSet In cRules.SongCategoriesRuleSet.Values
                cRuleSet.EnsureHasAllRules(bSchedulePosPlus)
            Next

            For Each settingPair As KeyValuePair(Of Integer, PerAttributeCriteria) In cRules.Settings.SongCategoryCriteria
                ' Every song category criteria entry starts at a weighting of 50. The link
                ' categories below get the same value.
                settingPair.Value.Weighting = 50
            Next

            For Each cRuleSet As RuleSet In cRules.LinkCategoriesRuleSet.Values
                cRuleSet.EnsureHasAllRules(bSchedulePosPlus)
            Next

            For Each settingPair As KeyValuePair(Of Integer, PerAttributeCriteria) In cRules.Settings.LinkCategoryCriteria
                settingPair.Value.Weighting = 50
            Next

            ' The new rules are written before ReadDefaultStationRulesReference runs below.
            WriteStationRules(cRules, silentMode)

        End If

        ReadDefaultStationRulesReference(stationId, silentMode)

        ' -------------------------
        '   Make sure we have at least one clock
        ' -------------------------
        lTypes = ReadClockNames(stationId, silentMode)
        ' Nothing is taken as a read failure, unlike an empty list, which means the station has no
        ' clocks.
        If lTypes Is Nothing Then
            cDebug.ExitFunction("Failed to read any existing Clocks")
            Exit Function
        End If

        Dim cGeneralClock As Clock = Nothing

        ' Clocks are created only when the station has none at all. Both new clocks use AutoFade:
        ' "Blank hour" as an advanced clock and "General" as a simple clock.
        If lTypes.Count = 0 Then

            Dim cBlankClock As Clock = GetNewClock(stationId)
            cBlankClock.ClockName = "Blank hour"
            cBlankClock.HourMode = Clock.AvailableHourModes.AutoFade
            cBlankClock.ClockType = Clock.ClockTypeEnum.AdvancedClock
            If WriteClock(cBlankClock, silentMode) = False Then
                cDebug.ExitFunction("Failed to write new Blank Clock")
                Exit Function
            End If

            ' The General clock is kept in cGeneralClock so the assignment set below can point
            ' every hour at it.
            cGeneralClock = GetNewClock(stationId)
            cGeneralClock.ClockName = "General"
            cGeneralClock.HourMode = Clock.AvailableHourModes.AutoFade
            cGeneralClock.ClockType = Clock.ClockTypeEnum.SimpleClock

            If WriteClock(cGeneralClock, silentMode) = False Then
                cDebug.ExitFunction("Failed to write new General Clock")
                Exit Function
            End If
        End If

        ' -------------------------
        '   Make sure we have a set of overnight hours...
        ' -------------------------
        Dim cSet As ClockAssignmentSet = ReadClockAssignmentSet(0, stationId, silentMode)
        ' Nothing from ReadClockAssignmentSet stops the method, and no assignment set is touched.
        If cSet Is Nothing Then
            cDebug.ExitFunction("Failed to read any existing Clocks")
            Exit Function
        End If

        With cSet
            ' A set with reference 0 or with no items counts as missing, and it is marked as the
            ' default.
            If .SetReference = 0 OrElse
             .ClockAssignmentItems.Count = 0 Then
                ' -----------------------
                .IsDefault = True
                ' Items are added only when the General clock was created in this call and holds a
                ' reference above zero. Otherwise the set is marked default in memory but not
                ' written.
                If cGeneralClock IsNot Nothing AndAlso cGeneralClock.ClockReference > 0 Then
                    Dim cSimpleClock As New ClockInfo(cGeneralClock)
                    ' 7 days times 24 hours adds 168 items, all pointing at the General clock.
                    ' dayNumber - 1 passes days 0 to 6 to GetHourDateTimeFromDayAndHour.
                    For dayNumber As Integer = 1 To 7
                        For hourNumber As Integer = 0 To 23
                            .ClockAssignmentItems.Add(New ClockAssignmentItem(.SetReference, GetHourDateTimeFromDayAndHour(dayNumber - 1, hourNumber), cSimpleClock))
                        Next
                    Next

                    ' The set is written only after all 168 items have been added. If the write
                    ' fails, the method exits before its final ExitFunction.
                    If Not WriteClockAssignmentSet(cSet, silentMode) Then
                        cDebug.ExitFunction("Failed to write Assignment set")
                        Exit Function
                    End If
                End If
            End If
        End With

        ' This point is reached when every step either succeeded or had nothing to do.
        cDebug.ExitFunction()

    End Function


End Class
End Namespace
