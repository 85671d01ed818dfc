' Changes the chain type of log rows in the SQL table named by _TableName, either for one item by
' Reference or for every unplayed, non-sweep item from a given position to the end of that item's
' hour. Both methods first refuse a change to Stop when the item's hour is in LivePick mode or a
' higher mode. The cached _QaeState is consulted first, and ReadHourMode is called only when that
' cache cannot settle the question. Each then runs a parameterised UPDATE on a fresh connection
' and turns any failure into a False result via ___BRDebug. Only on success do they refresh edit
' times and raise a change event.
#Region "Imports"

Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Windows
Imports System.Xml.Serialization
Imports GaldeLio.Common5
Imports GaldeLio.Common5.ExtensionMethods
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadCore5.ExtensionMethods
Imports GaldeLio.MyriadMediaEngineCore5

#End Region

Partial Public Class MyriadLog
    Implements INotifyPropertyChanged
    Implements ILog

#Region "Public Methods"

#Region "Private Methods"


#End Region

#Region "EditLogItem: ChainType"


    ''' <summary>
    ''' Returns True only when exactly the row with this Reference was updated; any refusal, missing
    ''' row or database error gives False.
    ''' </summary>
    Public Async Function SetItemChainTypeAsync(itemSequence As LogItemSequence, newChainType As LogItemChainTypeEnum, silentMode As Boolean) As Task(Of Boolean) Implements ILog.SetItemChainTypeAsync

        ' A zero Reference marks an item that has no row in the table, so nothing can be updated.
        If itemSequence.Reference = 0 Then
            'Not in the Log
            Return (False)
        End If

        ' Set when the cached state alone proves the edit may go ahead, which skips the hour-mode
        ' read below.
        Dim shortcutUsed As Boolean = False

        ' The cache only applies when the item's hour, rebuilt from SequenceBase, equals the
        ' cached current hour.
        If _QaeState IsNot Nothing Then
            'Shortcut
            Dim modeDateTime As Boolean = (_QaeState.CurrentHourDateTimeUtc.Equals(LogItemSequence.GetUtcDateTimeFromSequenceBase(itemSequence.SequenceBase)))

            ' Only a change to Stop is ever restricted; other chain types pass this check in every
            ' mode.
            If (_QaeState.Mode <> DbCoreShared.QaeModeEnum.Normal AndAlso modeDateTime AndAlso newChainType = LogItemChainTypeEnum.Stop) Then
                ' Relies on the enum's ordering, so LivePick and any mode valued above it block
                ' the edit. A non-Normal mode below LivePick allows it without a database read.
                If (_QaeState.Mode >= DbCoreShared.QaeModeEnum.LivePick) Then
                    Return (False) 'No editing allowed
                End If
                shortcutUsed = True
            End If
        End If

        ' Reached when there is no cached state, the hour differs, the cached mode is Normal, or
        ' the new type is not Stop.
        If Not shortcutUsed Then
            Dim qaeMode As DbCoreShared.QaeModeEnum

            ' ReadHourMode runs before the Stop test, so the hour is read even for non-Stop
            ' changes. If the read returns False, the edit is not blocked.
            If (ReadHourMode(itemSequence.SequenceBase, qaeMode, silentMode) AndAlso qaeMode >= DbCoreShared.QaeModeEnum.LivePick AndAlso newChainType = LogItemChainTypeEnum.Stop) Then
                Return (False) 'No editing allowed
            End If
        End If


        Try

            Dim connection As SqlClient.SqlConnection = Await _
