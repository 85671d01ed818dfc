Imports System.Collections.Generic
Imports System.IO
Imports System.Windows
Imports System.Windows.Threading
Imports GaldeLio.Common5
Imports System.Windows.Controls
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.Ui
Imports GaldeLio.MyriadDatabaseCore5.Ui.Scheduling
Imports EnumDirectoryValidity = GaldeLio.Common5.___BRGeneral.CheckDirectoryResultsEnum

Partial Public Class LogView
    Inherits UserControl
    Implements IViewTileScheduledLog

#Region "Declarations"

    ''' <summary>
    ''' Works out the first unfilled hour and asks for it to be scheduled to the end of that day. It
    ''' gives up when the log is remote or not a MyriadLog, when there is no database, or when
    ''' import is disabled and there are no clocks.
    ''' </summary>
    Private Async Sub FillHourRangeInLogAsync()
    '========================================================
        '-
        '---------------------------------------------------------------------------------------------
        'Purpose:	        Fill Advert Log from what is found in the Log library
        '                       We do this in a window because it might fill in a range of several days
        'Parameters:        None

        '---------------------------------------------------------------------------------------------

        ___BRDebug.EnterMethod2(DebugMode.Normal)

        'Don't let anyone change Log or CurrentBlock whilst this code is executing
        '(Otherwise they change the rules mid-flow and it causes all sorts of problems,
        ' such as the same advert never being finished overlapping itself into the next block 
        ' and causing "opposing time jumps" messages to appear terminating the import process)

        If RemoteMode = True OrElse TypeOf (_Log) IsNot MyriadLog Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "Cannot Schedule/Import hours in RemoteMode")
            Exit Sub
        End If
        If MyriadDatabase Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "Cannot Schedule/Import hours, no Database object")
            Exit Sub
        End If
        If _Log Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "Cannot Schedule/Import hours, no Log object")
            Exit Sub
        End If

        Dim stationInfo As StationInfo = Nothing
        MyriadDatabase.Stations.TryGetValue(StationId, stationInfo)
        ' Import counts as allowed when the station is found and has a parent station, or when
        ' main log import is enabled with a priority other than None. Only otherwise do we go and
        ' look for clock assignments.
        If Not (stationInfo Is Nothing OrElse stationInfo.ParentStationId Is Nothing) OrElse
            (_Log.StationSettings.MainLogs.IsImportEnabled AndAlso _Log.StationSettings.LogImport.Priority <> StationSettings.LogImportPriorityEnum.None) Then

            'We are allowed to import.

        Else
            'If we don't have any clocks to import from, naff off

            Dim familyStationId As Integer = If(stationInfo IsNot Nothing, stationInfo.FamilyStationId, Me.StationId)
            ' When the station is not in the database's station list, its own StationId is used in
            ' place of the family station.
            Dim clockAssignmentSet As ClockAssignmentSet = Await MyriadDatabase.ScheduleStorage.ReadClockAssignmentSetAsync(0, familyStationId, False)

            ' A missing set and an empty set both count as having no clocks.
            If clockAssignmentSet Is Nothing OrElse clockAssignmentSet.ClockAssignmentItems.Count = 0 Then
                MessageBox.Show("You either need to assign some Clocks into the Clock Assignment window, or enable Log Import in " &
                                "Database settings before you can schedule or import log files semi-automatically" & vbNewLine & vbNewLine &
                                "(You can still manually import a specified Log file using the drop down ribbon options)",
                                GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
                ___BRDebug.ExitMethod2(DebugMode.Normal, "Log Import disabled, no Clock Assignments")
                Exit Sub
            End If

        End If

        'Find the first non-scheduled date in the Log that we need to import to fill up the current hour
        '(If a date in the Main Log has been scheduled, we don't import or schedule it, in case it is in the middle of importing from the auto-importer)
        Dim importStartTimeUtc As DateTime = GetFirstHourThatNeedsImporting()
        ' The range runs from the first unfilled hour to 23:59:59 on that same date. For example,
        ' a start at 14:00 covers 14:00 to 23:59:59, and a start at 23:00 covers a single hour.
        Dim importEndTimeUtc As DateTime = importStartTimeUtc.Date.Add(New TimeSpan(23, 59, 59))

        ' ToUniversalTime leaves a Utc-kind value alone but shifts a Local or Unspecified one, so
        ' the handler always receives UTC bounds.
        RaiseEvent ScheduleHours(Me, New IViewTileScheduledLog.ScheduleHoursEventArgs(ScheduleLogViewModeEnum.Scheduling, MyriadDatabase, StationId, importStartTimeUtc.ToUniversalTime,
                                                                                                                              importEndTimeUtc.ToUniversalTime))
        ___BRDebug.ExitMethod2(DebugMode.Normal, "Success")
    End Sub

    ''' <summary>
    ''' Imports a single hour from a user-chosen log file into a user-chosen day and hour of the
    ''' log. It shows a docked progress bar and, if the settings ask for it, a warnings report.
    ''' </summary>
    Private Async Sub ImportHourIntoLogAsync()
    '===========================================================================
        ' Purpose: Let user import one hour from a file into the log
        '---------------------------------------------------------------------------

        ___BRDebug.EnterMethod2(DebugMode.Normal)

        'Don't let anyone change Log or CurrentBlock whilst this code is executing
        '(Otherwise they change the rules mid-flow and it causes all sorts of problems,
        ' such as the same advert never being finished overlapping itself into the next block 
        ' and causing "opposing time jumps" messages to appear terminating the import process)
        If RemoteMode = True OrElse TypeOf (_Log) IsNot MyriadLog Then
            ' The TypeOf test is also true when _Log is Nothing, so only a real MyriadLog gets
            ' past here. The DirectCast further down relies on that.
            ___BRDebug.ExitMethod2(DebugMode.Normal, "Cannot import hours in RemoteMode")
            Exit Sub
        End If

        'Select the Logfile to display
        Dim openFileDialog As New Microsoft.Win32.OpenFileDialog
        Dim lastFilterIndex As Integer = 1
        Dim lastPath As String = ""

        If CurrentUser?.Preferences IsNot Nothing Then
            'Ensure the most recently loaded file is in the list
            lastPath = CurrentUser.Preferences.LogItems.LastImportPath
            lastFilterIndex = CurrentUser.Preferences.LogItems.LastImportFilterIndex
        End If

        'Find the most recent import path and file type, and make them the default options,
        openFileDialog.Filter = "Supported File Types|*.cls;*.csv;*.xml;*.log;*.asc;*.mml|Media List Files (*.cls)|*.cls|Comma Separated Variable Files (*.csv)|*.csv|" &
                "Myriad Main Log Files (*.mml)|*.mml|Log Files (*.log;*.asc)|*.log;*.asc|XML Files (*.xml)|*.xml"
        ' FilterIndex is 1-based, and a stored value of -1 falls back to the first filter,
        ' "Supported File Types".
        openFileDialog.FilterIndex = CInt(IIf(lastFilterIndex = -1, 1, lastFilterIndex))
        ' An empty or invalid remembered folder leaves the dialog's own default folder in place.
        If lastPath > "" AndAlso CheckDirectoryIsValid(lastPath, True) = EnumDirectoryValidity.Valid Then
            openFileDialog.InitialDirectory = lastPath
        End If
        openFileDialog.Title = "Select the file to Load into the Log"
        openFileDialog.CheckFileExists = True
        openFileDialog.Multiselect = False
        openFileDialog.FileName = ""
        openFileDialog.DefaultExt = ""

        If Not openFileDialog.ShowDialog Then
            Exit Sub
        End If

        Dim filesToImport As String() = openFileDialog.FileNames
        ' The folder and filter are remembered only once a file has actually been picked.
        If openFileDialog.FileName > "" AndAlso CurrentUser?.Preferences IsNot Nothing Then
            CurrentUser.Preferences.LogItems.LastImportPath = Path.GetDirectoryName(openFileDialog.FileName)
            CurrentUser.Preferences.LogItems.LastImportFilterIndex = openFileDialog.FilterIndex
        End If
        openFileDialog = Nothing

        ' Multiselect is off, so at most one file comes back and only the first entry is ever
        ' used.
        If filesToImport.Count = 0 Then
            'A file is needed!
            ___BRDebug.ExitMethod2(DebugMode.Normal, "No filename selected")
            Exit Sub
        End If

        'Ok, let's figure out what day and hour we want to import the hour into

        Dim firstImportDayAndHourUtc As DateTime = GetFirstHourThatNeedsImporting()
        ' This stays at -1 second for file types where no source hour is asked for, so
        ' SpecificItems is sent as -1. A chosen hour of 14:00 is sent as 50400.
        Dim firstHourToImport As TimeSpan = TimeSpan.FromSeconds(-1)
        ' The detected file type decides which questions are asked. Some types need a source hour
        ' as well as a target day and hour.
        Select Case New ScheduledLogFile().GetLogFileType(filesToImport(0))

            Case ScheduledLogFile.LogFileTypeEnum.Advert
                'If the user wants to import that into the advert log, ask what hour we want to import from 
                Dim hourToImport As TimeSpan = firstImportDayAndHourUtc.ToLocalTime.TimeOfDay
                ' The source hour defaults to the local time of day of the first unfilled hour,
                ' and only whole hours can be picked.
                If SelectTimeWindow.Show(Me, hourToImport, "Which hour do you want to load from the Advert Log into today?", "Select date/time",
                        New SelectTimeWindow.SelectTimeWindowParams With {.TimeCanOnlySelectHours = True,
                                                                          .TimeParts = SelectTimeWindow.SelectTimeWindowParams.TimePartsEnum.Hours}) = False Then Exit Sub
                Dim importDayAndHourLocal As DateTime = firstImportDayAndHourUtc.ToLocalTime
                If SelectDateTimeWindow.Show(Me, importDayAndHourLocal, "Which day and hour in the Log do you want to load the hour's adverts into?",
                      "Select date/time", New SelectDateTimeWindow.SelectDateTimeWindowParams With {.TimeCanOnlySelectHours = True, .ShowSeconds = False}) = False Then Exit Sub
                ' The user picks in local time, but the import takes UTC.
                firstImportDayAndHourUtc = importDayAndHourLocal.ToUniversalTime
                firstHourToImport = hourToImport

            Case ScheduledLogFile.LogFileTypeEnum.ScheduleList, ScheduledLogFile.LogFileTypeEnum.ScheduleLogLib, ScheduledLogFile.LogFileTypeEnum.MyriadMainLog, ScheduledLogFile.LogFileTypeEnum.Music
                'If the user wants to import that into the main log, ask what hour we want to import from 
                Dim hourToImport As TimeSpan = firstImportDayAndHourUtc.ToLocalTime.TimeOfDay
                If SelectTimeWindow.Show(Me, hourToImport, "Which hour do you want to load from the Music Log?", "Select date/time",
                        New SelectTimeWindow.SelectTimeWindowParams With {.TimeCanOnlySelectHours = True,
                                                                          .TimeParts = SelectTimeWindow.SelectTimeWindowParams.TimePartsEnum.Hours}) = False Then Exit Sub
                Dim importDayAndHourLocal As DateTime = firstImportDayAndHourUtc.ToLocalTime
                If SelectDateTimeWindow.Show(Me, importDayAndHourLocal, "Which day and hour in the Log do you want to load the hour into?",
                     "Select date/time", New SelectDateTimeWindow.SelectDateTimeWindowParams With {.TimeCanOnlySelectHours = True, .ShowSeconds = False}) = False Then Exit Sub
                firstImportDayAndHourUtc = importDayAndHourLocal.ToUniversalTime
                firstHourToImport = hourToImport

            Case ScheduledLogFile.LogFileTypeEnum.FutureLogEntries
                'If the user wants to import a future schedule, just ask what day and time we want to insert the hour and leave it at that
                'Same code as above, removing the line grabbing the firstHourToImport variable
                Dim importDayAndHourLocal As DateTime = firstImportDayAndHourUtc.ToLocalTime
                If SelectDateTimeWindow.Show(Me, importDayAndHourLocal, "Which day and hour in the Log do you want to load the hour into?",
                        "Select date/time", New SelectDateTimeWindow.SelectDateTimeWindowParams With {.TimeCanOnlySelectHours = True, .ShowSeconds = False}) = False Then Exit Sub
                firstImportDayAndHourUtc = importDayAndHourLocal.ToUniversalTime

            ' This type is turned away before any progress bar is requested, so there is nothing
            ' to release.
            Case ScheduledLogFile.LogFileTypeEnum.MusicripsRCSListing
                'If the user wants to import an Music Export file, it can't import an arbitary number of hours
                MessageBox.Show("You cannot import a single hour from an RCS XML file", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Exit Sub

            Case Else 'Otherwise just ask what day and time we want to insert the hour and leave it at that
                'Same code as above, removing the line grabbing the firstHourToImport variable
                Dim importDayAndHourLocal As DateTime = firstImportDayAndHourUtc.ToLocalTime
                If SelectDateTimeWindow.Show(Me, importDayAndHourLocal, "Which day and hour in the Log do you want to load the list into?",
                     "Select date/time", New SelectDateTimeWindow.SelectDateTimeWindowParams With {.TimeCanOnlySelectHours = True, .ShowSeconds = False}) = False Then Exit Sub
                firstImportDayAndHourUtc = importDayAndHourLocal.ToUniversalTime

        End Select

        Dim progress As ProgressClass = Nothing
        If AppCallback IsNot Nothing Then
            ' The progress bar exists only when AppCallback is set. Otherwise progress stays
            ' Nothing throughout.
            progress = AppCallback.RequestDockedProgressBar(Me, IAppCallback.RequestProgressBarStyleEnum.MainLogDisplay)
            If progress IsNot Nothing Then
                With progress
                    .MultiLineCaption = "Importing Hour..."
                    .AddAction("Importing")
                End With
                AppCallback.DisplayDockedProgressBar(Me, progress)
            End If
        End If

        'We can only import one file type at once
        Dim importParams As New MyriadLog.ImportLogSectionParams With {.FileName = filesToImport(0), .ImportDateUtc = firstImportDayAndHourUtc, .SilentMode = False, .OverwriteExisting = False, .ClearPlays = True, .SpecificItems = CSng(firstHourToImport.TotalSeconds)}
        ' Existing items are not overwritten, plays are cleared, and the method is told not to run
        ' silently.
        If Await DirectCast(_Log, MyriadLog).ImportLogSectionAsync(importParams) = True Then
            If progress IsNot Nothing Then
                progress.CurrentActionProgress = 100
            End If

            'Step to the position
            Await JumpToAsync(importParams.ImportDateUtc)

            ' The bar is released only after the view has moved to the imported hour.
            If AppCallback IsNot Nothing Then
                AppCallback.ReleaseDockedProgressBar(Me, progress)
                progress = Nothing
            End If

            If _Log.StationSettings.Scheduling.AutoWarningsReportAfterMainLogImport = True Then
                ' The report starts and ends at the same imported hour, so it covers just that
                ' hour.
                Dim reportWindow As Reports.ReportWindow = Ui.Reports.ScheduledLog.RunScheduleWarningsReport(Me, _Log, importParams.ImportDateUtc, importParams.ImportDateUtc,
                                                                                                          False)
                If reportWindow IsNot Nothing Then
                    reportWindow.OpenReportItemDelegate = AddressOf OpenReportItemHandlerAsync
                End If
            End If

            MessageBox.Show("The hour from the Log file '" & importParams.FileName & "' has been imported successfully.", GetApplicationTitle,
                            MessageBoxButton.OK, MessageBoxImage.Information)
        Else
            ' On failure the bar is released and no success message is shown.
            If AppCallback IsNot Nothing Then
                AppCallback.ReleaseDockedProgressBar(Me, progress)
                progress = Nothing
            End If
        End If

        ___BRDebug.ExitMethod2(DebugMode.Normal, "Success")
    End Sub

#End Region


End Class
