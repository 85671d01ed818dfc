#Region " Imports "

Imports System.Text

Imports GaldeLio.Common5
Imports GaldeLio.Common5.General5
Imports GaldeLio.MyriadDatabaseCore5.DatabaseSchema
Imports GaldeLio.MyriadMediaEngineCore5
Imports Newtonsoft.Json

#End Region 'Imports

Partial Public Class MyriadLog
    Implements ILog, System.ComponentModel.INotifyPropertyChanged

#Region " Partial Types "

    ''' <summary>
    ''' Carries the options for one item write. Notifications and hour timing updates default to
    ''' on.
    ''' </summary>
    Public Class WriteItemParams

        Public LogItem As LogItem
        Public Connection As SqlClient.SqlConnection
        Public Transaction As SqlClient.SqlTransaction
        Public SilentMode As Boolean
        Public RaiseNotifications As Boolean = True
        Public UpdateHourTimings As Boolean = True
        Public WriteReason As ILog.ItemChangeTypeEnum?

        ''' <summary>
        ''' This constructor leaves Connection and Transaction as Nothing.
        ''' </summary>
        Public Sub New(item As LogItem, silentMode As Boolean)
            Me.LogItem = item
            Me.SilentMode = silentMode
        End Sub

        Public Sub New(item As LogItem, connection As SqlClient.SqlConnection, updateHourTimings As Boolean, silentMode As Boolean)
            Me.LogItem = item
            Me.Connection = connection
            Me.UpdateHourTimings = updateHourTimings
            Me.SilentMode = silentMode
        End Sub

    End Class

    ''' <summary>
    ''' Handled lets a listener report that it has dealt with the start time update.
    ''' </summary>
    Public Class HourStartTimesUpdatedEventArgs
        Inherits EventArgs

        Public Params As ILog.UpdateStartTimesStructure
        Public Handled As Boolean

        Public Sub New()

        End Sub

    End Class

    Public Class GetSweeperImpactResult

        Public SweeperImpact As TimeSpan
        Public SweeperOversweepDuration As TimeSpan
        Public SweeperStyle As SweeperStyleEnum

        Public Enum SweeperStyleEnum
            WillSkip
            PlayDry
            StartBeforeItem
            StartAfterItem
            ' The names the playout's code (007) gives these values, and the values only it uses.
            NoImpact = 11
            Overswept = 14
        End Enum  'SweeperStyleEnum 

        Public Sub New(style As SweeperStyleEnum, impact As TimeSpan, oversweepDuration As TimeSpan)
            SweeperStyle = style
            SweeperImpact = impact
            SweeperOversweepDuration = oversweepDuration
        End Sub

    End Class

    Public Class ImportLogSectionParams
        Public FileName As String
        Public ImportDateUtc As Date
        Public SilentMode As Boolean
        Public OverwriteExisting As Boolean
        Public ClearPlays As Boolean
        Public SpecificItems As Single = -1
        Public Progress As ProgressClass
    End Class 'ImportLogSectionParams

    Public Class DeleteHoursParams

        ''' <summary>Indicates why the Hours are being deleted</summary>
        Public Enum DeleteHoursReasonEnum
            UserRemoved
            Overwriting
            RemoveOldEntries
            ' The names the playout's code (007) gives these values, and the values only it uses.
            Other = 3
        End Enum 'DeleteHoursReasonEnum

        Public Property FirstHourUtc As Date
        Public Property LastHourUtc As Date
        Public Property Reason As DeleteHoursReasonEnum
        Public Property CurrentUser As MyriadUser

    End Class 'DeleteHoursParams

    Public Class ImportLogParams
        Public StartDateUtc As Date
        Public EndDateUtc As Date
        Public OverwriteExisting As Boolean
        Public Reporting As ImportLogReportingEnum
        Public Progress As ProgressClass = Nothing
        Public LogImportSuccess As Boolean = True
        Public LogImportFailures As Boolean = True
    End Class 'ImportLogParams

    Public Class RemoveAdvertsParams
        Public Property FirstHourUtc As Date
        Public Property LastHourUtc As Date
        Public Property ForceBreakRemoval As Boolean
        Public Property CurrentUser As MyriadUser
        Public Property PreserveRejectedItems As Boolean

        ''' <summary>
        ''' The start and end dates become FirstHourUtc and LastHourUtc. PreserveRejectedItems
        ''' is left False.
        ''' </summary>
        Public Sub New(startDateUtc As Date, endDateUtc As Date, forceBreakRemoval As Boolean, currentUser As MyriadUser)
            FirstHourUtc = startDateUtc
            LastHourUtc = endDateUtc
            Me.ForceBreakRemoval = forceBreakRemoval
            Me.CurrentUser = currentUser
        End Sub
    End Class

    Public Structure RemoveAdvertsResult

        Public Property Success As Boolean

        Public Sub New(newSuccess As Boolean)
            Success = newSuccess
        End Sub

        Public Overrides Function ToString() As String
            ' This returns "True" or "False".
            Return CStr(Success)
        End Function

    End Structure

    Partial Public Structure MergeAdvertLogResult
        Public Success As Boolean
        Public TotalBreaksFound As Integer
        Public TotalBreaksFilled As Integer
        Public TotalAdvertsMerged As Integer
    End Structure

#End Region 'Partial Types

#Region " Private Methods "

    ''' <summary>Includes the parameters in the command</summary>
    ''' <param name="logCommand">The command instance.</param>
    ''' <param name="isDisplayItemOnly">Indicates that the item is required just for display purposes</param>
    Private Function AddParamsToLogCommand(logCommand As SqlClient.SqlCommand, isDisplayItemOnly As Boolean, isInsertCommand As Boolean) As Boolean
        'If the parameter is NULL we return false, otherwise true.

        If logCommand Is Nothing Then Return False

        ' Each call adds another full set of parameters to the collection, so call it once per
        ' command.
        With logCommand.Parameters
            .Add("@StationId", SqlDbType.Int).Value = 0
            .Add("@SequenceBase", SqlDbType.Int).Value = 0
            .Add("@SequenceIndex", SqlDbType.Int).Value = 0
            .Add("@ItemType", SqlDbType.Int).Value = 0
            .Add("@ItemStatus", SqlDbType.Int).Value = 0
            .Add("@ItemFlags", SqlDbType.Int).Value = 0
            ' Display-only commands omit these columns. Every name skipped here must also be
            ' skipped in SetValuesIntoLogCommand under the same flag.
            If Not isDisplayItemOnly Then
                .Add("@OriginalItemFlags", SqlDbType.Int).Value = 0
            End If
            ' CreatedDateUtc is added only with isInsertCommand. GetUpdateCommand sets it too, and
            ' WriteItem then puts the item's own creation time into it.
            If isInsertCommand Then
                .Add("@CreatedDateUtc", SqlDbType.DateTime).Value = Date.UtcNow
            End If
            ' This is set when the parameters are added. SetValuesIntoLogCommand does not
            ' refresh it, so it holds the time the command was prepared.
            .Add("@LastModifiedDateUtc", SqlDbType.DateTime).Value = Date.UtcNow
            ' This is added with no value. SetValuesIntoLogCommand always assigns it before
            ' the command is used.
            .Add("@EstimatedStartDateUtc", SqlDbType.DateTime2)
            .Add("@PlayingLocation", SqlDbType.Int).Value = 0
            .Add("@PlayingState", SqlDbType.Int).Value = 0
            .Add("@PlayedDateUtc", SqlDbType.DateTime2).Value = DBNull.Value
            .Add("@PlayedLength", SqlDbType.Float).Value = DBNull.Value
            .Add("@PlayedLocation", SqlDbType.Int).Value = DBNull.Value
            .Add("@ReferenceDateUtc", SqlDbType.DateTime2).Value = DBNull.Value
            If Not isDisplayItemOnly Then .Add("@ReferenceLength", SqlDbType.Float).Value = 0
            .Add("@ActualLength", SqlDbType.Float).Value = 0
            .Add("@ItemReference", SqlDbType.NVarChar, 255).Value = DBNull.Value
            .Add("@ExtSchedulerReference", SqlDbType.NVarChar, 255).Value = DBNull.Value
            .Add("@MediaId", SqlDbType.Int).Value = DBNull.Value
            If Not isDisplayItemOnly Then
                .Add("@MediaExternalReference", SqlDbType.NVarChar, 255).Value = DBNull.Value
                .Add("@ItemNumber", SqlDbType.Int).Value = DBNull.Value
            End If
            .Add("@ItemTitle", SqlDbType.NVarChar, 255).Value = DBNull.Value
            If Not isDisplayItemOnly Then
                .Add("@ItemTitleId", SqlDbType.Int).Value = DBNull.Value
            End If
            .Add("@ArtistName1", SqlDbType.NVarChar, 255).Value = DBNull.Value
            If Not isDisplayItemOnly Then
                .Add("@ArtistId1", SqlDbType.Int).Value = DBNull.Value
            End If
            .Add("@ArtistName2", SqlDbType.NVarChar, 255).Value = DBNull.Value
            If Not isDisplayItemOnly Then
                .Add("@ArtistId2", SqlDbType.Int).Value = DBNull.Value
            End If
            .Add("@ArtistName3", SqlDbType.NVarChar, 255).Value = DBNull.Value
            If Not isDisplayItemOnly Then
                .Add("@ArtistId3", SqlDbType.Int).Value = DBNull.Value
            End If
            If Not isDisplayItemOnly Then
                .Add("@AlbumTitle", SqlDbType.NVarChar, 255).Value = DBNull.Value
                .Add("@AlbumId", SqlDbType.Int).Value = DBNull.Value
            End If
            .Add("@ChainType", SqlDbType.Int).Value = DBNull.Value
            .Add("@Information1", SqlDbType.Real).Value = DBNull.Value
            .Add("@Information2", SqlDbType.Real).Value = DBNull.Value
            If Not isDisplayItemOnly Then
                .Add("@Information3", SqlDbType.Real).Value = DBNull.Value
                .Add("@Information4", SqlDbType.Real).Value = DBNull.Value
                .Add("@Information5", SqlDbType.Real).Value = DBNull.Value
                .Add("@Information6", SqlDbType.Real).Value = DBNull.Value
            End If
            .Add("@InformationString1", SqlDbType.NVarChar, 255).Value = DBNull.Value
            .Add("@InformationString2", SqlDbType.NVarChar, 255).Value = DBNull.Value
            If Not isDisplayItemOnly Then
                .Add("@InformationString3", SqlDbType.NVarChar, 255).Value = DBNull.Value
                .Add("@InformationString4", SqlDbType.NVarChar, 255).Value = DBNull.Value
                .Add("@InformationString5", SqlDbType.NVarChar, 255).Value = DBNull.Value
                .Add("@InformationString6", SqlDbType.NVarChar, 255).Value = DBNull.Value
            End If
            .Add("@SchedulerSettings", SqlDbType.NVarChar).Value = DBNull.Value
            .Add("@StartOffset", SqlDbType.Float).Value = DBNull.Value
            .Add("@ExtroOffset", SqlDbType.Float).Value = DBNull.Value
            .Add("@VolumePoints", SqlDbType.VarChar).Value = DBNull.Value
            If Not isDisplayItemOnly Then
                .Add("@EndTriggers", SqlDbType.VarChar).Value = DBNull.Value
            End If
            .Add("@AutoTrimMode", SqlDbType.Int).Value = DBNull.Value
            .Add("@AutoTrim", SqlDbType.Float).Value = DBNull.Value
            .Add("@AutoTrimPlayRate", SqlDbType.Float).Value = DBNull.Value
            If Not isDisplayItemOnly Then
                .Add("@LastEditLocationId", SqlDbType.Int).Value = DBNull.Value
                .Add("@LastMajorEditAction", SqlDbType.Int).Value = DBNull.Value
            End If
            .Add("@FailureCode", SqlDbType.Int).Value = DBNull.Value
        End With 'logCommand.Parameters

        Return True

    End Function 'AddParamsToLogCommand

    ''' <summary>Populates the items fields into the sql command parameters</summary>
    ''' <param name="logItem">The item to read from.</param>
    ''' <param name="logCommand">The command to place the values into.</param>
    Private Function SetValuesIntoLogCommand(logItem As LogItem, logCommand As SqlClient.SqlCommand, includeReference As Boolean) As Boolean

        ' The parameter set here must match what AddParamsToLogCommand built for the same
        ' isDisplayItemOnly value, taken from logItem.IsDisplayItemOnly below.
        ' SqlParameterCollection.Item throws when a name is absent, so a command built for
        ' display items cannot take a full item. @Reference is never added by
        ' AddParamsToLogCommand, so includeReference needs a command that already has it.
        If logCommand Is Nothing Then Return False

        With logCommand.Parameters
            If includeReference Then .Item("@Reference").Value = logItem.Reference
            ' StationId is always written as 0, whatever _StationId holds.
            .Item("@StationId").Value = 0
            .Item("@SequenceBase").Value = logItem.SequenceBase
            .Item("@SequenceIndex").Value = logItem.SequenceIndex
            .Item("@ItemType").Value = logItem.ItemType
            .Item("@ItemStatus").Value = logItem.ItemStatus
            .Item("@ItemFlags").Value = logItem.ItemFlags
            Dim isDisplayItemOnly = logItem.IsDisplayItemOnly
            .Item("@EstimatedStartDateUtc").Value = logItem.EstimatedStartDateTimeUtc
            .Item("@PlayingLocation").Value = logItem.PlayingLocation
            .Item("@PlayingState").Value = logItem.PlayingState
            ' The played time is converted to UTC here. ReferenceDateTimeUtc below is written
            ' as it stands.
            .Item("@PlayedDateUtc").Value = If(logItem.PlayedDateTime <> Nothing,
                                                           logItem.PlayedDateTime.ToUniversalTime,
                                                           DirectCast(DBNull.Value, Object))
            ' A zero PlayedLength equals Nothing for a TimeSpan and is stored as NULL.
            .Item("@PlayedLength").Value = If(logItem.PlayedLength = Nothing,
                                                            DirectCast(DBNull.Value, Object),
                                                            CDbl(logItem.PlayedLength.TotalSeconds))
            .Item("@PlayedLocation").Value = If(logItem.PlayedLocation = 0,
                                                      DirectCast(DBNull.Value, Object),
                                                      logItem.PlayedLocation)
            .Item("@ReferenceDateUtc").Value = If(logItem.ReferenceDateTimeUtc = Nothing,
                                                            DirectCast(DBNull.Value, Object),
                                                            DirectCast(logItem.ReferenceDateTimeUtc, Object))
            If Not isDisplayItemOnly Then
                ' Negative lengths are clamped, so -2.5 seconds is stored as 0.
                .Item("@ReferenceLength").Value = Max(logItem.ReferenceLength.TotalSeconds, 0)
            End If
            .Item("@ActualLength").Value = Max(logItem.ActualLength.TotalSeconds, 0)
            .Item("@ItemReference").Value = If(Not String.IsNullOrWhiteSpace(logItem.ItemReference),
                                                        DirectCast(logItem.ItemReference, Object),
                                                        DirectCast(DBNull.Value, Object))
            .Item("@ExtSchedulerReference").Value = If(Not String.IsNullOrWhiteSpace(logItem.ExtSchedulerReference),
                                                                 logItem.ExtSchedulerReference,
                                                                 DirectCast(DBNull.Value, Object))
            .Item("@MediaId").Value = If(logItem.MediaId = 0,
                                                   DirectCast(DBNull.Value, Object),
                                                   logItem.MediaId)
            If Not isDisplayItemOnly Then
                .Item("@MediaExternalReference").Value = If(Not String.IsNullOrWhiteSpace(logItem.MediaExternalReference),
                                                                        logItem.MediaExternalReference,
                                                                        DirectCast(DBNull.Value, Object))
                .Item("@ItemNumber").Value = If(logItem.ItemNumber = 0,
                                                 DirectCast(DBNull.Value, Object),
                                                 DirectCast(logItem.ItemNumber, Object))
            End If
            .Item("@ItemTitle").Value = If(Not String.IsNullOrWhiteSpace(logItem.ItemTitle),
                                           logItem.ItemTitle,
                                           DirectCast(DBNull.Value, Object))
            If Not isDisplayItemOnly Then
                .Item("@ItemTitleId").Value = If(logItem.ItemTitleId = 0,
                                                            DirectCast(DBNull.Value, Object),
                                                            DirectCast(logItem.ItemTitleId, Object))
            End If
            ' Only the first three artists are stored. Artists is zero-based, hence i - 1, and
            ' unused slots are cleared to NULL so values left by a previous item are not
            ' written.
            For i = 1 To 3
                If i <= logItem.Artists.Count Then
                    .Item("@ArtistName" & ToInvariantString(i)).Value = logItem.Artists.Item(i - 1).ArtistName
                    If Not isDisplayItemOnly Then .Item("@ArtistId" & ToInvariantString(i)).Value = logItem.Artists.Item(i - 1).ArtistId
                Else
                    .Item("@ArtistName" & ToInvariantString(i)).Value = DBNull.Value
                    If Not isDisplayItemOnly Then .Item("@ArtistId" & ToInvariantString(i)).Value = DBNull.Value
                End If
            Next
            .Item("@ChainType").Value = logItem.ChainType
            For i = 1 To 6
                ' Display-only commands have only the first two Information and
                ' InformationString parameters, so the loop must stop at 2 to avoid a missing
                ' parameter.
                If isDisplayItemOnly And i > 2 Then Exit For
                ' Information values are indexed from 1 to 6. A value of exactly 0 is stored
                ' as NULL, so a zero does not round-trip as zero.
                .Item("@Information" & ToInvariantString(i)).Value = If(logItem.Information(i) = 0.0F,
                                                                    DirectCast(DBNull.Value, Object),
                                                                    logItem.Information(i))
                .Item("@InformationString" & ToInvariantString(i)).Value = If(Not String.IsNullOrWhiteSpace(logItem.InformationString(i)),
                                                                    logItem.InformationString(i),
                                                                    DirectCast(DBNull.Value, Object))
            Next
            ' StartOffset is nullable, so a zero start offset is stored as 0. ExtroOffset is
            ' not, and a zero extro offset is stored as NULL.
            .Item("@StartOffset").Value = If(logItem.StartOffset IsNot Nothing,
                                                            DirectCast(logItem.StartOffset.Value.TotalSeconds, Object),
                                                            DirectCast(DBNull.Value, Object))
            .Item("@ExtroOffset").Value = If(Not logItem.ExtroOffset = Nothing,
                                                            DirectCast(logItem.ExtroOffset.TotalSeconds, Object),
                                                            DirectCast(DBNull.Value, Object))
            .Item("@VolumePoints").Value = If(logItem.VolumePoints IsNot Nothing AndAlso logItem.VolumePoints.Count > 0,
                                                            DirectCast(logItem.GetVolumePointsAsString, Object),
                                                            DirectCast(DBNull.Value, Object))
            ' Settings are stored as JSON only when HasSettings is true. Otherwise the column
            ' is NULL.
            .Item("@SchedulerSettings").Value = If(logItem.SchedulerSettings IsNot Nothing AndAlso logItem.SchedulerSettings.HasSettings,
                                                            JsonConvert.SerializeObject(logItem.SchedulerSettings),
                                                            DirectCast(DBNull.Value, Object))
            If Not isDisplayItemOnly Then
                .Item("@EndTriggers").Value = If(logItem.EndTriggers IsNot Nothing AndAlso logItem.EndTriggers.Count > 0,
                                                            JsonConvert.SerializeObject(logItem.EndTriggers),
                                                            DirectCast(DBNull.Value, Object))
            End If
            ' With no auto-trim mode, all three auto-trim columns are cleared together.
            If logItem.AutoTrimMode <> LogItem.AutoTrimModeEnum.Unspecified Then
                .Item("@AutoTrimMode").Value = logItem.AutoTrimMode
                .Item("@AutoTrim").Value = logItem.AutoTrim.TotalSeconds
                .Item("@AutoTrimPlayRate").Value = If(Not logItem.HasAutoTrimPlayRate,
                                                                DirectCast(DBNull.Value, Object),
                                                                logItem.AutoTrimPlayRate)
            Else
                .Item("@AutoTrimMode").Value = DBNull.Value
                .Item("@AutoTrim").Value = DBNull.Value
                .Item("@AutoTrimPlayRate").Value = DBNull.Value
            End If
            If Not isDisplayItemOnly Then
                ' Only positive location IDs are stored. Zero or negative becomes NULL.
                .Item("@LastEditLocationId").Value = If(logItem.LastEditLocationId > 0,
                                                                  DirectCast(logItem.LastEditLocationId, Object),
                                                                  DBNull.Value)
                .Item("@LastMajorEditAction").Value = If(logItem.LastMajorEditAction IsNot Nothing,
                                                                  logItem.LastMajorEditAction.Value,
                                                                  DirectCast(DBNull.Value, Object))
            End If
            ' FailureCode is written as it stands with no NULL mapping.
            .Item("@FailureCode").Value = logItem.FailureCode
        End With 'logCommand.Parameters                

        Return True
    End Function 'SetValuesIntoLogCommand


#End Region 'Private Methods

#Region " Properties "

#End Region 'Properties

#Region " Public Methods "

    ''' <summary>Replaces one item with one or more items in a sequence.</summary>
    ''' <param name="itemSequence">The itemSeq object holding the base and index of the existing item.</param>
    ''' <param name="items">The collection of items to be placed into the log in place of the item indicated in itemSeq.</param>
    ''' <remarks>The items collection should hold complete MyriadItem instances
    ''' with the exception that because of their location in the sequence,
    ''' ID numbers and sequence indexes should be set to 0.
    ''' The itemSequence SequenceBase and SequenceIndex should reflect the actual position in which the first item
    ''' in the items collection should be placed, thus replacing the item already in itemSeq.
    ''' </remarks>
    Private Function PrvReplaceItemWithItems(itemSequence As LogItemSequence, items As LogItems,
                                              cn As SqlClient.SqlConnection, tn As SqlClient.SqlTransaction, silentMode As Boolean) As Boolean
        Const methodName As String = "ReplaceItemWithItems"
        Dim debugLevel As Integer = 5
        Dim progressInfo As String = "itemSeq " & itemSequence.ToString
        ___BRDebug.EnterMethod(CType(debugLevel, DebugMode), progressInfo)

        ' A zero reference or sequence base means there is no existing item to replace.
        If itemSequence.Reference = 0 Or itemSequence.SequenceBase = 0 Then
            progressInfo = "no reference/sequenceBase supplied"
            ___BRDebug.ExitMethod(progressInfo)
            Return False
        End If
        If cn Is Nothing Then
            progressInfo = "no connection supplied"
            ___BRDebug.ExitMethod(progressInfo)
            Return False
        End If

        If cn Is Nothing Then
            progressInfo = "no connection supplied"
            ___BRDebug.ExitMethod(progressInfo)
            Return False
        End If

        ' An empty collection passes this check. The loop then writes nothing and the method
        ' still returns True.
        If items Is Nothing OrElse items Is Nothing Then
            progressInfo = "no items supplied to replace with"
            ___BRDebug.ExitMethod(progressInfo)
            Return False
        End If
        Dim nextSeq As LogItemSequence = ReadNextItemSequence(itemSequence)

        'Get two fresh sequence numbers to work with...
        If nextSeq.SequenceBase = 0 Or nextSeq.SequenceIndex = 0 Then
            nextSeq = GetSequencesLastIndex(itemSequence)
        End If
        ' The gap to the next item is split into items.Count + 3 steps, so the last new index
        ' stays below the next item. For example, index 100, next 200 and 2 items give
        ' CInt(100 / 5) = 20, placing the second item at 120. CInt rounds to the nearest
        ' integer, ties to even, and the increment becomes 0 when the gap is under half of
        ' items.Count + 3.
        Dim seqIncrement As Integer = CInt((nextSeq.SequenceIndex - itemSequence.SequenceIndex) / (items.Count + 3))
        Dim subSeq = itemSequence.SequenceIndex
        For itemNo = 1 To items.Count
            Dim item = items.Item(itemNo - 1)
            'Renumber the sequence ready for insertion!
            If itemNo = 1 Then
                item.ItemSequence = itemSequence
            Else
                item.ItemSequence = New LogItemSequence(itemSequence.SequenceBase, subSeq)
            End If

            'Now make sure we include the standard parameters for all insertions other than the first...
            Dim wp = New WriteItemParams(items.Item(itemNo - 1), cn, True, silentMode)
            wp.Transaction = tn
            ' These assignments must come after the constructor, which sets UpdateHourTimings
            ' to True. No per-item notifications or hour timing updates happen during the
            ' replacement.
            wp.RaiseNotifications = False
            wp.UpdateHourTimings = False
            wp.SilentMode = silentMode
            ' Only the first item goes through WriteItem, which overwrites the row at
            ' itemSequence. All later items are inserted as new rows.
            If itemNo = 1 Then  'Replace the first item in the collection at the given position
                ' A failed write returns at once without the debug exit call. Items already
                ' written stay within tn, so undoing them depends on the caller's transaction.
                If Not WriteItem(wp) Then
                    Return False
                End If
            Else
                If Not WriteNewItem(wp) Then
                    Return False
                End If
            End If
            subSeq += seqIncrement
        Next itemNo
        progressInfo = "Success"
        ___BRDebug.ExitMethod(progressInfo)
        Return True
    End Function 'PrvReplaceItemWithItems