_MyriadDatabase.GetNewDbConnectionAsync(False)

            ' Disposes the connection on every exit, including the early Returns inside the inner
            ' Try.
            Using (connection)

                Dim editString As String = "UPDATE [" + _TableName + "] " _
                & " SET [ChainType]=@ChainType, LastEditLocationId=@LastEditLocationId,LastModifiedDateUtc=GETUTCDATE()" _
                & " WHERE [Reference]=@Reference"

                Using editCommand As New SqlClient.SqlCommand(editString, connection)

                    ' The column holds the enum's integer value, not its name.
                    editCommand.Parameters.Add("@ChainType", SqlDbType.Int).Value = newChainType 'Note: Numeric storage of the enum
                    editCommand.Parameters.Add("@Reference", SqlDbType.Int).Value = itemSequence.Reference
                    editCommand.Parameters.Add("@LastEditLocationId", SqlDbType.Int).Value = _MyriadDatabase.LocationId

                    Dim rowsChanged As Integer

                    Try

                        rowsChanged = Await DatabaseFn.ExecuteNonQueryRetryAsync(editCommand, 5, 10)

                        ' Zero rows means no row has this Reference, so no times are updated and
                        ' no event is raised.
                        If (rowsChanged = 0) Then
                            'No record was found and changed in the LogTable
                            Return (False)
                        End If

                    Catch ex As SqlException

                        ' Database errors and other errors are reported the same way; silentMode
                        ' is passed through to the reporter.
                        ___BRDebug.ReportError(String.Format("setting the Log Item ({0}) End Type to {1} in the SQL database",
                                                             itemSequence.ToString(),
                                                             newChainType),
                                               ex,
                                               silentMode)

                        Return (False)

                    Catch ex As Exception

                        ___BRDebug.ReportError(String.Format("setting the Log Item ({0}) End Type to {1} in the database",
                                                             itemSequence.ToString(),
                                                             newChainType),
                                               ex,
                                               silentMode)

                        Return (False)

                    Finally

                        ' Runs even after the Return statements in the catches, closing the
                        ' connection before the Using disposes it.
                        connection.Close()

                    End Try

                End Using

            End Using

        Catch ex As Exception

            ' Catches failures that the inner handlers do not cover, mainly failure to obtain the
            ' connection.
            ___BRDebug.ReportError(String.Format("opening a connection to the database to set the Log Item ({0}) End Type to {1}",
                                                 itemSequence.ToString(),
                                                 newChainType),
                                   ex,
                                   silentMode)

            Return (False)

        End Try

        ' Reached only after a successful update, so listeners never hear about an edit that was
        ' not stored.
        ItemEditedUpdateTimes(itemSequence, MyriadItemTypes.Unknown, False, True, silentMode)

        'Raise an item changed event
        RaiseEvent ItemChangedEvent(Me, itemSequence.Reference, ILog.ItemChangeTypeEnum.ChainType, newChainType)

        Return (True)

    End Function

    ''' <summary>
    ''' Applies one chain type to the rest of an hour, starting at startSequence. The guards are the
    ''' same as for the single-item edit.
    ''' </summary>
    Public Async Function SetAllItemsInHourChainTypeAsync(startSequence As LogItemSequence,
                                                          newChainType As LogItemChainTypeEnum,
                                                          silentMode As Boolean) As Task(Of Boolean) Implements ILog.SetAllItemsInHourChainTypeAsync

        ' A zero Reference on the start item is refused, even though the UPDATE itself filters
        ' only on SequenceBase and SequenceIndex.
        If startSequence.Reference = 0 Then
            'Not in the Log
            Return (False)
        End If

        Dim shortcutUsed As Boolean = False

        If _QaeState IsNot Nothing Then
            'Shortcut
            Dim modeDateTime As Boolean = (_QaeState.CurrentHourDateTimeUtc.Equals(LogItemSequence.GetUtcDateTimeFromSequenceBase(startSequence.SequenceBase)))

            ' The mode is judged for the whole hour using the start item's SequenceBase.
            If (_QaeState.Mode <> DbCoreShared.QaeModeEnum.Normal AndAlso modeDateTime AndAlso newChainType = LogItemChainTypeEnum.Stop) Then
                If (_QaeState.Mode >= DbCoreShared.QaeModeEnum.LivePick) Then
                    Return (False) 'No editing allowed
                End If
                shortcutUsed = True
            End If
        End If

        If Not shortcutUsed Then
            Dim qaeMode As DbCoreShared.QaeModeEnum

            If (ReadHourMode(startSequence.SequenceBase, qaeMode, silentMode) AndAlso qaeMode >= DbCoreShared.QaeModeEnum.LivePick AndAlso newChainType = LogItemChainTypeEnum.Stop) Then
                Return (False) 'No editing allowed
            End If
        End If

        Try

            Dim connection As SqlClient.SqlConnection = Await _
