Imports System.Data.SqlClient
Imports GaldeLio.Common5
Imports GaldeLio.MyriadMediaEngineCore5

''' <summary>
''' The log calls the playout engine (QAE) makes as it plays: clearing stale play markers, saving an
''' item's start time, reading the split items of a range and merging the adverts of an hour.
''' </summary>
Partial Public Class MyriadLog

#Region "Play markers"

    ''' <summary>
    ''' RemoveItemsPlayMarkers before the hour's item at sequenceIndex.
    ''' </summary>
    Public Function RemoveItemsPlayMarkers(sequenceBase As Integer, sequenceIndex As Integer, silentMode As Boolean) As Boolean
        Return RemoveItemsPlayMarkers(New LogItemSequence(sequenceBase, sequenceIndex), silentMode)
    End Function

    ''' <summary>
    ''' Clears the play markers (PlayingLocation, PlayingState) that other locations left on the items
    ''' before startSequence: the on-air controller calls it, and only it plays the log, so those
    ''' engines are not playing them. This location's own markers stay (its active items hold them).
    ''' The hours that had markers are announced as changed. False when the database could not be
    ''' updated.
    ''' </summary>
    Public Function RemoveItemsPlayMarkers(startSequence As LogItemSequence, silentMode As Boolean) As Boolean
        If _MyriadDatabase Is Nothing OrElse startSequence.SequenceBase <= 0 Then Return False
        Dim firstBase As Object = Nothing
        Dim lastBase As Object = Nothing
        Try
            Using connection As SqlConnection = _MyriadDatabase.GetNewDbConnection()
                Using command As New SqlCommand(ProcessSqlString("DECLARE @Changed TABLE (SequenceBase int); " &
                                                                 "UPDATE [Log] SET PlayingLocation=0,PlayingState=0,LastEditLocationId=@LocationId,LastModifiedDateUtc=GETUTCDATE() " &
                                                                 "OUTPUT INSERTED.SequenceBase INTO @Changed " &
                                                                 "WHERE (PlayingLocation<>0 OR PlayingState<>0) AND PlayingLocation<>@LocationId AND " &
                                                                 "((SequenceBase=@SequenceBase AND SequenceIndex<@SequenceIndex) OR SequenceBase<@SequenceBase); " &
                                                                 "SELECT MIN(SequenceBase), MAX(SequenceBase) FROM @Changed"), connection)
                    command.Parameters.Add("@SequenceBase", SqlDbType.Int).Value = startSequence.SequenceBase
                    command.Parameters.Add("@SequenceIndex", SqlDbType.Int).Value = startSequence.SequenceIndex
                    command.Parameters.Add("@LocationId", SqlDbType.Int).Value = _MyriadDatabase.LocationId
                    Using reader As SqlDataReader = command.ExecuteReader()
                        If reader.Read() Then
                            firstBase = reader(0)
                            lastBase = reader(1)
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ReportError("removing the play markers from the log", ex, silentMode)
            Return False
        End Try
        If firstBase IsNot Nothing AndAlso Not IsDBNull(firstBase) Then
            TriggerHoursChangedEvent(LogItemSequence.GetUtcDateTimeFromSequenceBase(CInt(firstBase)),
                                     LogItemSequence.GetUtcDateTimeFromSequenceBase(CInt(lastBase)), ILog.HoursChangeTypeEnum.PlayMarkers)
        End If
        Return True
    End Function

#End Region

#Region "Timing"

    ''' <summary>
    ''' Saves the time an item actually started as its start in the log (EstimatedStartDateUtc), so
    ''' the times of the items after it follow on from it.
    ''' </summary>
    Public Async Function SetItemStartTimeAsync(logReference As Integer, startDateTimeUtc As Date) As Task(Of Boolean)
        If logReference = 0 OrElse _MyriadDatabase Is Nothing Then Return False
        Try
            Using connection As SqlConnection = Await _MyriadDatabase.GetNewDbConnectionAsync(False).ConfigureAwait(False)
                Using command As New SqlCommand(ProcessSqlString("UPDATE [Log] SET EstimatedStartDateUtc=@EstimatedStartDateUtc,LastEditLocationId=@LastEditLocationId,LastModifiedDateUtc=GETUTCDATE() WHERE [Reference]=@Reference"), connection)
                    command.Parameters.Add("@EstimatedStartDateUtc", SqlDbType.DateTime2).Value = startDateTimeUtc
                    command.Parameters.Add("@LastEditLocationId", SqlDbType.Int).Value = _MyriadDatabase.LocationId
                    command.Parameters.Add("@Reference", SqlDbType.Int).Value = logReference
                    If Await DatabaseFn.ExecuteNonQueryRetryAsync(command, 5, 10).ConfigureAwait(False) = 0 Then Return False
                End Using
            End Using
        Catch ex As Exception
            ReportError($"saving the start time of the Log Item '{logReference}'", ex, True)
            Return False
        End Try
        RaiseEvent ItemChangedEvent(Me, logReference, ILog.ItemChangeTypeEnum.StartTimeUpdated, startDateTimeUtc)
        Return True
    End Function

#End Region

#Region "Splits"

    ''' <summary>
    ''' The split groups and split hard breaks from startSequence to endSequence, in log order.
    ''' Nothing when the log could not be read.
    ''' </summary>
    Public Function ReadSplitItems(startSequence As LogItemSequence, endSequence As LogItemSequence, silentMode As Boolean) As LogItems
        Dim items As LogItems = ReadItems(startSequence, endSequence, LogItem.AdditionalInfoEnum.None, "", silentMode)
        If items Is Nothing Then Return Nothing
        Return New LogItems(items.Where(Function(i) i.ItemType = MyriadItemTypes.Group OrElse i.ItemType = MyriadItemTypes.SplitHardBreak).ToList())
    End Function

#End Region

#Region "Adverts"

    ''' <summary>
    ''' Merges the adverts with no progress shown.
    ''' </summary>
    Public Function MergeAdvertLogAsync(params As MergeAdvertLogsParams, reporting As ImportLogReportingEnum) As Task(Of MergeAdvertLogResult)
        Return MergeAdvertLogAsync(params, reporting, Nothing)
    End Function

    Partial Public Class MergeAdvertLogsParams
        ''' <summary>
        ''' The hours the playout fills by itself (as it goes on air): times recalculated, no user,
        ''' at the engine's request.
        ''' </summary>
        Public Sub New(firstHourUtc As Date, lastHourUtc As Date)
            Me.New(firstHourUtc, lastHourUtc, True, Nothing, AutoSchedule.AutoScheduleParams.ReasonEnum.Request)
        End Sub
    End Class

#End Region

End Class