#End Region 'Public Methods

#Region " Methods "

    ''' <summary>
    ''' Logs an action that took place over a specific date period performed by the users to the history table.
    ''' </summary>
    ''' <param name="eventId">The ID of the event</param>
    ''' <param name="firstReference">The first reference for the action e.g track ID.</param> 
    ''' <param name="secondReference">The second reference for the action e.g ordering.</param> 
    ''' <param name="notes">Any additional notes that will be stored with the action.</param> 
    ''' <remarks>The event is stored against the system, so the date period is not provided</remarks> 
    Public Sub LogActionToHistory(eventId As SecurityLogging.ScheduledLogEventIdsEnum,
                                  firstReference As String,
                                  secondReference As String, notes As String,
                                  success As Directory5.EventItem.DirectoryEventStatusEnum) Implements ILog.LogActionToHistory

        'Log the action to the history database
        If _MyriadDatabase Is Nothing Then
            Return
        End If

        Dim fullNotes As String = notes

        'Add the station name to the notes
        fullNotes += " ("

        If MyriadDatabase?.DatabaseName IsNot Nothing Then
            fullNotes += MyriadDatabase.DatabaseName
        End If
        fullNotes += ")"

        Dim stationDescription As String = Nothing
        If StationInfo IsNot Nothing Then
            stationDescription = StationInfo.ToString
        Else
            ' Without station info the description falls back to the numeric ID, for example
            ' "ID:7".
            stationDescription = $"ID:{_StationId}"
        End If

        _MyriadDatabase.LogActionToHistory(SecurityLogging.AppAreaIdsEnum.ScheduledLog, eventId, stationDescription, firstReference, secondReference, fullNotes.Trim, success)

    End Sub

    ''' <summary>
    ''' Logs an action that took place over a specific date period performed by the users to the history table.
    ''' </summary>
    ''' <param name="eventId">The ID of the event</param>
    ''' <param name="dateTime1Utc">The first date and time of the range</param> 
    ''' <param name="dateTime2Utc">The second date and time if the range.</param> 
    ''' <param name="notes">Any additional notes that will be stored with the action.</param> 
    Public Sub LogActionWithDatesToHistory(eventId As SecurityLogging.ScheduledLogEventIdsEnum, dateTime1Utc As DateTime,
            dateTime2Utc As DateTime, notes As String,
            success As Directory5.EventItem.DirectoryEventStatusEnum) Implements ILog.LogActionWithDatesToHistory

        'Log the action to the history database
        If _MyriadDatabase Is Nothing Then
            Return
        End If

        Dim fullNotes As String = notes

        ' Unlike the overload above, the bracketed name is added only when a name exists.
        If MyriadDatabase?.DatabaseName IsNot Nothing Then
            fullNotes += $" ({MyriadDatabase.DatabaseName})"
        End If

        Dim stationDescription As String = Nothing
        If StationInfo IsNot Nothing Then
            stationDescription = StationInfo.ToString
        Else
            stationDescription = $"ID:{_StationId}"
        End If

        _MyriadDatabase.LogActionToHistory(
            SecurityLogging.AppAreaIdsEnum.ScheduledLog, eventId, stationDescription,
            dateTime1Utc, dateTime2Utc, fullNotes.Trim, success)

    End Sub

    ''' <summary>
    ''' Logs an action that took place over a specific date period performed by the users to the history table.
    ''' </summary>
    ''' <param name="eventId">The ID of the event</param>
    ''' <param name="dateTime1Utc">The first date and time of the range</param>
    ''' <param name="dateTime2Utc">The second date and time if the range.</param>
    ''' <param name="firstReference">The first reference for the action e.g notes.</param> 
    ''' <param name="secondReference">The second reference for the action e.g link ID .</param> 
    ''' <param name="notes">Any additional notes that will be stored with the action.</param> 
    Public Sub LogActionWithDatesToHistory(eventId As SecurityLogging.ScheduledLogEventIdsEnum, dateTime1Utc As DateTime,
            dateTime2Utc As DateTime, firstReference As String,
            secondReference As String, notes As String,
            success As Directory5.EventItem.DirectoryEventStatusEnum) Implements ILog.LogActionWithDatesToHistory

        'Log the action to the history database
        If firstReference Is Nothing Then
            firstReference = ""
        Else
            firstReference = firstReference.Trim
        End If

        If secondReference Is Nothing Then
            secondReference = ""
        Else
            secondReference = secondReference.Trim
        End If

        ' Non-empty parts are joined with single spaces in the order first, second, notes. For
        ' example "A", "B" and "x" give "A B x". A trailing space left when notes is empty is
        ' trimmed by the overload called below.
        Dim fullReference As New StringBuilder
        If firstReference > "" Then
            fullReference.Append(firstReference + " ")
        End If

        If secondReference > "" Then
            fullReference.Append(secondReference + " ")
        End If

        ' Comparing Nothing with "" treats it as empty, so Nothing notes are skipped.
        If notes > "" Then
            fullReference.Append(notes)
        End If

        ' The joined text is passed as the notes. The database check is left to the overload
        ' called here.
        LogActionWithDatesToHistory(eventId, dateTime1Utc, dateTime2Utc, fullReference.ToString, success)

    End Sub


#End Region

#Region " Public Properties "

    ''' <summary>Indicates if the autoschedule system is actively generating items for this log.</summary>
    ''' <remarks>This is actively managed by the autoscheduling distributor interface to prevent two autoschedule threads from 
    ''' scheduling item for the same play hour and log.</remarks>
    Public Property AutoScheduleActive As Boolean
        Get
            Return _AutoScheduleActive
        End Get
        Friend Set(value As Boolean)
            ' PropertyChanged is raised only on an actual change, so setting the same value
            ' twice does not notify listeners twice.
            If Not _AutoScheduleActive.Equals(value) Then
                _AutoScheduleActive = value
                NotifyPropertyChanged("AutoScheduleActive")
            End If
        End Set
    End Property

#End Region 'Public Properties

End Class 'Log