_MyriadDatabase.GetNewDbConnectionAsync(False)

            Using (connection)

                ' Selects rows in the same hour whose index is at or after the start, that have no
                ' played date and no nonzero played location, and that are not sweeps. For
                ' example, a start index of 5 touches unplayed items 5, 6, 7 and so on, but leaves
                ' a sweep at index 8 unchanged.
                Dim editString As String = "UPDATE [" + _TableName + "] " _
                & " SET [ChainType]=@ChainType,LastModifiedDateUtc=GETUTCDATE(),LastEditLocationid=@locationId" _
                & " WHERE [SequenceBase]=@SequenceBase AND [SequenceIndex]>=@SequenceIndex AND " _
                & "(([PlayedDateUtc] IS NULL) AND (([playedlocation] IS NULL OR [playedlocation]=0)))" _
                & " AND [ChainType]<>@SweeperChainType"


                Using editCommand As New SqlClient.SqlCommand(editString, connection)

                    editCommand.Parameters.Add("@ChainType", SqlDbType.Int).Value = newChainType 'Note: Numeric storage of enum
                    editCommand.Parameters.Add("@LocationId", SqlDbType.Int).Value = _MyriadDatabase.LocationId
                    editCommand.Parameters.Add("@SequenceBase", SqlDbType.Int).Value = startSequence.SequenceBase
                    editCommand.Parameters.Add("@SequenceIndex", SqlDbType.Int).Value = startSequence.SequenceIndex
                    ' The Sweep value is passed as a parameter so that sweep rows keep their chain
                    ' type.
                    editCommand.Parameters.Add("@SweeperChainType", SqlDbType.Int).Value = LogItemChainTypeEnum.Sweep
                    editCommand.Parameters.Add("@LastEditLocationId", SqlDbType.Int).Value = _MyriadDatabase.LocationId


                    Dim rowsChanged As Integer

                    Try

                        rowsChanged = Await DatabaseFn.ExecuteNonQueryRetryAsync(editCommand, 5, 10)

                        ' Zero rows can also mean that every later item in the hour is already
                        ' played or is a sweep, and that still counts as a failure.
                        If (rowsChanged = 0) Then
                            'No record was found and changed in the LogTable
                            Return (False)
                        End If

                        ' Start and end are the same hour, so listeners refresh just that hour. No
                        ' per-item ItemChangedEvent is raised here.
                        RaiseEvent HoursChangedEvent(Me, LogItemSequence.GetUtcDateTimeFromSequenceBase(startSequence.SequenceBase), LogItemSequence.GetUtcDateTimeFromSequenceBase(startSequence.SequenceBase), ILog.HoursChangeTypeEnum.AllChainType)

                    Catch ex As SqlException

                        ___BRDebug.ReportError(String.Format("setting all of the chain types for the Log Items in the hour {0} to  {1} in the SQL Database",
                                                             startSequence.SequenceBaseDateTimeUtc.ToLocalTime().ToString(),
                                                             newChainType),
                                               ex,
                                               silentMode)

                        Return (False)

                    Catch ex As Exception

                        ___BRDebug.ReportError(String.Format("setting all of the chain types for the Log Items in the hour {0} to  {1} in the Database",
                                                             startSequence.SequenceBaseDateTimeUtc.ToLocalTime().ToString(),
                                                             newChainType),
                                               ex,
                                               silentMode)

                        Return (False)

                    Finally

                        connection.Close()

                    End Try

                End Using

            End Using

        Catch ex As Exception

            ' Reports failure to open or use the connection with the hour shown in local time.
            ___BRDebug.ReportError(String.Format("opening a connection to the database to set all of the chain types for the Log Items in the hour {0} to  {1} in the SQL Database",
                                                 startSequence.SequenceBaseDateTimeUtc.ToLocalTime().ToString(),
                                                 newChainType),
                                   ex,
                                   silentMode)

            Return (False)

        End Try

        ' Edit times are updated using only the start item, even when several rows changed.
        ItemEditedUpdateTimes(startSequence, MyriadItemTypes.Unknown, False, True, silentMode)
        Return (True)

    End Function

#End Region

#End Region


    End Class
