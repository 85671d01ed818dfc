' Collects a media item's played-log history into a day-by-hour grid aligned to whole weeks, and
' checks scheduling separation rules around a test date. ReadScheduledLogHistoryAndWarningsAsync
' starts ReadScheduledLogHistoryAsync and CheckRulesAgainstScheduleHistoryAsync together and waits
' for both. The history readers build a private list and publish it through ScheduledLogHistory
' only at the end, which raises PropertyChanged and ScheduledHistoryChanged, while
' IsReadingScheduleHistory marks a read in progress. The rule check fills RulesResults with three
' RuleResult rows and adds their Details on the dispatcher from background tasks. Property setters
' raise PropertyChanged only when the value actually changes.
#Region " Imports "

Imports GaldeLio.Common5
Imports GaldeLio.HardwareServiceCore5
Imports GaldeLio.Multimedia5
Imports GaldeLio.MyriadCore5.Collections.ObjectModel
Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.MyriadCore5.MessagePassing
Imports GaldeLio.MyriadCore5.Utilities
Imports GaldeLio.MyriadCore5.Utilities.AsynchronousFileIO
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.Configuration
Imports GaldeLio.MyriadDatabaseCore5.Converters
Imports GaldeLio.MyriadDatabaseCore5.Schedule
Imports GaldeLio.MyriadDatabaseCore5.UI
Imports GaldeLio.MyriadMediaEngineCore5
Imports Prism.Commands
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports GaldeLio.SmoothStream5

#End Region

''' <summary>The ViewModel for all Log Item Info - shows content in Grid Layout - 'About' & 'Rules'</summary>
''' <remarks>Show Item History and Future Schedule in Grid Layout</remarks>
Public Class MediaItemInfoViewModel : Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised by NotifyPropertyChanged, which passes the name of the calling property through
    ''' CallerMemberName.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#Region " Public Properties "

    ''' <summary>
    ''' Week start of the range last read by a history reader. The setter is private, so only the
    ''' readers in this class change it, and they also read it back when building the SQL
    ''' parameters.
    ''' </summary>
    Public Property StartDateTime As Date
        Get
            Return _StartDateTime
        End Get
        Private Set
            If Not _StartDateTime.Equals(Value) Then
                _StartDateTime = Value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Last day of the range last read, six days after the week start of the requested end date.
    ''' The queries extend it to the final millisecond of that day.
    ''' </summary>
    Public Property EndDateTime As Date
        Get
            Return _EndDateTime
        End Get
        Private Set
            If Not _EndDateTime.Equals(Value) Then
                _EndDateTime = Value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    Public Property MediaItemViewModel As MediaItemViewModel
        Get
            Return _MediaItemViewModel
        End Get
        Set
            ' When the current value is Nothing, any assignment, including Nothing, raises
            ' PropertyChanged. Otherwise a change is detected through MediaItemViewModel.Equals.
            If _MediaItemViewModel Is Nothing OrElse Not _MediaItemViewModel.Equals(Value) Then
                _MediaItemViewModel = Value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    ' This is set if we are on the Program Log screen
    Public Property IgnoreLogReference As Integer
        Get
            Return _IgnoreLogReference
        End Get
        Set
            ' CheckRulesAgainstScheduleHistoryAsync reads the backing field and copies it into
            ' every ReadNearestPlaysParams it builds.
            If Not _IgnoreLogReference.Equals(Value) Then
                _IgnoreLogReference = Value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

#End Region

#Region " Private Fields "

    Private _StartDateTime, _EndDateTime As Date
    Private _MediaItemViewModel As MediaItemViewModel
    Private _IgnoreLogReference As Integer
    Private _IsReadingScheduleHistory As Boolean
    ''' <summary>
    ''' Stays Nothing until a reader publishes a finished grid, and the readers reset it to Nothing
    ''' when they start.
    ''' </summary>
    Private _ScheduledLogHistory As List(Of ItemDayHourCount)
    ''' <summary>
    ''' Created once and never replaced. Its contents are cleared and refilled on the dispatcher by
    ''' CheckRulesAgainstScheduleHistoryAsync, so the view can bind to this single instance.
    ''' </summary>
    Private _RulesResults As New ObservableCollection(Of RuleResult)

    ''' <summary>
    ''' Raised after PropertyChanged each time ScheduledLogHistory is reassigned, including the
    ''' reset to Nothing at the start of a read.
    ''' </summary>
    Public Event ScheduledHistoryChanged As EventHandler(Of EventArgs)

#End Region

#Region " Public Properties "

    ''' <summary>
    ''' The history readers set this to True just before clearing the grid and set it back to False
    ''' on each return path that follows.
    ''' </summary>
    Public Property IsReadingScheduleHistory As Boolean
        Get
            Return _IsReadingScheduleHistory
        End Get
        Set
            If Not _IsReadingScheduleHistory.Equals(Value) Then
                _IsReadingScheduleHistory = Value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    Public Property ScheduledLogHistory As List(Of ItemDayHourCount)
        Get
            Return _ScheduledLogHistory
        End Get
        Set
            ' List.Equals compares references, so assigning a newly built list always notifies.
            ' Reassigning the same instance notifies only when the current value is Nothing.
            If _ScheduledLogHistory Is Nothing OrElse Not _ScheduledLogHistory.Equals(Value) Then
                _ScheduledLogHistory = Value
                NotifyPropertyChanged()
                ' Exceptions thrown by ScheduledHistoryChanged handlers are swallowed here, so a
                ' failing subscriber cannot abort the reader that is publishing the grid.
                Try
                    RaiseEvent ScheduledHistoryChanged(Me, New EventArgs)
                Catch ex As Exception
                End Try
            End If
        End Set
    End Property

    ''' <summary>
    ''' Read-only so the bound collection instance never changes. Only its items are replaced.
    ''' </summary>
    Public ReadOnly Property RulesResults As ObservableCollection(Of RuleResult)
        Get
            Return _RulesResults
        End Get
    End Property

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Leaves MediaItemViewModel as Nothing. Until it is assigned, the wrapper skips the history
    ''' read and the rule check returns False.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Sub New(ByVal curMediaItemVm As MediaItemViewModel, ByVal ignoreLogReference As Integer)
        ' We need to set these directly so that the NotifyPropertyChanged event is called
        MediaItemViewModel = curMediaItemVm
        ' Me. is required here because the parameter has the same name as the property. Without
        ' it, the value would be assigned only to the parameter.
        Me.IgnoreLogReference = ignoreLogReference
    End Sub

