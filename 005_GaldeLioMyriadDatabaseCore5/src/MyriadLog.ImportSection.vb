Imports System.Windows
Imports GaldeLio.Directory5

Partial Public Class MyriadLog
    Implements ILog 'Partial reference to main class
#Region "Import & export"

    ''' <summary>
    ''' Imports a section of a log file into the Scheduled Log.
    ''' The section imported may be a whole day, or a particular hour
    ''' </summary>
    ''' <param name="params">The settings to use for the import.</param>
    Public Async Function ImportLogSectionAsync(params As ImportLogSectionParams) As Task(Of Boolean)
        ' Exit Function here completes the task with False.
        If params Is Nothing Then
            ___BRDebug.EnterMethod2(DebugMode.Normal, "No params supplied")
            ___BRDebug.ExitMethod2(DebugMode.Normal, "No params supplied")
            Exit Function
        End If
        ' This is the same object as params. Rewriting ImportDateUtc below also changes the
        ' caller's settings.
        Dim importParams = params

        ___BRDebug.EnterMethod2(DebugMode.Normal, $"stationid: {StationId}, Filename:{importParams.FileName}, baseDate:{importParams.ImportDateUtc},silentMode:{importParams.SilentMode},overwriteExisting:{importParams.OverwriteExisting},clearPlays:{importParams.ClearPlays},specificItems:{importParams.SpecificItems}")
        'Plausibility check of the filename
        If importParams.FileName = "" Then
            LogActionWithDatesToHistory(SecurityLogging.ScheduledLogEventIdsEnum.LogAdded, importParams.ImportDateUtc, importParams.ImportDateUtc, "No Log file specified", EventItem.DirectoryEventStatusEnum.Failed)
            If importParams.SilentMode = False Then MessageBox.Show("You must specify a log file to import from!", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            ___BRDebug.ExitMethod2(DebugMode.Normal, "no filename")
            Return False
        End If
        'Check file exists
        If System.IO.File.Exists(importParams.FileName) = False Then
            LogActionWithDatesToHistory(SecurityLogging.ScheduledLogEventIdsEnum.LogAdded, importParams.ImportDateUtc, importParams.ImportDateUtc, $"Log file not found '{importParams.FileName}'", EventItem.DirectoryEventStatusEnum.Failed)
            If importParams.SilentMode = False Then MessageBox.Show($"The log file '{importParams.FileName}' does not exist!", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            ___BRDebug.ExitMethod2(DebugMode.Normal, "File does not exist")
            Return False
        End If
        'need to know if importing a whole day, or just a section
        importParams.ImportDateUtc = importParams.ImportDateUtc.Date.AddHours(importParams.ImportDateUtc.Hour)
        'Open the source log
        Dim sourceLog = New ScheduledLogFile(_MyriadDatabase, _StationId, StationSettings.MainLogs.MediaFieldIsExternalReference, importParams.Progress)
        If importParams.Progress IsNot Nothing Then
            importParams.Progress.CurrentActionCaption = "Loading file..."
        End If
        ' Any SpecificItems value of 0 or more loads only one hour. -1 loads the whole file.
        Dim readOK = Await sourceLog.LoadFileAsync(importParams.FileName, importParams.ImportDateUtc.ToLocalTime, importParams.SilentMode, IIf(importParams.SpecificItems > -1, ScheduledLogFile.LoadPeriodEnum.SpecificHour, ScheduledLogFile.LoadPeriodEnum.All), importParams.SpecificItems)
        If readOK = False Then
            LogActionWithDatesToHistory(SecurityLogging.ScheduledLogEventIdsEnum.LogAdded, importParams.ImportDateUtc, importParams.ImportDateUtc, $"The Log file could not be read '{importParams.FileName}'", EventItem.DirectoryEventStatusEnum.Failed)
            ___BRDebug.ExitMethod2(DebugMode.Normal, "failed to read file")
            Return False
        End If
        Dim logItems = sourceLog.LogItems
        sourceLog = Nothing
        'Check if the log file had anything in it
        If logItems.Count = 0 Then
            LogActionWithDatesToHistory(SecurityLogging.ScheduledLogEventIdsEnum.LogAdded, importParams.ImportDateUtc, importParams.ImportDateUtc, $"The Log file was empty '{importParams.FileName}'", EventItem.DirectoryEventStatusEnum.Failed)
            If importParams.SilentMode = False Then MessageBox.Show("No Log Items were read from the file!", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            ___BRDebug.ExitMethod2(DebugMode.Normal, "No log items read from file")
            Return False
        End If
        'Get the start time for the first hour - this comes from the start of the log items
        Dim firstHourUtc As DateTime
        ' Nothing means DateTime.MinValue, which survives the truncation to the hour above. In
        ' that case the first item's sequence time, cut to the hour, is used instead.
        If importParams.ImportDateUtc = Nothing Then
            firstHourUtc = logItems.First.SequenceBaseDateTimeUtc
            firstHourUtc = firstHourUtc.Date.AddHours(firstHourUtc.TimeOfDay.Hours)
            importParams.ImportDateUtc = firstHourUtc
        Else
            firstHourUtc = importParams.ImportDateUtc.ToUniversalTime
        End If
        Dim firstSequenceBase = LogItemSequence.GetSequenceBaseFromUtcDateTime(firstHourUtc)
        'Check the first item is an hour start marker
        If logItems.First.ItemType <> MyriadMediaEngineCore5.MyriadItemTypes.HourStart Then
            ' Without a leading HourStart, the hour loop would treat the first real item as the
            ' hour start and overwrite its sequence fields.
            Dim hourStart = New ILog.HourStartItem With {.SequenceBase = firstSequenceBase, .HourStartDateTimeUtc = firstHourUtc, .HourMode = DbCoreShared.QaeModeEnum.LiveAssist} 'in the early pre-beta versions this was the program name instead of the hour marker - so the program name could have been ANOTHER program - this crept in somehow
            logItems.Insert(0, hourStart.GetAsLogItem)
        End If
        ' Counts the hour starts, including any inserted above. For example, 24 markers starting
        ' at 00:00 give a last hour of 23:00.
        Dim numberOfHours = logItems.Where(Function(l) l.ItemType = MyriadMediaEngineCore5.MyriadItemTypes.HourStart).Count
        Dim lastHourUtc = firstHourUtc.AddHours(numberOfHours - 1)
        'Do a check for 'hours already exist' case:
        Dim existingHourStartItems = New List(Of ILog.HourStartItem)
        Dim currentHourUtc = firstHourUtc
        ' SpecificItems holds seconds from midnight of the import date. For example, 50400 selects
        ' 14:00.
        If importParams.SpecificItems >= 0 Then currentHourUtc = firstHourUtc.Date.AddSeconds(importParams.SpecificItems)
        While currentHourUtc <= lastHourUtc
            'Check if hour exists in the log
            Dim hourStartItem = ReadHourStartItem(currentHourUtc, importParams.SilentMode)
            If hourStartItem IsNot Nothing Then
                existingHourStartItems.Add(hourStartItem)
            End If
            ' For a single hour, only that one hour is checked.
            If importParams.SpecificItems >= 0 Then Exit While 'If we are importing a specific hour then don't loop around to do others
            currentHourUtc = currentHourUtc.AddHours(1)
        End While
        If importParams.OverwriteExisting = False And existingHourStartItems.Count > 0 Then
            ' In silent mode, the overlap is neither written to history nor shown; the method just
            ' returns False.
            If importParams.SilentMode = False Then
                Dim overlappingHourStarts = Environment.NewLine & vbTab & String.Join(Environment.NewLine & vbTab, existingHourStartItems.Select(Function(h) h.HourStartDateTimeUtc.ToLocalTime.ToString).ToArray)
                ___BRDebug.Append("hours already in log: " & overlappingHourStarts.Replace(Environment.NewLine, ""), DebugMode.Normal, DebugIndent.None)
                LogActionWithDatesToHistory(SecurityLogging.ScheduledLogEventIdsEnum.LogAdded, importParams.ImportDateUtc, importParams.ImportDateUtc, "Hours already in log: " & overlappingHourStarts, EventItem.DirectoryEventStatusEnum.Failed)
                MessageBox.Show($"The log file was not imported because these hour(s) already exist in the log: {overlappingHourStarts}", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            End If
            ___BRDebug.ExitMethod2(DebugMode.Normal, "some hours already exist in log")
            Return False
        End If
        'Now we do the import by hour
        Dim addedHours = New List(Of DateTime) 'this is used to record the hours that were added so that if they abort we can delete them again
        ' The cursor is shared across hours. Each pass consumes items from one HourStart up to the
        ' next.
        Dim currentLogItem = 0
        Dim cancel = False
        Dim importHourUtc = firstHourUtc
        While importHourUtc <= lastHourUtc
            If importParams.Progress IsNot Nothing Then
                importParams.Progress.CurrentActionCaption = $"Importing {importHourUtc.ToLocalTime.ToString("g")}"
                importParams.Progress.CurrentActionProgress = 100 * ((importHourUtc - firstHourUtc).TotalHours / (lastHourUtc - firstHourUtc).TotalHours)
            End If
            Dim hourItems = New LogItems
            ' currentLogItem always points at an HourStart here. The first item is guaranteed to
            ' be one, and the inner loop stops on the next HourStart without consuming it. The
            ' file's own hour start is rewritten to the import hour.
            logItems(currentLogItem).Reference = 0
            logItems(currentLogItem).SequenceBase = LogItemSequence.GetSequenceBaseFromUtcDateTime(importHourUtc)
            logItems(currentLogItem).SequenceIndex = HourStartIndex() 'Set the hour start to the correct index
            hourItems.Add(logItems(currentLogItem)) 'the first item is the HourStart - It is the first item read from the file, so need to make sure it is correct
            currentLogItem += 1
            While currentLogItem < logItems.Count
                Dim addItem = True
                Dim logItem = logItems(currentLogItem)
                'Check if this is the next hour (start) and if it is then exit without consuming that item
                If logItem.ItemType = MyriadMediaEngineCore5.MyriadItemTypes.HourStart Then Exit While
                logItems(currentLogItem).Reference = 0
                logItems(currentLogItem).SequenceBase = LogItemSequence.GetSequenceBaseFromUtcDateTime(importHourUtc)
                ' Only the hour start gets a fixed index. Other items get -1.
                logItems(currentLogItem).SequenceIndex = -1 'Set hour item to invalid
                If params.ClearPlays = True Then
                    logItem.PlayedLocation = 0
                    logItem.PlayedDateTime = Nothing
                    logItem.PlayingLocation = 0
                    logItem.PlayingState = LogItemPlayingStateEnum.None
                    ' Clears only the ImportedFromSaved bit and leaves the other status flags.
                    logItem.ItemStatus = (logItem.ItemStatus And (Not LogItemStatusEnum.ImportedFromSaved))
                End If
                Select Case logItem.ItemType
                    Case MyriadMediaEngineCore5.MyriadItemTypes.Music,
                            MyriadMediaEngineCore5.MyriadItemTypes.RadioShow,
                            MyriadMediaEngineCore5.MyriadItemTypes.Jingle,
                            MyriadMediaEngineCore5.MyriadItemTypes.OtherNonMusic,
                            MyriadMediaEngineCore5.MyriadItemTypes.VT,
                            MyriadMediaEngineCore5.MyriadItemTypes.NonStop,
                            MyriadMediaEngineCore5.MyriadItemTypes.StartSegue
                        'Adjust the actual hour to the import hour
                        Dim newDateTimeUtc = importHourUtc.ToLocalTime + New TimeSpan(0, 0, logItem.ReferenceDateTimeUtc.TimeOfDay.Minutes, logItem.ReferenceDateTimeUtc.TimeOfDay.Seconds, logItem.ReferenceDateTimeUtc.TimeOfDay.Milliseconds)
                        ' Keeps the item's minutes, seconds and milliseconds but moves it into the
                        ' import hour. For example, an item at :17:30.250 imported into 14:00
                        ' local becomes 14:17:30.250 local and is then converted back to UTC.
                        logItem.ReferenceDateTimeUtc = newDateTimeUtc.ToUniversalTime
                    Case MyriadMediaEngineCore5.MyriadItemTypes.ProgramName
                        ' A ProgramName item with MediaId -2 marks the end of an hour and is
                        ' dropped. Count is always at least one here because the hour start was
                        ' added first, so with nothing before the marker the Stop chain lands on
                        ' the hour start.
                        If logItem.MediaId = -2 Then 'End hour marker - not needed anymore so ignore
                            addItem = False
                            If hourItems.Count > 0 Then
                                hourItems.Last.ChainType = LogItemChainTypeEnum.Stop
                            End If
                        End If
                End Select
                ' The item is still added below by index, so clearing this local does not drop it.
                logItem = Nothing
                If addItem = True Then
                    hourItems.Add(logItems(currentLogItem))
                End If
                currentLogItem += 1
            End While
            'If overwrite is true, then we remove the existing hour
            If importParams.OverwriteExisting = True Then
                'Check we can get rid of existing items
                If existingHourStartItems.Where(Function(h) h.HourStartDateTimeUtc = importHourUtc).Count > 0 Then
                    ' Only hours found by the earlier check are deleted. Rollback removes just the
                    ' hours listed in addedHours, so an existing hour deleted here is not put back
                    ' if a later hour fails.
                    If Await DeleteHourAsync(importHourUtc, Nothing, DeleteHoursParams.DeleteHoursReasonEnum.Overwriting, importParams.SilentMode) = False Then
                        LogActionWithDatesToHistory(SecurityLogging.ScheduledLogEventIdsEnum.LogAdded, importHourUtc.ToLocalTime.ToString, importHourUtc.ToLocalTime.ToString, "could not remove existing hour to overwrite it", EventItem.DirectoryEventStatusEnum.Failed)
                        cancel = True
                        Exit While
                    End If
                End If
            End If
            'All good so far, so add the hour into the log
            If AddHourInternal(importHourUtc, hourItems, True, importParams.SilentMode) Then
                ' Only hours written successfully are recorded, so rollback never deletes an hour
                ' this import did not add.
                addedHours.Add(importHourUtc)
            Else
                cancel = True
                LogActionWithDatesToHistory(SecurityLogging.ScheduledLogEventIdsEnum.LogAdded, importHourUtc.ToLocalTime.ToString, importHourUtc.ToLocalTime.ToString, "failed to write hour to the Scheduled Log", EventItem.DirectoryEventStatusEnum.Failed)
                Exit While
            End If
            If cancel = True Then
                Exit While
            End If
            'Move on the next hour
            importHourUtc = importHourUtc.AddHours(1)
        End While
        If cancel Then
            'Something went wrong so need to remove any hours that were already imported
            For Each h In addedHours
                ' The result is ignored, so one failed delete does not stop the rest of the
                ' rollback.
                Await DeleteHourAsync(h, Nothing, DeleteHoursParams.DeleteHoursReasonEnum.Overwriting, importParams.SilentMode)
            Next
        End If
        'Tidy Up
        logItems = Nothing
        If cancel Then
            If importParams.SilentMode = False Then MsgBox("An error occurred during the import.  The hours it had added have been removed again, but any existing hour it had already overwritten is not restored!", MsgBoxStyle.Exclamation)
            ___BRDebug.ExitMethod2(DebugMode.Normal, "Failed during import, rolled back")
            Return False
        End If
        'Finished the import so let's write to the History
        If addedHours.Count > 0 Then
            ' A failure to write history is swallowed, so a completed import still returns True.
            Try
                ' Hours are added in ascending order, so the first and last entries bound the
                ' imported range.
                LogActionWithDatesToHistory(SecurityLogging.ScheduledLogEventIdsEnum.LogAdded, addedHours.FirstOrDefault.ToLocalTime.ToString, addedHours.LastOrDefault.ToLocalTime.ToString, $"Imported from Log file '{importParams.FileName}'", EventItem.DirectoryEventStatusEnum.Successful)
            Catch ex As Exception

            End Try
        End If
        ___BRDebug.ExitMethod2(DebugMode.Normal, "Success")
        Return True

    End Function

#End Region

End Class
