Imports GaldeLio.Common5
Imports GaldeLio.MyriadMediaEngineCore5

Namespace Adverts
''' <summary>
''' Fills the unscheduled advert breaks of a station's log (the placeholder adverts its clocks
''' leave) from the station's advert lines, day by day over AdvertScheduleParams' hours. Each line
''' asks for a number of plays per hour, or a daily total per range (A to D) spread over the hours
''' marked with the range; plays already in the log count towards both. Hours before
''' AdvertsLockedBeforeDateTimeUtc are left as they are. A break takes an advert only once unless
''' its lines allow it, never with an advert of the same advertiser unless both lines allow it, and
''' stays within the station's limits on adverts and length per break. Adverts that find no break
''' are written to the scheduling's rejected items.
''' </summary>
Public Class AdvertScheduler
    Implements IAdvertScheduler

    Private ReadOnly _MyriadDatabase As MyriadDatabase
    Private ReadOnly _Params As AdvertScheduleParams

    Public Sub New(database As MyriadDatabase, params As AdvertScheduleParams)
        _MyriadDatabase = database
        _Params = params
    End Sub

    Public Property CurrentProgress As ProgressItem Implements IAdvertScheduler.CurrentProgress
    Public Property SingleProgress As ProgressItem Implements IAdvertScheduler.SingleProgress
    ''' <summary>
    ''' A task's progress; its current action follows the days being scheduled.
    ''' </summary>
    Public Property Progress As ProgressClass

    Public Async Function ScheduleAdvertsAsync(silentMode As Boolean) As Task(Of Boolean) Implements IAdvertScheduler.ScheduleAdvertsAsync
        EnterMethod2(DebugMode.Normal, $"stationId:{_Params?.StationId}, {_Params?.FirstHourToScheduleUtc} to {_Params?.LastHourToScheduleUtc}")
        Dim log = TryCast(_MyriadDatabase?.GetSharedPlayoutLog(If(_Params?.StationId, 0), silentMode), MyriadLog)
        If log Is Nothing Then
            ExitMethod2(DebugMode.Normal, "no database, params or log")
            Return False
        End If

        ' An hour is locked when it starts before the lock time; the first free hour is the next.
        Dim firstHourUtc = _Params.FirstHourToScheduleUtc
        Dim lockUtc = _Params.AdvertsLockedBeforeDateTimeUtc
        If lockUtc > firstHourUtc Then firstHourUtc = lockUtc.Date.AddHours(lockUtc.Hour + If(lockUtc.Minute + lockUtc.Second + lockUtc.Millisecond > 0, 1, 0))
        Dim lastHourUtc = _Params.LastHourToScheduleUtc
        If firstHourUtc > lastHourUtc Then
            ExitMethod2(DebugMode.Normal, "every hour is locked")
            Return True
        End If

        Dim scheduling = log.StationSettings.Scheduling
        Dim diagnostics As Boolean = scheduling.AdvertsDiagnosticMode
        Dim maxItems As Integer = If(scheduling.LimitMaxAdvertsInBreak, scheduling.MaxAdvertsInBreak, 0)
        Dim maxDuration As TimeSpan = If(scheduling.LimitMaxAdvertBreakDuration, scheduling.MaxAdvertBreakDuration, TimeSpan.Zero)
        Dim attributesStationId = _MyriadDatabase.GetStationAttributesId(_Params.StationId)

        Try
            SetProgress("Reading adverts", 0)
            If scheduling.AdvertsForceFullSchedule Then
                Dim removeResult = Await log.RemoveAdvertsAsync(New MyriadLog.RemoveAdvertsParams(firstHourUtc, lastHourUtc, False, Nothing), CurrentProgress, silentMode)
                If Not removeResult.Success Then
                    ExitMethod2(DebugMode.Normal, "previous adverts not removed")
                    Return False
                End If
            Else
                Await _MyriadDatabase.RemoveRejectedItemsAsync(_Params.StationId, firstHourUtc, lastHourUtc, MyriadItemTypes.Advert, silentMode)
            End If

            Dim adverts = Await _MyriadDatabase.AdvertsStorage.ReadAdvertsAsync(New ReadAdvertsParams With {
                .AttributesStationId = attributesStationId,
                .AdditionalInfo = MediaItem.AdditionalInfoEnum.FullAttributes}, silentMode)
            Dim tails As New Dictionary(Of Integer, MediaItem)

            Dim firstDayLocal = firstHourUtc.ToLocalTime.Date
            Dim lastDayLocal = lastHourUtc.ToLocalTime.Date
            Using conn = Await _MyriadDatabase.GetNewDbConnectionAsync(False)
                Dim dayLocal = firstDayLocal
                Do While dayLocal <= lastDayLocal
                    SetProgress($"Scheduling adverts for {dayLocal.ToLongDateString}", 100 * (dayLocal - firstDayLocal).TotalDays / ((lastDayLocal - firstDayLocal).TotalDays + 1))

                    ' The day's unscheduled breaks by local hour; plays already in the log count
                    ' towards what each line asks for.
                    Dim infos = GetDayAdverts(adverts, dayLocal, attributesStationId, tails, silentMode)
                    Dim breaksByHour As New Dictionary(Of Integer, List(Of AdvertSchedulerBreak))
                    Dim hoursUtc As New Dictionary(Of Integer, Date)
                    Dim dayAdverts = log.ReadItems(MyriadLog.GetSequenceWithHourStartIndex(dayLocal.ToUniversalTime), MyriadLog.GetSequenceWithLastIndex(dayLocal.AddDays(1).AddSeconds(-1).ToUniversalTime),
                                                   LogItem.AdditionalInfoEnum.None, "ItemType=" & MyriadItemTypes.Advert.ToInvariantString, silentMode)
                    For Each item In If(dayAdverts, New LogItems)
                        Dim hourUtc = LogItemSequence.GetUtcDateTimeFromSequenceBase(item.ItemSequence.SequenceBase)
                        Dim hour = hourUtc.ToLocalTime.Hour
                        If item.ItemStatus <> LogItemStatusEnum.Bad Then
                            For Each info In infos.Where(Function(i) i.Advert.MediaId = item.MediaId)
                                info.AlreadyScheduledInfo(hour) += 1
                            Next
                        ElseIf hourUtc >= firstHourUtc AndAlso hourUtc <= lastHourUtc Then
                            If Not breaksByHour.ContainsKey(hour) Then breaksByHour(hour) = New List(Of AdvertSchedulerBreak)
                            breaksByHour(hour).Add(New AdvertSchedulerBreak(item, item.ReferenceDateTimeUtc))
                            hoursUtc(hour) = hourUtc
                        End If
                    Next

                    SetRequiredPlays(infos, dayLocal, breaksByHour)
                    Dim carriers As New Dictionary(Of Integer, AdvertSchedulerBreak)
                    For hour As Integer = 0 To 23
                        If Not infos.Any(Function(i) Wanted(i, hour) > 0) Then Continue For
                        Dim hourStartUtc = dayLocal.AddHours(hour).ToUniversalTime
                        If hourStartUtc < firstHourUtc OrElse hourStartUtc > lastHourUtc Then Continue For
                        Dim breaks As List(Of AdvertSchedulerBreak) = Nothing
                        If Not breaksByHour.TryGetValue(hour, breaks) Then
                            ' No break to place them in: the rejections are kept against the hour.
                            carriers(hour) = New AdvertSchedulerBreak(Nothing, hourStartUtc)
                            hoursUtc(hour) = hourStartUtc
                        End If
                        PlaceAdverts(infos, hour, breaks, carriers, log.StationId, maxItems, maxDuration, diagnostics)
                    Next

                    For Each hour As Integer In hoursUtc.Keys.OrderBy(Function(h) h)
                        Dim hourBreaks = If(breaksByHour.ContainsKey(hour), breaksByHour(hour), New List(Of AdvertSchedulerBreak))
                        If carriers.ContainsKey(hour) Then hourBreaks.Add(carriers(hour))
                        If Not WriteHour(log, hourBreaks, conn, silentMode) Then
                            log.AdvertsScheduled(firstHourUtc, lastHourUtc, False, $"failed to schedule the adverts for {hoursUtc(hour)} (UTC)")
                            ExitMethod2(DebugMode.Normal, "write failed")
                            Return False
                        End If
                        If _Params.MergeIntoScheduleLog Then log.SetHourAdvertsScheduled(hoursUtc(hour), hourBreaks.Any(Function(b) b.Placeholder IsNot Nothing AndAlso b.Adverts.Count > 0), silentMode)
                    Next
                    dayLocal = dayLocal.AddDays(1)
                Loop
            End Using

            log.AdvertsScheduled(firstHourUtc, lastHourUtc, True, "")
            SetProgress("Adverts scheduled", 100)
            ExitMethod2(DebugMode.Normal, "success")
            Return True
        Catch ex As Exception
            log.AdvertsScheduled(firstHourUtc, lastHourUtc, False, ex.Message)
            ReportError("scheduling the adverts", ex, silentMode)
            If CurrentProgress IsNot Nothing Then CurrentProgress.Success = ProgressItem.SuccessEnum.Failure
            ExitMethod2(DebugMode.Normal, "failed")
            Return False
        End Try
    End Function

    Private Sub SetProgress(caption As String, percent As Double)
        If CurrentProgress IsNot Nothing Then CurrentProgress.Caption = caption
        If SingleProgress IsNot Nothing Then SingleProgress.Progress = percent
        If Progress IsNot Nothing Then
            Progress.CurrentActionCaption = caption
            Progress.CurrentActionProgress = percent
        End If
    End Sub

    ''' <summary>
    ''' One entry per advert line that runs on the day and asks for plays on it; adverts without a
    ''' category on the station are held. Tail items are read once.
    ''' </summary>
    Private Function GetDayAdverts(adverts As List(Of Advert), dayLocal As Date, attributesStationId As Integer, tails As Dictionary(Of Integer, MediaItem), silentMode As Boolean) As List(Of AdvertInfo)
        Dim result As New List(Of AdvertInfo)
        Dim dayStartUtc = dayLocal.ToUniversalTime
        Dim dayEndUtc = dayLocal.AddDays(1).AddSeconds(-1).ToUniversalTime
        For Each ad In If(adverts, New List(Of Advert)).Where(Function(a) a.MediaItem IsNot Nothing AndAlso a.Lines IsNot Nothing)
            Dim category = ad.MediaItem.GetFirstAttribute(attributesStationId, AttributeTypeInfo.AttributesTypeEnum.Category)
            If category <= 0 Then Continue For
            For Each line In ad.Lines.Where(Function(l) l.IsActiveBetween(dayStartUtc, dayEndUtc))
                Dim day = line.Settings.WeekAssignment.GetDay(dayLocal.DayOfWeek)
                If day Is Nothing OrElse Not day.HasRequiredPlays Then Continue For
                Dim info As New AdvertInfo With {.Advert = ad, .AdvertLine = line, .Category = category}
                If line.UseTailMediaItem AndAlso line.TailMediaId > 0 Then
                    If Not tails.ContainsKey(line.TailMediaId) Then tails(line.TailMediaId) = _MyriadDatabase.Media.ReadItem(line.TailMediaId, attributesStationId, MediaItem.AdditionalInfoEnum.None, False, silentMode)
                    info.TailMediaItem = tails(line.TailMediaId)
                    info.IsTop = info.TailMediaItem IsNot Nothing
                End If
                info.ClearPlayCounts()
                For hour As Integer = 0 To 23
                    info.RequiredPlayCountInfo(hour) = day(hour).GetPlayCountInfo
                Next
                result.Add(info)
            Next
        Next

        ' Adverts of one advertiser collide: hard unless both lines allow it.
        For Each info In result
            Dim advertiserId = If(info.Advert.Advertiser?.AdvertiserInfo?.ArtistId, 0)
            If advertiserId <= 0 Then Continue For
            For Each other In result.Where(Function(o) o.Advert.MediaId <> info.Advert.MediaId AndAlso If(o.Advert.Advertiser?.AdvertiserInfo?.ArtistId, 0) = advertiserId)
                Dim collision = If(info.AdvertLine.AllowContactCollisions AndAlso other.AdvertLine.AllowContactCollisions, CollisionTypeEnum.Soft, CollisionTypeEnum.Hard)
                If Not info.Collisions.ContainsKey(other.Advert.MediaId) OrElse collision = CollisionTypeEnum.Hard Then info.Collisions(other.Advert.MediaId) = collision
            Next
        Next
        Return result
    End Function

    ''' <summary>
    ''' Turns each range's daily total into plays for the hours marked with it: what is already in
    ''' the log is taken off, and the rest is dealt out one play at a time to those hours in order,
    ''' each taking no more plays than it has free breaks; what no break can take is left on the
    ''' range's last hour, where PlaceAdverts places it or turns it away. RequiredPlayCountInfo(hour).Count
    ''' then holds every hour's plays, those already in the log included.
    ''' </summary>
    Friend Shared Sub SetRequiredPlays(infos As List(Of AdvertInfo), dayLocal As Date, breaksByHour As Dictionary(Of Integer, List(Of AdvertSchedulerBreak)))
        For Each info In infos
            Dim day = info.AdvertLine.Settings.WeekAssignment.GetDay(dayLocal.DayOfWeek)
            For Each range In {RangeEnum.A, RangeEnum.B, RangeEnum.C, RangeEnum.D}
                Dim hours = Enumerable.Range(0, 24).Where(Function(h) info.RequiredPlayCountInfo(h).Range = range).ToList
                If hours.Count = 0 Then Continue For
                Dim remaining = day.GetRangeRequiredPlays(range) - hours.Sum(Function(h) info.AlreadyScheduledInfo(h))
                Dim shares = hours.ToDictionary(Function(h) h, Function(h) 0)
                Dim dealt = True
                Do While remaining > 0 AndAlso dealt
                    dealt = False
                    For Each hour As Integer In hours
                        If remaining <= 0 Then Exit For
                        If shares(hour) >= If(breaksByHour.ContainsKey(hour), breaksByHour(hour).Count, 0) Then Continue For
                        shares(hour) += 1
                        remaining -= 1
                        dealt = True
                    Next
                Loop
                shares(hours.Last) += Math.Max(remaining, 0)
                For Each hour As Integer In hours
                    info.RequiredPlayCountInfo(hour) = New PlayCountInfo With {.Range = range, .Count = shares(hour) + info.AlreadyScheduledInfo(hour)}
                Next
            Next
        Next
    End Sub

    Friend Shared Function Wanted(info As AdvertInfo, hour As Integer) As Integer
        Return info.RequiredPlayCountInfo(hour).Count - info.AlreadyScheduledInfo(hour) - info.NumberPlaysScheduled(hour)
    End Function

    ''' <summary>
    ''' Places the hour's plays, the adverts with most collisions first. Each play goes to the
    ''' allowed break with fewest soft collisions, then fewest items, then shortest length; an
    ''' advert no break takes is rejected for the hour, against the last break that refused it.
    ''' </summary>
    Friend Shared Sub PlaceAdverts(infos As List(Of AdvertInfo), hour As Integer, breaks As List(Of AdvertSchedulerBreak), carriers As Dictionary(Of Integer, AdvertSchedulerBreak),
                                   stationId As Integer, maxItems As Integer, maxDuration As TimeSpan, diagnostics As Boolean)
        For Each info In infos.Where(Function(i) Wanted(i, hour) > 0).OrderByDescending(Function(i) i.FrictionWeighting).ThenByDescending(Function(i) Wanted(i, hour)).ThenBy(Function(i) i.Advert.MediaId).ToList
            Do While Wanted(info, hour) > 0
                Dim chosen As AdvertSchedulerBreak = Nothing
                Dim lastRefusal As AdvertSchedulerBreak = Nothing
                Dim fail As AdvertFailInfo = Nothing
                For Each candidate In If(breaks, New List(Of AdvertSchedulerBreak)).OrderBy(Function(b) b.CountSoftCollisions(info)).ThenBy(Function(b) b.ItemCount).ThenBy(Function(b) b.Duration).ThenBy(Function(b) b.BreakReferenceDateUtc)
                    fail = candidate.TestAdvert(info, maxItems, maxDuration)
                    If fail Is Nothing Then
                        chosen = candidate
                        Exit For
                    End If
                    lastRefusal = candidate
                Next
                If chosen Is Nothing Then
                    If lastRefusal Is Nothing Then
                        lastRefusal = carriers(hour)
                        fail = New AdvertFailInfo With {.FailReason = AdvertRuleNumbers.AdvertNoBreakInHour}
                    End If
                    lastRefusal.Reject(stationId, info, fail)
                    info.RejectedForHour(hour) = True
                    If diagnostics Then Append($"Advert {info.Advert.MediaId} rejected at {lastRefusal.BreakReferenceDateUtc.ToLocalTime}: {fail.FailReason}", DebugMode.Normal, DebugIndent.None)
                    Exit Do
                End If
                chosen.Adverts.Add(info)
                info.NumberPlaysScheduled(hour) += 1
                If diagnostics Then Append($"Advert {info.Advert.MediaId} placed at {chosen.BreakReferenceDateUtc.ToLocalTime}", DebugMode.Normal, DebugIndent.None)
            Loop
        Next
    End Sub

    ''' <summary>
    ''' Writes an hour's filled breaks into the log in place of their placeholders (when merging
    ''' into the log), and its rejected adverts, in one transaction.
    ''' </summary>
    Private Function WriteHour(log As MyriadLog, hourBreaks As List(Of AdvertSchedulerBreak), conn As SqlClient.SqlConnection, silentMode As Boolean) As Boolean
        Using transaction = conn.BeginTransaction
            For Each advertBreak In hourBreaks
                If _Params.MergeIntoScheduleLog AndAlso advertBreak.Placeholder IsNot Nothing AndAlso advertBreak.Adverts.Count > 0 Then
                    Dim items As New LogItems
                    For Each breakMedia In advertBreak.GetMediaInPlayOrder
                        Dim item = log.GetNewLogItemFromMediaItem(breakMedia)
                        item.ItemType = MyriadItemTypes.Advert
                        item.ReferenceDateTimeUtc = advertBreak.BreakReferenceDateUtc
                        items.Add(item)
                    Next
                    ' The last advert takes over the placeholder's chain, as a merged break does.
                    items.Last.ChainType = advertBreak.Placeholder.ChainType
                    If Not log.ReplaceAdvertPlaceholder(advertBreak.Placeholder, items, conn, transaction, silentMode) Then
                        transaction.Rollback()
                        Return False
                    End If
                End If
                If Not _MyriadDatabase.AdvertsStorage.WriteBreakTestedRejectedItems(advertBreak, conn, transaction).Result Then
                    transaction.Rollback()
                    Return False
                End If
            Next
            transaction.Commit()
        End Using
        Return True
    End Function

End Class
End Namespace