#End Region

#Region " Public Procedures "

    ''' <summary>
    ''' CallerMemberName fills propName with the calling property's name, so the setters call this
    ''' without arguments.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(<CallerMemberName> Optional ByVal propName As String = "")
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

#End Region

#Region " Scheduled Log History "

    ''' <summary>Reads the Scheduled Log History of the Item and checks the scheduling rules.</summary>
    ''' <param name="database">Database from which to read History</param>
    ''' <remarks>This kicks off 2 processes and waits for them to complete.</remarks>
    Public Async Function ReadScheduledLogHistoryAndWarningsAsync(ByVal database As MyriadDatabase, ByVal stationId As Integer, ByVal readHistory As Boolean,
                                                                  ByVal checkWarnings As Boolean,
                                                                  ByVal testDateLocal As Date, ByVal numberOfDays As Integer, ByVal ct As CancellationToken,
                                                                  ByVal silentMode As Boolean) As Task(Of Boolean)
        ' Builds a list holding zero, one or two tasks. With both flags False, Task.WhenAll on the
        ' empty list finishes at once and True is returned. The Boolean results of the tasks are
        ' never inspected, so this returns False only when an exception escapes one of them.
        Try
            Dim taskList As New List(Of Task(Of Boolean))
            If readHistory Then
                ' The history read needs a loaded MediaItem, because the artist ids come from
                ' MediaItem.Artists. For example, numberOfDays 7 with testDate Wednesday the 10th
                ' asks for the 3rd to the 17th, which the reader then widens to whole weeks.
                If MediaItemViewModel?.MediaItem IsNot Nothing Then
                    ' reads history of all subsequent days as per days ago - we don't call the other day's history 
                    ' as it is stored in the database
                    taskList.Add(Me.ReadScheduledLogHistoryAsync(database, stationId, testDateLocal.AddDays(-1 * numberOfDays),
                                                                 testDateLocal.AddDays(numberOfDays), MediaItemViewModel.MediaId,
                                                                 MediaItemViewModel.MediaItem.Artists.Select(Function(a) a.ArtistId).ToList, ct, silentMode))
                End If
            End If
            If checkWarnings Then
                ' Does not depend on readHistory. The rule check applies its own guards on the
                ' database and MediaItemViewModel.
                taskList.Add(CheckRulesAgainstScheduleHistoryAsync(database, stationId, testDateLocal, ct, silentMode))
            End If
            ' Both tasks run concurrently on this instance. One writes ScheduledLogHistory and the
            ' date properties, the other writes RulesResults.
            Await Task.WhenAll(taskList)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Counts played Log entries by local day and hour over whole weeks: the item's own plays go
    ''' into ItemPlayCount from one query, and plays of other items by each artist go into
    ''' ArtistPlayCount from one query per artist. It returns False on invalid input, a missing
    ''' connection or log, or cancellation. Other query errors are reported and skipped, so True can
    ''' come back with partial counts.
    ''' </summary>
    Public Async Function ReadScheduledLogHistoryAsync(ByVal database As MyriadDatabase, ByVal stationId As Integer,
                                                       ByVal startDateLocal As Date, ByVal endDateLocal As Date, ByVal mediaId As Integer,
                                                       ByVal artists As List(Of Integer), ByVal ct As CancellationToken,
                                                       ByVal silentMode As Boolean) As Task(Of Boolean)
        If database Is Nothing Then Return False
        If stationId < 0 Then Return False
        ' At least one of the media id or the artist list must be usable. A mediaId of 0 with
        ' artists reads only artist history.
        If mediaId <= 0 AndAlso (artists Is Nothing OrElse artists.Count <= 0) Then Return False
        IsReadingScheduleHistory = True
        ' Clearing the published grid first lets the view drop the previous item's history while
        ' the new one is built.
        ScheduledLogHistory = Nothing
        ' The flag was set just above, so it has to be cleared before this early return.
        If startDateLocal = Nothing Then
            IsReadingScheduleHistory = False
            Return False
        End If
        Try
            ' The Using block disposes the connection on every exit from it, including the early
            ' returns inside it.
            Using cn As SqlConnection = Await database.GetNewDbConnectionAsync(False)
                If cn Is Nothing Then
                    IsReadingScheduleHistory = False
                    Return False
                End If
                If ct.IsCancellationRequested Then
                    IsReadingScheduleHistory = False
                    Return False
                End If
                ' Set the date range to Monday to Sunday
                Dim startDateTevs As Date = StartOfWeek(startDateLocal)
                ' Marking the value as Local makes the later ToUniversalTime calls convert it from
                ' local time.
                If startDateTevs.Kind = DateTimeKind.Unspecified Then
                    startDateTevs = DateTime.SpecifyKind(startDateTevs, DateTimeKind.Local)
                End If
                ' The end is pushed to six days after the week start of endDateLocal, so the range
                ' always ends on the last day of a whole week.
                Dim endDateTevs As Date = StartOfWeek(endDateLocal).AddDays(6) ' first Sunday >= endDateTevs
                If endDateTevs.Kind = DateTimeKind.Unspecified Then
                    endDateTevs = DateTime.SpecifyKind(endDateTevs, DateTimeKind.Local)
                End If
                ' These must be assigned before the SQL parameters are built, because the
                ' parameters read them back through Me.
                StartDateTime = startDateTevs
                EndDateTime = endDateTevs
                Dim tempDayHourCounts As New List(Of ItemDayHourCount) ' start with empty List
                Dim currentDate As Date = StartDateTime
                Dim counter As Integer
                ' Fills the grid a week at a time, adding a separator between weeks. Example:
                ' start Monday the 3rd, end Sunday the 23rd. The loop adds the 3rd to the 9th,
                ' then a separator because the 10th is before the 23rd, then the 10th to the 16th
                ' and a separator, then the 17th to the 23rd. Now currentDate is the 24th, so no
                ' separator is added, giving 21 day rows and 2 separators.
                Do While currentDate <= EndDateTime
                    ' add 7 days to the List of Items in each row - used for display purposes only
                    For counter = 1 To 7
                        tempDayHourCounts.Add(New ItemDayHourCount With {.ScheduledDate = currentDate})
                        currentDate += TimeSpan.FromDays(1) ' Next day
                    Next
                    ' add a separator line for each week - not displayed - used for the 3 different weeks
                    If currentDate < EndDateTime Then tempDayHourCounts.Add(New ItemDayHourCount) ' append separator
                Loop
                ' The shared playout log object is used here only to process the SQL text. If none
                ' is returned, the read ends with False.
                Dim schedHistoryLog As MyriadLog = database.GetSharedPlayoutLog(stationId, silentMode)
                If schedHistoryLog Is Nothing Then
                    IsReadingScheduleHistory = False
                    Return False
                End If
                If mediaId > 0 Then
                    ' Selects only SequenceBase, because a play's time is recovered entirely from
                    ' that value.
                    Dim sql As String = "SELECT [Log].SequenceBase " &
                        "FROM [Log] " & vbCrLf &
                        "WHERE [Log].MediaId=@MediaId and [Log].SequenceBase>=@StartSequence  AND [Log].ItemStatus=@itemStatus  " & vbCrLf &
                        "AND [Log].SequenceBase<=@EndSequence"
                    sql &= " ORDER BY [Log].SequenceBase,[Log].SequenceIndex "
                    sql = schedHistoryLog.ProcessSqlString(sql)
                    Using cmd As New SqlCommand(sql, cn)
                        cmd.Parameters.AddWithValue("@MediaId", mediaId)
                        cmd.Parameters.AddWithValue("@StartSequence", LogItemSequence.GetSequenceBaseFromUtcDateTime(Me.StartDateTime.ToUniversalTime)) ' First millisecond
                        ' The end bound is the last millisecond of the final day. For EndDateTime
                        ' Sunday the 23rd at 00:00, this is 23:59:59.999 local time on the 23rd,
                        ' converted to UTC before turning it into a sequence base.
                        cmd.Parameters.AddWithValue("@EndSequence", LogItemSequence.GetSequenceBaseFromUtcDateTime(Me.EndDateTime.AddDays(1).AddMilliseconds(-1).ToUniversalTime)) ' Last millisecond
                        ' Only entries with the LogPlayed status count as plays.
                        cmd.Parameters.AddWithValue("@itemStatus", LogItemStatusEnum.LogPlayed)
                        Try
                            Using rdr As SqlDataReader = Await cmd.ExecuteReaderAsync(ct)
                                ' Rows arrive ordered by SequenceBase, so consecutive rows usually
                                ' fall on the same day. The current day row is reused until the
                                ' local date changes, which avoids searching the whole grid for
                                ' every row.
                                Dim dayHourCount As ItemDayHourCount = Nothing
                                Do While Await rdr.ReadAsync(ct)
                                    ' Sequence base to UTC, then to local time, so the day and
                                    ' hour buckets follow local time rather than UTC.
                                    Dim playDateTimeUtc As DateTime = LogItemSequence.GetUtcDateTimeFromSequenceBase(DatabaseFn.SafeItem(Of Integer)(rdr, "SequenceBase", 0))
                                    Dim playDateTimeLocal As DateTime = playDateTimeUtc.ToLocalTime
                                    ' If the Item is repeated more than once in the Log the dayHourCount will be OK - no need for a cache
                                    If dayHourCount IsNot Nothing AndAlso dayHourCount.ScheduledDate <> playDateTimeLocal.Date Then
                                        dayHourCount = Nothing ' forces search for new date
                                    End If
                                    If dayHourCount Is Nothing Then
                                        dayHourCount = tempDayHourCounts.Where(Function(i) i.ScheduledDate = playDateTimeLocal.Date).FirstOrDefault
                                        ' A row added here is appended after the last week, so
                                        ' later rows in the list are not guaranteed to be in week
                                        ' order.
                                        If dayHourCount Is Nothing Then
                                            ' So the item is not in the schedule - it was played outside the current schedule. 
                                            ' Add entries for HourCount
                                            Dim NewItemDayHourCount As New ItemDayHourCount With {.ScheduledDate = playDateTimeLocal.Date}
                                            dayHourCount = NewItemDayHourCount
                                            tempDayHourCounts.Add(dayHourCount)
                                        End If
                                    End If
                                    ' HourCount is indexed by local hour 0 to 23, and a slot is
                                    ' created only when a play lands in it. Example: three plays
                                    ' between 14:00 and 14:59 on one day create the slot with 1
                                    ' and then raise it to 2 and 3.
                                    If dayHourCount.HourCount(playDateTimeLocal.Hour) Is Nothing Then
                                        dayHourCount.HourCount(playDateTimeLocal.Hour) = New ItemDayHourCount.HourCountClass(1, 0)
                                    ElseIf dayHourCount.HourCount(playDateTimeLocal.Hour).ItemPlayCount = 0 Then
                                        dayHourCount.HourCount(playDateTimeLocal.Hour).ItemPlayCount = 1
                                    Else
                                        dayHourCount.HourCount(playDateTimeLocal.Hour).ItemPlayCount += 1
                                    End If
                                Loop
                            End Using
                        Catch taskCanceled As TaskCanceledException
                            ' On cancellation nothing is published. The partly filled grid is
                            ' dropped and the flag is cleared.
                            IsReadingScheduleHistory = False
                            Return False
                        Catch ex As Exception
                            ' Other read errors are reported and the method carries on to the
                            ' artist query with whatever it has counted so far.
                            ReportError($"reading the Scheduled Log History from the database for Media Item {mediaId}", ex, True)
                        End Try
                    End Using
                End If
                ' Checked between the two queries so that a cancel skips the artist reads.
                If ct.IsCancellationRequested Then
                    IsReadingScheduleHistory = False
                    Return False
                End If
                If artists IsNot Nothing AndAlso artists.Count > 0 Then
                    ' The WHERE condition on MediaArtists.ArtistId keeps only log rows that have a
                    ' matching artist row. Excluding @ignoreMediaId keeps the item's own plays out
                    ' of the artist count.
                    Dim historySql As String =
                        "SELECT [Log].SequenceBase" & vbCrLf &
                        "FROM  [Log] LEFT OUTER JOIN  MediaArtists ON [Log].MediaId = MediaArtists.MediaId " & vbCrLf &
                        "WHERE  MediaArtists.ArtistId=@artistId AND [Log].SequenceBase>=@StartSequence " &
                        " AND [Log].MediaId<>@ignoreMediaId " &
                        " AND [Log].ItemStatus=@itemStatus  " & vbCrLf &
                        "AND [Log].SequenceBase<=@EndSequence " &
                        "ORDER BY [Log].SequenceBase,[Log].SequenceIndex "

                    historySql = schedHistoryLog.ProcessSqlString(historySql)
                    Using cmd As New SqlCommand(historySql, cn)
                        ' The parameter is created once so the single command can be reused for
                        ' every artist, with only its value changing in the loop.
                        cmd.Parameters.AddWithValue("@artistId", 0) ' dummy placeholder - set later in loop below
                        cmd.Parameters.AddWithValue("@StartSequence", LogItemSequence.GetSequenceBaseFromUtcDateTime(Me.StartDateTime.ToUniversalTime)) ' First millisecond
                        cmd.Parameters.AddWithValue("@EndSequence", LogItemSequence.GetSequenceBaseFromUtcDateTime(Me.EndDateTime.AddDays(1).AddMilliseconds(-1).ToUniversalTime)) ' Last millisecond
                        cmd.Parameters.AddWithValue("@itemStatus", LogItemStatusEnum.LogPlayed)
                        cmd.Parameters.AddWithValue("@ignoreMediaId", mediaId)
                        ' One query per artist. A play of another song credited to two of the
                        ' item's artists is returned by both queries, so it is counted twice in
                        ' ArtistPlayCount.
                        For Each artistId As Integer In artists
                            cmd.Parameters("@artistId").Value = artistId
                            Try
                                Using rdr As SqlDataReader = Await cmd.ExecuteReaderAsync(ct)
                                    ' The cached day row is reset for each artist because each
                                    ' reader starts again from the earliest sequence.
                                    Dim dayHourCount As ItemDayHourCount = Nothing
                                    Do While Await rdr.ReadAsync(ct)
                                        Dim playDateTimeUtc As DateTime = LogItemSequence.GetUtcDateTimeFromSequenceBase(DatabaseFn.SafeItem(Of Integer)(rdr, "SequenceBase", 0))
                                        Dim playDateTimeLocal As DateTime = playDateTimeUtc.ToLocalTime
                                        ' If the Item is repeated more than once in the Log the dayHourCount will be OK - no need for a cache
                                        If dayHourCount IsNot Nothing AndAlso dayHourCount.ScheduledDate <> playDateTimeLocal.Date Then
                                            dayHourCount = Nothing ' forces search for new date
                                        End If
                                        If dayHourCount Is Nothing Then
                                            dayHourCount = tempDayHourCounts.Where(Function(i) i.ScheduledDate = playDateTimeLocal.Date).FirstOrDefault
                                            If dayHourCount Is Nothing Then
                                                ' So the item is not in the schedule - it was played outside the current schedule. 
                                                ' Add entries for HourCount
                                                Dim NewItemDayHourCount As New ItemDayHourCount With {.ScheduledDate = playDateTimeLocal.Date}
                                                dayHourCount = NewItemDayHourCount
                                                tempDayHourCounts.Add(dayHourCount)
                                            End If
                                        End If
                                        If dayHourCount.HourCount(playDateTimeLocal.Hour) Is Nothing Then
                                            ' For artist plays the count goes in the second
                                            ' constructor argument, while item plays above use the
                                            ' first.
                                            dayHourCount.HourCount(playDateTimeLocal.Hour) = New ItemDayHourCount.HourCountClass(0, 1)
                                        ElseIf dayHourCount.HourCount(playDateTimeLocal.Hour).ArtistPlayCount = 0 Then
                                            dayHourCount.HourCount(playDateTimeLocal.Hour).ArtistPlayCount = 1
                                        Else
                                            dayHourCount.HourCount(playDateTimeLocal.Hour).ArtistPlayCount += 1
                                        End If
                                        ' If we are not reading the media item Log History then set the ItemPlayCount
                                        ' We are currently only looking for artist plays only
                                        If mediaId <= 0 Then
                                            If dayHourCount.HourCount(playDateTimeLocal.Hour) Is Nothing Then
                                                dayHourCount.HourCount(playDateTimeLocal.Hour) = New ItemDayHourCount.HourCountClass
                                            End If
                                            dayHourCount.HourCount(playDateTimeLocal.Hour).ItemPlayCount = dayHourCount.HourCount(playDateTimeLocal.Hour).ArtistPlayCount
                                        End If
                                    Loop
                                End Using
                            Catch taskCanceled As TaskCanceledException
                                IsReadingScheduleHistory = False
                                Return False
                            Catch ex As Exception
                                ' An error for one artist is reported and the loop moves on to the
                                ' next artist.
                                ReportError($"reading the Scheduled Log History from the database for first artist of Media Item {mediaId}", ex, True)
                            End Try
                        Next
                    End Using
                End If

                ' we only assign the collection when it is complete - otherwise the View's ItemsControl displays the items as they are generated
                ScheduledLogHistory = tempDayHourCounts
            End Using
        Catch ex As Exception
            ' Errors outside the inner queries are reported using the caller's silentMode. The
            ' grid is not published, but execution falls through, so True is still returned.
            ReportError($"opening a connection to the database to read the Scheduled Log History for Media Item {mediaId}", ex, silentMode)
        End Try
        IsReadingScheduleHistory = False
        Return True
    End Function

    ''' <summary>
    ''' Builds the same week grid, but counts played log entries of one item type whose InformationN
    ''' column equals attributeNumber. It returns a BooleanResult that carries a message on several
    ''' failures. Unlike ReadScheduledLogHistoryAsync, a query error here ends the read without
    ''' publishing anything.
    ''' </summary>
    Public Async Function ReadScheduledLogAttributeHistoryAsync(ByVal database As MyriadDatabase, ByVal stationId As Integer,
                                                                ByVal startDateLocal As Date, ByVal endDateLocal As Date,
                                                                ByVal itemType As MediaItemTypes,
                                                                ByVal attributeType As AttributeTypeInfo.AttributesTypeEnum, ByVal attributeNumber As Integer,
                                                                ByVal ct As Threading.CancellationToken) As Task(Of BooleanResult)
        If database Is Nothing Then Return New BooleanResult(False)
        If stationId < 0 Then Return New BooleanResult(False)
        ' The empty Case lets Songs, Links and Adverts continue. Every other type is refused
        ' before any state is touched.
        Select Case itemType
            Case MediaItemTypes.Song, MediaItemTypes.Link, MediaItemTypes.Advert
            Case Else
                Return New BooleanResult(False, "Item History can only be displayed for Songs, Links and Adverts")
        End Select
        IsReadingScheduleHistory = True
        ScheduledLogHistory = Nothing
        If startDateLocal = Nothing Then
            IsReadingScheduleHistory = False
            Return New BooleanResult(False)
        End If
        Try
            Using cn As SqlConnection = Await database.GetNewDbConnectionAsync(False)
                If cn Is Nothing Then
                    IsReadingScheduleHistory = False
                    Return New BooleanResult(False, "Could not get a connection to the database")
                End If
                If ct.IsCancellationRequested Then
                    IsReadingScheduleHistory = False
                    Return New BooleanResult(False)
                End If
                ' Set the date range to Monday to Sunday
                Dim startDateTevs As Date = StartOfWeek(startDateLocal)
                If startDateTevs.Kind = DateTimeKind.Unspecified Then
                    startDateTevs = DateTime.SpecifyKind(startDateTevs, DateTimeKind.Local)
                End If
                Dim endDateTevs As Date = StartOfWeek(endDateLocal).AddDays(6) ' first Sunday >= endDateTevs
                If endDateTevs.Kind = DateTimeKind.Unspecified Then
                    endDateTevs = DateTime.SpecifyKind(endDateTevs, DateTimeKind.Local)
                End If
                StartDateTime = startDateTevs
                EndDateTime = endDateTevs
                Dim tempDayHourCounts As New List(Of ItemDayHourCount) ' start with empty List
                Dim currentDate As Date = StartDateTime
                Dim counter As Integer
                Do While currentDate <= EndDateTime
                    ' add 7 days to the List of Items in each row - used for display purposes only
                    For counter = 1 To 7
                        tempDayHourCounts.Add(New ItemDayHourCount With {.ScheduledDate = currentDate})
                        currentDate += TimeSpan.FromDays(1) ' Next day
                    Next
                    ' add a separator line for each week - not displayed - used for the 3 different weeks
                    If currentDate < EndDateTime Then tempDayHourCounts.Add(New ItemDayHourCount) ' append separator
                Loop
                ' Silent mode is always passed as True here, because this method reports failures
                ' through its BooleanResult.
                Dim schedHistoryLog As MyriadLog = database.GetSharedPlayoutLog(stationId, True)
                If schedHistoryLog Is Nothing Then
                    IsReadingScheduleHistory = False
                    Return New BooleanResult(False, "Could not open a connection to the scheduled Log")
                End If
                ' Scheduled Log attribute information is in Information1...Information5
                Dim sql As String = "SELECT [Log].SequenceBase " &
                "FROM [Log] " & vbCrLf &
                "WHERE [Log].ItemType=@ItemType and [Log].SequenceBase>=@StartSequence  AND [Log].ItemStatus=@itemStatus  " & vbCrLf &
                "AND [Log].SequenceBase<=@EndSequence"
                ' Column names cannot be SQL parameters, so the column is chosen in the text while
                ' the compared value stays parameterised. Example: an attributeType whose value is
                ' 2 appends " AND Information3=@Information".
                sql &= $" AND Information{attributeType + 1 }=@Information"
                sql &= " ORDER BY [Log].SequenceBase,[Log].SequenceIndex "
                sql = schedHistoryLog.ProcessSqlString(sql)
                Using cmd As New SqlCommand(sql, cn)
                    ' CInt sends the item type as an integer rather than as an enum value.
                    cmd.Parameters.AddWithValue("@ItemType", CInt(itemType))
                    cmd.Parameters.AddWithValue("@Information", attributeNumber)
                    cmd.Parameters.AddWithValue("@StartSequence", LogItemSequence.GetSequenceBaseFromUtcDateTime(Me.StartDateTime.ToUniversalTime)) ' First millisecond
                    cmd.Parameters.AddWithValue("@EndSequence", LogItemSequence.GetSequenceBaseFromUtcDateTime(Me.EndDateTime.AddDays(1).AddMilliseconds(-1).ToUniversalTime)) ' Last millisecond
                    cmd.Parameters.AddWithValue("@itemStatus", LogItemStatusEnum.LogPlayed)
                    Try
                        Using rdr As SqlDataReader = Await cmd.ExecuteReaderAsync(ct)
                            Dim dayHourCount As ItemDayHourCount = Nothing
                            Do While Await rdr.ReadAsync(ct)
                                Dim playDateTimeUtc As DateTime = LogItemSequence.GetUtcDateTimeFromSequenceBase(DatabaseFn.SafeItem(Of Integer)(rdr, "SequenceBase", 0))
                                Dim playDateTimeLocal As DateTime = playDateTimeUtc.ToLocalTime
                                ' If the Item is repeated more than once in the Log the dayHourCount will be OK - no need for a cache
                                If dayHourCount IsNot Nothing AndAlso dayHourCount.ScheduledDate <> playDateTimeLocal.Date Then
                                    dayHourCount = Nothing ' forces search for new date
                                End If
                                If dayHourCount Is Nothing Then
                                    dayHourCount = tempDayHourCounts.Where(Function(i) i.ScheduledDate = playDateTimeLocal.Date).FirstOrDefault
                                    If dayHourCount Is Nothing Then
                                        ' So the item is not in the schedule - it was played outside the current schedule. 
                                        ' Add entries for HourCount
                                        Dim NewItemDayHourCount As New ItemDayHourCount With {.ScheduledDate = playDateTimeLocal.Date}
                                        dayHourCount = NewItemDayHourCount
                                        tempDayHourCounts.Add(dayHourCount)
                                    End If
                                End If
                                If dayHourCount.HourCount(playDateTimeLocal.Hour) Is Nothing Then
                                    ' Only ItemPlayCount is filled in this method, so
                                    ' ArtistPlayCount stays 0 in every slot created here.
                                    dayHourCount.HourCount(playDateTimeLocal.Hour) = New ItemDayHourCount.HourCountClass(1, 0)
                                ElseIf dayHourCount.HourCount(playDateTimeLocal.Hour).ItemPlayCount = 0 Then
                                    dayHourCount.HourCount(playDateTimeLocal.Hour).ItemPlayCount = 1
                                Else
                                    dayHourCount.HourCount(playDateTimeLocal.Hour).ItemPlayCount += 1
                                End If
                            Loop
                        End Using
                    Catch taskCanceled As TaskCanceledException
                        IsReadingScheduleHistory = False
                        Return New BooleanResult(False)
                    Catch ex As Exception
                        IsReadingScheduleHistory = False
                        ' The failure message comes from the string that ReportError returns.
                        Return New BooleanResult(False, ex) With {.FailMessage = ReportError("reading the Scheduled Log History from the database", ex, True)}
                    End Try
                End Using
                If ct.IsCancellationRequested Then
                    IsReadingScheduleHistory = False
                    Return New BooleanResult(False)
                End If

                ' we only assign the collection when it is complete - otherwise the View's ItemsControl displays the items as they are generated
                ScheduledLogHistory = tempDayHourCounts
            End Using
        Catch ex As Exception
            IsReadingScheduleHistory = False
            ' Unlike ReadScheduledLogHistoryAsync, a connection or processing error here returns
            ' False together with the exception.
            Return New BooleanResult(False, ex) With {.FailMessage = ReportError("opening a connection to the database to read the Scheduled Log History", ex, True)}
        End Try
        IsReadingScheduleHistory = False
        Return New BooleanResult(True)
    End Function

    ''' <summary>
    ''' Builds three rule rows and runs up to three Task.Run jobs, each calling
    ''' Scheduler.ReadNearestPlaysAsync and updating one row's Result and Details. It returns False
    ''' only when the guards fail and True once all jobs have ended, even if one of them threw.
    ''' </summary>
    Public Async Function CheckRulesAgainstScheduleHistoryAsync(ByVal database As MyriadDatabase, ByVal stationId As Integer, ByVal testDateLocal As Date,
                                                                ByVal ct As CancellationToken, ByVal silentMode As Boolean) As Task(Of Boolean)
        ' Cleared on the dispatcher before the guards, so a check that stops early leaves an empty
        ' list instead of the previous item's results.
        DispatchService.Invoke(Sub() RulesResults.Clear())
        If database Is Nothing Then Return False
        If MediaItemViewModel Is Nothing Then Return False
        If MediaItemViewModel.MediaId = 0 Then Return False
        ' Each row starts as OK and is changed to Failed only by the task that owns it.
        Dim itemRule As New RuleResult With {.RuleName = "Item nearest Play ('Separation')", .Result = RuleResult.ResultEnum.OK}
        Dim artistRule As New RuleResult With {.RuleName = "Other items by same Artist(s) nearest Play ('Separation')", .Result = RuleResult.ResultEnum.OK}
        Dim nextPrevious As New RuleResult With {.RuleName = "Item previous/next day nearest Play ", .Result = RuleResult.ResultEnum.OK}

        Dim settings As StationSettings = database.GetStationSettings(stationId, True)
        ' When no station settings are returned, a new StationSettings for the station supplies
        ' the thresholds.
        If settings Is Nothing Then settings = New StationSettings(database, stationId)

        ' The rows are added on the dispatcher before any task starts, so the later changes to
        ' Result and Details appear in the view.
        DispatchService.Invoke(Sub()
                                   RulesResults.Clear()
                                   RulesResults.Add(itemRule)
                                   RulesResults.Add(artistRule)
                                   RulesResults.Add(nextPrevious)
                               End Sub)
        Dim warningTasks As New List(Of Task)
        ' NEAREST PLAY of Item
        warningTasks.Add(Task.Run(Async Function()
                                      ' Looks for the item's plays nearest the test time, passed
                                      ' as UTC, while excluding the log reference held in
                                      ' _IgnoreLogReference.
                                      Dim ReadNearestItemTask As Task(Of Scheduler.ReadNearestResults) = Scheduler.ReadNearestPlaysAsync(New Scheduler.ReadNearestPlaysParams(Scheduler.HistoryTypeEnum.MediaItemHistory, Nothing, database, stationId, testDateLocal.ToUniversalTime, 1) With {
                                                                                                              .MediaId = MediaItemViewModel.MediaId,
                                                                                                              .IgnoreLogReference = Me._IgnoreLogReference
                                                                                                              }, silentMode)
                                      Dim readNearestItem As Scheduler.ReadNearestResults = Await ReadNearestItemTask
                                      If readNearestItem IsNot Nothing Then
                                          Dim plays As List(Of Date) = readNearestItem.GetAllPlays
                                          If plays.Count > 0 Then
                                              ' Separation is local play time minus the test time,
                                              ' and ordering by absolute ticks picks the nearest
                                              ' play before or after. Example: test 14:00 with
                                              ' plays at 11:30 and 15:00 gives -2:30 and +1:00, so
                                              ' 15:00 is chosen and formatted as "1h 0m 0s".
                                              Dim itemDistances = plays.
                                                  Select(Function(d) New With {.scheduledDateLocal = d.ToLocalTime, .separation = d.ToLocalTime - testDateLocal})
                                              Dim minItemDistance = itemDistances.
                                                  OrderBy(Function(nd) Math.Abs(nd.separation.Ticks)).FirstOrDefault
                                              ' Custom TimeSpan formats print no sign, so a play
                                              ' before the test time shows the same text as one
                                              ' after it. The day part is added only when Days is
                                              ' not 0, for example "1d 3h 0m 0s".
                                              Dim lowestItemSepRule As New RuleResult(String.Format("{0} ({1})",
                                                                                                    minItemDistance.scheduledDateLocal.ToString("g"),
                                                                                                    minItemDistance.separation.ToString(If(minItemDistance.separation.Days <> 0, "d'd 'h'h 'm'm 's's'", "h'h 'm'm 's's'"))),
                                                                                      RuleResult.ResultEnum.Info)
                                              ' A gap equal to or inside the threshold fails the
                                              ' row. Example: a 3-hour threshold with the nearest
                                              ' play 1 hour away gives Failed.
                                              If Math.Abs(minItemDistance.separation.TotalSeconds) <= settings.Scheduling.ItemSepWarningThreshold.TotalSeconds Then
                                                  itemRule.Result = RuleResult.ResultEnum.Failed
                                              Else
                                                  itemRule.Result = RuleResult.ResultEnum.OK
                                              End If
                                              ' Details is bound to the view, so the detail line
                                              ' is added on the dispatcher rather than from this
                                              ' pool thread.
                                              DispatchService.Invoke(Sub() itemRule.Details.Add(lowestItemSepRule))
                                          End If
                                      End If
                                      Return True
                                  End Function))
        ' nearest previous contains the plays of the Media Item 1 day prior and nearest next contains the plays 1 day after
        warningTasks.Add(Task.Run(Async Function()
                                      ' Adjacent-day query: PreviousPlaysUtc and NextPlaysUtc hold
                                      ' the item's plays on the day before and the day after the
                                      ' test date.
                                      Dim readNearestItem As Scheduler.ReadNearestResults = Await Scheduler.ReadNearestPlaysAsync(New Scheduler.ReadNearestPlaysParams(Scheduler.HistoryTypeEnum.MediaItemAdjacentDay, Nothing, database, stationId, testDateLocal.ToUniversalTime, 1) With {
                                                                                                      .MediaId = MediaItemViewModel.MediaId,
                                                                                                      .IgnoreLogReference = Me._IgnoreLogReference
                                                                                                      }, silentMode)
                                      If readNearestItem IsNot Nothing Then
                                          With readNearestItem
                                              If .PreviousPlaysUtc.Count > 0 Then
                                                  Dim previousDayDistances = .PreviousPlaysUtc.
                                                      Select(Function(d) New With {.scheduledDateLocal = d.ToLocalTime, .separation = d.ToLocalTime - testDateLocal.AddDays(-1)})
                                                  Dim minPreviousDayDistance = previousDayDistances.OrderBy(Function(pd) Math.Abs(pd.separation.Ticks)).FirstOrDefault
                                                  Dim previousDayRule As New RuleResult(String.Format("{0} ({1})",
                                                                                                      minPreviousDayDistance.scheduledDateLocal.ToString("g"),
                                                                                                      minPreviousDayDistance.separation.ToString(If(minPreviousDayDistance.separation.Days <> 0, "d'd 'h'h 'm'm 's's'", "h'h 'm'm 's's'"))),
                                                                                        RuleResult.ResultEnum.Info)
                                                  ' The previous-day result is set first, whether
                                                  ' Failed or OK, and the next-day check below can
                                                  ' only keep a Failed.
                                                  If Math.Abs(minPreviousDayDistance.separation.TotalSeconds) <= settings.Scheduling.ItemSepYestTomWarningThreshold.TotalSeconds Then
                                                      nextPrevious.Result = RuleResult.ResultEnum.Failed
                                                  Else
                                                      nextPrevious.Result = RuleResult.ResultEnum.OK
                                                  End If
                                                  DispatchService.Invoke(Sub() nextPrevious.Details.Add(previousDayRule))
                                              End If
                                              If .NextPlaysUtc.Count > 0 Then
                                                  Dim nextDayDistances = .NextPlaysUtc.
                                                      Select(Function(d) New With {.scheduledDateLocal = d.ToLocalTime, .separation = d.ToLocalTime - testDateLocal.AddDays(1)})
                                                  Dim minNextDayDistance = nextDayDistances.OrderBy(Function(nd) Math.Abs(nd.separation.Ticks)).FirstOrDefault
                                                  Dim nextDayRule As New RuleResult(String.Format("{0} ({1})",
                                                                                                  minNextDayDistance.scheduledDateLocal.ToString("g"),
                                                                                                  minNextDayDistance.separation.ToString(If(minNextDayDistance.separation.Days <> 0, "d'd 'h'h 'm'm 's's'", "h'h 'm'm 's's'"))),
                                                                                    RuleResult.ResultEnum.Info)
                                                  If Math.Abs(minNextDayDistance.separation.TotalSeconds) <= settings.Scheduling.ItemSepYestTomWarningThreshold.TotalSeconds Then
                                                      nextPrevious.Result = RuleResult.ResultEnum.Failed
                                                  ElseIf nextPrevious.Result <> RuleResult.ResultEnum.Failed Then
                                                      nextPrevious.Result = RuleResult.ResultEnum.OK
                                                  End If
                                                  DispatchService.Invoke(Sub() nextPrevious.Details.Add(nextDayRule))
                                              End If
                                              ' When neither adjacent day has plays, the row keeps
                                              ' OK and only its name is extended.
                                              If .PreviousPlaysUtc.Count = 0 AndAlso .NextPlaysUtc.Count = 0 Then
                                                  nextPrevious.RuleName &= " - no plays previous/next day"
                                              End If
                                          End With
                                      End If
                                      Return True
                                  End Function))
        ' The artist task runs only when the first listed artist has a positive id. Count > 0
        ' guarantees that FirstOrDefault returns an artist.
        If MediaItemViewModel.MediaItem IsNot Nothing AndAlso MediaItemViewModel.MediaItem.Artists.Count > 0 AndAlso
          MediaItemViewModel.MediaItem.Artists.FirstOrDefault.ArtistId > 0 Then
            ' NEAREST PLAY of Item's artists
            warningTasks.Add(Task.Run(Async Function()
                                          ' Artists are queried one after another inside this
                                          ' single task, each excluding the item's own media id
                                          ' and adding one detail line that carries the artist's
                                          ' name.
                                          For Each artist As ArtistInfo In MediaItemViewModel.MediaItem.Artists
                                              Dim ReadNearestArtistsTask As Task(Of Scheduler.ReadNearestResults) = Scheduler.ReadNearestPlaysAsync(New Scheduler.ReadNearestPlaysParams(Scheduler.HistoryTypeEnum.ArtistHistory, Nothing, database, stationId, testDateLocal.ToUniversalTime, 1) With {
                                                                                                                        .IgnoreMediaId = MediaItemViewModel.MediaId,
                                                                                                                        .ArtistId = artist.ArtistId,
                                                                                                                        .IgnoreLogReference = Me._IgnoreLogReference
                                                                                                                        }, silentMode)
                                              Dim readNearestArtist As Scheduler.ReadNearestResults = Await ReadNearestArtistsTask
                                              If readNearestArtist IsNot Nothing Then
                                                  Dim plays As List(Of Date) = readNearestArtist.GetAllPlays
                                                  If plays.Count > 0 Then
                                                      Dim artistDistances = plays.
                                                          Select(Function(d) New With {.scheduledDateLocal = d.ToLocalTime, .separation = d.ToLocalTime - testDateLocal})
                                                      Dim minArtistDistance = artistDistances.
                                                          OrderBy(Function(nd) Math.Abs(nd.separation.Ticks)).FirstOrDefault
                                                      Dim lowestArtistSepRule As New RuleResult(String.Format("{0} ({1}) ({2})",
                                                                                                              minArtistDistance.scheduledDateLocal.ToString("g"),
                                                                                                              minArtistDistance.separation.ToString(If(minArtistDistance.separation.Days <> 0, "d'd 'h'h 'm'm 's's'", "h'h 'm'm 's's'")),
                                                                                                              artist.ArtistName),
                                                                                                RuleResult.ResultEnum.Info)
                                                      ' There is no branch that resets the row to OK, so
                                                      ' once any artist is within the threshold the row
                                                      ' stays Failed.
                                                      If Math.Abs(minArtistDistance.separation.TotalSeconds) <= settings.Scheduling.ArtistSepWarningThreshold.TotalSeconds Then
                                                          artistRule.Result = RuleResult.ResultEnum.Failed
                                                      End If
                                                      DispatchService.Invoke(Sub() artistRule.Details.Add(lowestArtistSepRule))
                                                  End If
                                              End If
                                          Next
                                          Return True
                                      End Function))
        Else
            ' With no usable artist the row is marked in its name and stays OK, and no artist task
            ' is queued.
            artistRule.RuleName &= " - item has no artist"
            artistRule.Result = RuleResult.ResultEnum.OK
        End If
        Try
            ' Task.WhenAll rethrows a failure from the jobs. It is reported here and the method
            ' still returns True.
            Await Task.WhenAll(warningTasks)
        Catch ex As Exception
            ReportError($"checking the scheduling rules for the media Item {Me.MediaItemViewModel.MediaId}", ex, silentMode)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' One rule row in RulesResults. The same class is also used with Info for the detail lines
    ''' held in another row's Details.
    ''' </summary>
    Public Class RuleResult : Implements INotifyPropertyChanged
        ''' <summary>
        ''' Info marks detail lines, while Failed and OK are the outcomes of a rule row.
        ''' </summary>
        Public Enum ResultEnum
            Info
            Failed
            OK
        End Enum

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Friend Sub NotifyPropertyChanged(<CallerMemberName> Optional ByVal propName As String = "")
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

        Public Property RuleName As String
            Get
                Return _RuleName
            End Get
            Set
                ' The Nothing test covers a value that was explicitly set to Nothing. Otherwise
                ' the string comparison decides whether to notify.
                If _RuleName Is Nothing OrElse Not _RuleName.Equals(Value) Then
                    _RuleName = Value
                    NotifyPropertyChanged()
                End If
            End Set
        End Property
        Public Property Result As ResultEnum
            Get
                Return _Result
            End Get
            Set
                If Not _Result.Equals(Value) Then
                    _Result = Value
                    NotifyPropertyChanged()
                End If
            End Set
        End Property
        ''' <summary>
        ''' Read-only so the bound collection instance never changes. The rule tasks add to it on
        ''' the dispatcher.
        ''' </summary>
        Public ReadOnly Property Details As ObservableCollection(Of RuleResult)
            Get
                Return _Details
            End Get
        End Property

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Assigns through the properties so the change checks in the setters apply, which here
        ''' compare against "" and the enum's default value.
        ''' </summary>
        Public Sub New(ruleName As String, result As ResultEnum)
            Me.RuleName = ruleName
            Me.Result = result
        End Sub

        ''' <summary>
        ''' Starting from "" means the first real name always differs and raises PropertyChanged.
        ''' </summary>
        Private _RuleName As String = ""
        Private _Result As ResultEnum
        Private _Details As New ObservableCollection(Of RuleResult)
    End Class

#End Region

End Class
