' Represents one station's play log, kept in SQL Server tables whose names are derived from the
' station id, together with the station context the log needs: database, station info and
' settings, media engine settings, on-air control and QAE state. Property setters store a value
' only when it differs, raise PropertyChanged, and keep dependent state in step: the table names
' follow StationId, the attributes id follows StationInfo, and the item type cache follows
' StationSettings. Log rows are ordered by a sequence made of a base, derived from the UTC hour,
' and an index within that hour. Index 0 is the hour-start row, 1 is the first item and
' Integer.MaxValue - 1 is the last. Each read method opens its own connection, runs one
' parameterised query through the retry helpers, and returns 0 or Nothing instead of throwing when
' no row matches or anything fails.
Option Compare Text

Imports System.ComponentModel
Imports System.Data.SqlClient
Imports GaldeLio.Common5
Imports GaldeLio.MyriadMediaEngineCore5

Partial Public Class MyriadLog
    Implements ILog
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Every setter in this class calls this only after it has stored a new value, so listeners
    ''' never see a notification for an unchanged value.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Event ItemChangedEvent As ILog.ItemChangedEventEventHandler Implements ILog.ItemChangedEvent
    Public Event HoursChangedEvent As ILog.HoursChangedEventEventHandler Implements ILog.HoursChangedEvent

    ''' <summary>
    ''' Columns use the literal [Log] and [LogNotes] names so that ProcessSqlString can swap in the
    ''' station's own tables. FirstNoteReference comes from [LogNotes], so any query using this list
    ''' must join the notes table.
    ''' </summary>
    Friend Const LOGDISPLAYFIELDS As String = "[Log].Reference,[Log].SequenceBase,[Log].SequenceIndex,[Log].ItemType,[Log].ItemStatus,[Log].ItemFlags,[Log].CreatedDateUtc,[Log].LastModifiedDateUtc,[Log].PlayingLocation,[Log].PlayingState,[Log].PlayedDateUtc,[Log].ItemTitle,[Log].ArtistName1,[Log].ArtistName2,[Log].ArtistName3,[Log].EstimatedStartDateUtc,[Log].ReferenceDateUtc,[Log].MediaId,[Log].VolumePoints,[Log].AutoTrimMode,[Log].AutoTrim,[Log].AutoTrimPlayRate,[Log].StartOffset,[Log].ExtroOffset,[Log].ActualLength,[Log].ChainType,[Log].Information1,[Log].InformationString1,[Log].Information2,[Log].InformationString2,[Log].Information3,[Log].InformationString3,[Log].Information4,[Log].InformationString4,[Log].Information5,[Log].InformationString5,[Log].ItemReference,[Log].ExtSchedulerReference,[Log].FailureCode,[LogNotes].Reference AS FirstNoteReference"

    Private deleteItemsCmd As SqlCommand

    ''' <summary>
    ''' The property exposes the base type, but the setter converts to MyriadDatabase, so a value of
    ''' any other subclass throws InvalidCastException. This setter raises no change notification.
    ''' </summary>
    Private _MyriadDatabase As MyriadDatabase
    ''' <summary>
    ''' The database containing the log
    ''' </summary>
    Public Property MyriadDatabase As MyriadDatabaseBase
        Get
            Return _MyriadDatabase
        End Get
        Set(ByVal Value As MyriadDatabaseBase)
            _MyriadDatabase = Value
        End Set
    End Property

    ''' <summary>
    ''' The station record pertaining to this log
    ''' </summary>
    Private _StationInfo As StationInfo
    Public Property StationInfo As StationInfo Implements ILog.StationInfo
        Get
            Return _StationInfo
        End Get
        Set(ByVal value As StationInfo)
            ' With no current value, any assignment is accepted, including Nothing. The attributes
            ' id lookup needs _MyriadDatabase to be set already, which is why the constructor
            ' assigns the database before StationInfo.
            If _StationInfo Is Nothing OrElse Not _StationInfo.Equals(value) Then
                _StationInfo = value
                If Me._StationInfo Is Nothing OrElse _MyriadDatabase Is Nothing Then
                    ' 0 means no attributes id is available, because either the station or the
                    ' database is missing.
                    _AttributesStationId = 0
                Else
                    _AttributesStationId = _MyriadDatabase.GetStationAttributesId(Me._StationInfo.StationId)
                End If
                NotifyPropertyChanged(NameOf(Me.StationInfo))
                ' AttributesStationId has no setter, so its notification has to be raised here
                ' whenever the station changes.
                NotifyPropertyChanged(NameOf(Me.AttributesStationId))
            End If
        End Set
    End Property

    Private _AttributesStationId As Integer = 0
    ''' <summary>
    ''' Read-only: it changes only as a side effect of setting StationInfo.
    ''' </summary>
    Public ReadOnly Property AttributesStationId As Integer Implements ILog.AttributesStationId
        Get
            Return _AttributesStationId
        End Get
    End Property

    Private _StationId As Integer
    Public Property StationId As Integer
        Get
            Return _StationId
        End Get
        Set(ByVal Value As Integer)
            ' The table names are recomputed with the id: 3 gives "Log3" and "LogNotes3", 0 gives
            ' "Log" and "LogNotes", and a negative id gives Nothing for both. Because the field
            ' starts at 0 and the names start at "Log" and "LogNotes", assigning 0 first leaves
            ' consistent names even though the branch is skipped.
            If Not (_StationId.Equals(Value)) Then
                _StationId = Value
                TableName = GetLogTableName(Me._StationId)
                NotesTableName = GetLogNotesTableName(Me._StationId)
                NotifyPropertyChanged(NameOf(Me.StationId))
            End If
        End Set
    End Property

    Private _StationSettings As StationSettings
    Public Property StationSettings As StationSettings Implements ILog.StationSettings
        Get
            Return _StationSettings
        End Get
        Set(ByVal Value As StationSettings)
            ' Replacing the settings rebuilds the item type cache. Setting Nothing leaves the
            ' cache empty, because CacheItemTypeDetails returns right after clearing.
            If _StationSettings Is Nothing OrElse Not (_StationSettings.Equals(Value)) Then
                _StationSettings = Value

                'Clear out any old cached item types
                CacheItemTypeDetails()

                NotifyPropertyChanged(NameOf(Me.StationSettings))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Dictionary of cached attributes (AirChain, AutoTrim, Song, Comment) for each MyriadItemTypes
    ''' </summary>
    Private _MyriadItemTypeDetailsDictionary As New ObservableDictionary(Of MyriadItemTypes, MyriadItemTypeDetailsClass)
    Public ReadOnly Property MyriadItemTypeDetailsDictionary As ObservableDictionary(Of MyriadItemTypes, MyriadItemTypeDetailsClass) Implements ILog.MyriadItemTypeDetailsDictionary
        Get
            Return _MyriadItemTypeDetailsDictionary
        End Get
    End Property
    ''' <summary>
    ''' Clears first, so a failure or missing settings never leaves stale types behind. Entries are
    ''' collected in a local dictionary and then handed to the observable dictionary in one AddRange
    ''' call, rather than added one at a time.
    ''' </summary>
    Protected Friend Sub CacheItemTypeDetails()
        MyriadItemTypeDetailsDictionary.Clear()
        If StationSettings Is Nothing Then Return
        Dim items = New Dictionary(Of MyriadItemTypes, MyriadItemTypeDetailsClass)

        'NB do not use Names.Cast(Of MyriadItemTypes)()... because MS bug new in 2015 causes Enums containing comments and conditional
        '   compile statements to be cast into types <> the enumerated type (in this case MyriadItemTypes)
        For Each itemType As MyriadItemTypes In [Enum].GetValues(GetType(MyriadItemTypes))
            ' Dictionary.Add throws on a duplicate key. Enum.GetValues returns one element per
            ' name, so two enum names sharing a value would make this loop fail.
            items.Add(itemType, StationSettings.GetMyriadItemTypeDetails(itemType))
        Next

        MyriadItemTypeDetailsDictionary.AddRange(items)
    End Sub

    Private _MediaEngineSettings As MediaEngineSettings
    Public Property MediaEngineSettings As MediaEngineSettings
        Get
            Return _MediaEngineSettings
        End Get
        Private Set(ByVal value As MediaEngineSettings)
            ' This compares references, unlike the other setters, which use Equals. Only the
            ' constructor and Shutdown can assign it, because the setter is private.
            If _MediaEngineSettings IsNot value Then
                _MediaEngineSettings = value
                NotifyPropertyChanged(NameOf(Me.MediaEngineSettings))
            End If
        End Set
    End Property

    Private _QaeState As QaeState
    Public Property QaeState As QaeState
        Get
            Return _QaeState
        End Get
        Set(value As QaeState)
            ' A Nothing current value always takes the new value. Otherwise Equals decides, so an
            ' equal but different instance is not stored.
            If _QaeState Is Nothing OrElse Not _QaeState.Equals(value) Then
                _QaeState = value
                NotifyPropertyChanged(NameOf(Me.QaeState))
            End If
        End Set
    End Property

    Private _OnAirControl As OnAirControl
    Public Property OnAirControl As OnAirControl
        Get
            Return _OnAirControl
        End Get
        Set(ByVal Value As OnAirControl)
            ' OnAirControl is created by the constructor for the current StationId. Replacing it
            ' here does not check that the new instance matches that station.
            If _OnAirControl Is Nothing OrElse Not (_OnAirControl.Equals(Value)) Then
                _OnAirControl = Value
                NotifyPropertyChanged(NameOf(Me.OnAirControl))
            End If
        End Set
    End Property

    ''' <summary>
    ''' For a positive id, the number is appended to the base name through ToInvariantString, so 12
    ''' gives "Log12". Id 0 maps to the unsuffixed table.
    ''' </summary>
    Public Shared Function GetLogTableName(ByVal stationid As Integer) As String
        If stationid < 0 Then
            Return Nothing
        ElseIf stationid = 0 Then
            Return "Log"
        Else
            Return "Log" & ToInvariantString(stationid)
        End If
    End Function
    ''' <summary>
    ''' Follows the same rule as GetLogTableName, so both names always come from the same id: 12
    ''' gives "LogNotes12".
    ''' </summary>
    Public Shared Function GetLogNotesTableName(ByVal stationid As Integer) As String
        If stationid < 0 Then
            Return Nothing
        ElseIf stationid = 0 Then
            Return "LogNotes"
        Else
            Return "LogNotes" & ToInvariantString(stationid)
        End If
    End Function

    ''' <summary>
    ''' Rewrites query text written against [Log] and [LogNotes] to the current station's tables.
    ''' For station 7, "[Log].Reference" becomes "[Log7].Reference". The "[Log]" replacement cannot
    ''' touch "[LogNotes]" because the closing bracket must follow "Log" directly.
    ''' </summary>
    Public Function ProcessSqlString(ByVal sqlString As String) As String
        Dim newString = Replace(sqlString, "[Log]", "[" & _TableName & "]")
        newString = Replace(newString, "[LogNotes]", "[" & _NotesTableName & "]")

        Return newString
    End Function

    ''' <summary>
    ''' Starts as "Log" to match the default StationId of 0. The private setter means only the
    ''' StationId setter changes it.
    ''' </summary>
    Private _TableName As String = "Log"
    Public Property TableName As String
        Get
            Return _TableName
        End Get
        Private Set(Value As String)
            If _TableName Is Nothing OrElse Not _TableName.Equals(Value) Then
                _TableName = Value
                NotifyPropertyChanged(NameOf(Me.TableName))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Unlike TableName, this setter is public, so the value can be set apart from StationId. The
    ''' next StationId change overwrites it.
    ''' </summary>
    Private _NotesTableName As String = "LogNotes"
    Public Property NotesTableName As String
        Get
            Return _NotesTableName
        End Get
        Set(Value As String)
            If _NotesTableName Is Nothing OrElse Not _NotesTableName.Equals(Value) Then
                _NotesTableName = Value
                NotifyPropertyChanged(NameOf(Me.NotesTableName))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Builds a query that selects every row from the start sequence through the end sequence
    ''' inclusive. For start (100,5) and end (102,3), it matches base 100 with index 0 or at least
    ''' 5, all of base 101, and base 102 with index up to 3. Index 0 is kept for the start hour so
    ''' that its hour-start row is always included. The text names dbo.[Log] directly and is not
    ''' passed through ProcessSqlString.
    ''' </summary>
    Public Shared Function GetSqlNotificationParams(ByVal startItem As LogItemSequence, ByVal endItem As LogItemSequence, ByVal exceptLocationId As Integer?) As SqlNotification.NotificationParams
        Dim sqlString = "SELECT dbo.[Log].[LastModifiedDateUtc] FROM dbo.[Log] "
        sqlString &= "WHERE (( ( (dbo.[Log].[SequenceBase]=@StartSequenceBase And (dbo.[Log].[SequenceIndex]=0 OR dbo.[Log].[SequenceIndex]>=@StartSequenceIndex))"
        sqlString &= " OR ( dbo.[Log].[SequenceBase]>@StartSequenceBase))"
        sqlString &= " AND ((dbo.[Log].[SequenceBase]=@EndSequenceBase And dbo.[Log].[SequenceIndex]<=@EndSequenceIndex)"
        sqlString &= " OR ( dbo.[Log].[SequenceBase]<@EndSequenceBase))"
        sqlString &= ")"

        ' Leaves out rows last edited from the given location. Rows with a NULL location are kept,
        ' because NULL would fail the <> test.
        If exceptLocationId IsNot Nothing Then
            sqlString &= " AND (dbo.[Log].[LastEditLocationId] IS NULL OR dbo.[Log].[LastEditLocationId]<>@ExceptLocationid)"
        End If
        ' Closes the outer "WHERE ((" group, so the optional location clause sits inside it. The
        ' parentheses stay balanced whether or not that clause is added.
        sqlString &= ")"
        sqlString &= " ORDER BY dbo.[Log].[SequenceBase],dbo.[Log].[SequenceIndex];"

        Dim sqlParameters = New List(Of SqlNotification.NotificationParameter) From
        {
            New SqlNotification.NotificationParameter("@StartSequenceBase", startItem.SequenceBase),
            New SqlNotification.NotificationParameter("@StartSequenceIndex", startItem.SequenceIndex),
            New SqlNotification.NotificationParameter("@EndSequenceBase", endItem.SequenceBase),
            New SqlNotification.NotificationParameter("@EndSequenceIndex", endItem.SequenceIndex)
        }

        ' The parameter is added only when the matching clause was appended, so the query text and
        ' the parameter list always agree.
        If exceptLocationId IsNot Nothing Then
            sqlParameters.Add(New SqlNotification.NotificationParameter("@ExceptLocationid", exceptLocationId))
        End If

        Return New SqlNotification.NotificationParams(sqlString, sqlParameters)
    End Function

    ''' <summary>
    ''' The order matters. The database is set before StationInfo so the attributes id can be looked
    ''' up, and the settings are set before use so the item type cache is filled. StationId is
    ''' assigned from stationInfo, which must not be Nothing, so the table names are set before
    ''' OnAirControl is built with that id.
    ''' </summary>
    Friend Sub New(ByVal database As MyriadDatabase, ByVal stationInfo As StationInfo, ByVal settings As StationSettings, ByVal engineSettings As MediaEngineSettings)
        Me.MyriadDatabase = database
        Me.StationSettings = settings
        Me.StationInfo = stationInfo
        StationId = stationInfo.StationId
        MediaEngineSettings = engineSettings
        OnAirControl = New OnAirControl(database, StationId)
    End Sub

    ''' <summary>
    ''' Does no work and always reports success.
    ''' </summary>
    Public Function Startup(ByVal silentMode As Boolean) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Each value is cleared through its property, so the setters run: clearing StationSettings
    ''' also empties the item type cache, and each property except MyriadDatabase raises its
    ''' notification. StationInfo, StationId and the table names are left as they are.
    ''' </summary>
    Public Sub Shutdown()
        If _MyriadDatabase IsNot Nothing Then MyriadDatabase = Nothing
        If _QaeState IsNot Nothing Then QaeState = Nothing
        If _MediaEngineSettings IsNot Nothing Then MediaEngineSettings = Nothing
        If _OnAirControl IsNot Nothing Then OnAirControl = Nothing
        If _StationSettings IsNot Nothing Then StationSettings = Nothing
    End Sub

    ''' <summary>
    ''' Returns a one-row placeholder for an hour with no schedule: an hour-start row marked Bad, in
    ''' LiveAssist mode, whose estimated start is the hour itself. ToUniversalTime leaves a Utc-kind
    ''' date unchanged but treats an Unspecified one as local time.
    ''' </summary>
    Public Function GetEmptyLogHour(ByVal hourDateUtc As Date) As LogItems
        Dim logItems As New LogItems

        Dim hourItem As ILog.HourStartItem = New ILog.HourStartItem With {.HourStartDateTimeUtc = hourDateUtc.ToUniversalTime}
        hourItem.SequenceBase = LogItemSequence.GetSequenceBaseFromUtcDateTime(hourItem.HourStartDateTimeUtc)
        hourItem.ShowTitle = "(Non-scheduled Hour)"
        hourItem.HourMode = DbCoreShared.QaeModeEnum.LiveAssist
        Dim newItem As LogItem = hourItem.GetAsLogItem
        newItem.ItemStatus = LogItemStatusEnum.Bad
        newItem.EstimatedStartDateTimeUtc = hourItem.HourStartDateTimeUtc
        logItems.Add(newItem)

        Return logItems
    End Function

    ''' <summary>
    ''' Gives the hour-start position (index 0) of the hour containing the given time. The companion
    ''' method below gives that hour's last position.
    ''' </summary>
    Public Shared Function GetSequenceWithHourStartIndex(ByVal utcDateTime As DateTime) As LogItemSequence
        Return New LogItemSequence(LogItemSequence.GetSequenceBaseFromUtcDateTime(utcDateTime), HourStartIndex)
    End Function
    Public Shared Function GetSequenceWithLastIndex(ByVal utcDateTime As DateTime) As LogItemSequence
        Return New LogItemSequence(LogItemSequence.GetSequenceBaseFromUtcDateTime(utcDateTime), SequenceLastHourIndex)
    End Function
    ''' <summary>
    ''' Index 0 is reserved for the hour-start row, 1 for the first item and Integer.MaxValue - 1
    ''' for the last item. The pair (b,0) through (b,Integer.MaxValue - 1) therefore spans the whole
    ''' hour b.
    ''' </summary>
    Public Shared Function HourStartIndex() As Integer
        Return 0
    End Function
    Public Shared Function SequenceFirstHourIndex() As Integer
        Return 1
    End Function
    Public Shared Function SequenceLastHourIndex() As Integer
        Return Integer.MaxValue - 1
    End Function
    Public Shared Function SequenceSplitFactor() As Single
        Return 8
    End Function

    ''' <summary>
    ''' These overloads accept either a bare base or an existing sequence, keep only its base, and
    ''' put it at the hour-start, first or last index.
    ''' </summary>
    Public Shared Function GetSequencesHourStartIndex(ByVal sequencebase As Integer) As LogItemSequence
        Return New LogItemSequence(sequencebase, HourStartIndex())
    End Function
    Public Shared Function GetSequencesHourStartIndex(ByVal sequence As LogItemSequence) As LogItemSequence
        Return New LogItemSequence(sequence.SequenceBase, HourStartIndex())
    End Function
    Public Shared Function GetSequencesFirstIndex(ByVal sequencebase As Integer) As LogItemSequence
        Return New LogItemSequence(sequencebase, SequenceFirstHourIndex())
    End Function
    Public Shared Function GetSequencesFirstIndex(ByVal sequence As LogItemSequence) As LogItemSequence
        Return New LogItemSequence(sequence.SequenceBase, SequenceFirstHourIndex())
    End Function
    Public Shared Function GetSequencesLastIndex(ByVal sequencebase As Integer) As LogItemSequence
        Return New LogItemSequence(sequencebase, SequenceLastHourIndex())
    End Function
    Public Shared Function GetSequencesLastIndex(ByVal sequence As LogItemSequence) As LogItemSequence
        Return New LogItemSequence(sequence.SequenceBase, SequenceLastHourIndex())
    End Function

    ''' <summary>
    ''' Both parts of the sequence must match exactly. With no row, ExecuteScalar yields no value
    ''' and the conversion fails, so this method returns 0 for a missing row as well as for any
    ''' query or connection error.
    ''' </summary>
    Public Function ReadItemReference(ByVal sequence As LogItemSequence) As Integer

        Try
            Using sqlCn As SqlConnection = _MyriadDatabase.GetNewDbConnection(False)

                Dim sqlString As String = "SELECT TOP 1 Reference " &
                                          " FROM [" & _TableName & "] " &
                                          " WHERE (SequenceBase = @SequenceBase And SequenceIndex = @SequenceIndex)"

                Using sqlCmd As New SqlCommand(sqlString, sqlCn)
                    sqlCmd.Parameters.Add("@SequenceBase", SqlDbType.Int).Value = sequence.SequenceBase
                    sqlCmd.Parameters.Add("@SequenceIndex", SqlDbType.Int).Value = sequence.SequenceIndex

                    Try
                        Return CType(ExecuteScalarRetry(sqlCmd, 5, 250), Integer)
                    Catch ex As Exception
                        Return 0
                    Finally
                        sqlCn.Close()
                    End Try
                End Using
            End Using

        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Looks up a row's position by its reference and returns Nothing when the reference is absent
    ''' or the query fails. The table name is recomputed from StationId, which gives the same value
    ''' as _TableName.
    ''' </summary>
    Public Function ReadItemSequence(ByVal reference As Integer) As LogItemSequence Implements ILog.ReadItemSequence

        Try
            Using sqlCn As SqlConnection = _MyriadDatabase.GetNewDbConnection(False)

                Dim sqlString As String = "SELECT TOP 1 [Reference],[SequenceBase],[SequenceIndex] FROM " & GetLogTableName(StationId) & " WHERE [Reference]=@Reference"

                Using sqlCmd As New SqlCommand(sqlString, sqlCn)
                    sqlCmd.Parameters.Add("@Reference", SqlDbType.Int).Value = reference

                    Try
                        Using sqlReader = sqlCmd.ExecuteReaderRetry(5, 250)
                            If sqlReader.Read Then
                                Return LogItemSequence.GetFromSqlReader(sqlReader)
                            Else
                                sqlReader.Close()
                                Return Nothing
                            End If
                        End Using

                    Catch ex As Exception
                        Return Nothing
                    Finally
                        sqlCn.Close()
                    End Try
                End Using
            End Using

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Finds the first row not yet Complete that is due at or after startTime. In startTime's own
    ''' hour a row qualifies by its estimated start; in any later hour every row qualifies. For
    ''' 10:20, a 10:15 row is skipped, a 10:25 row is taken, and an 11:05 row is taken only if
    ''' nothing in the 10:00 hour qualifies. The status is inlined as its numeric value through
    ''' CStr.
    ''' </summary>
    Public Function ReadFirstItemSequenceAfterTime(ByVal startTime As Date) As LogItemSequence Implements ILog.ReadFirstItemSequenceAfterTime

        Try
            Using sqlCn As SqlConnection = _MyriadDatabase.GetNewDbConnection(False)

                Dim sqlString As String = "SELECT TOP 1 [Reference],[SequenceBase],[SequenceIndex] FROM [" & _TableName & "] " &
                                          "WHERE (([SequenceBase]=@SequenceBase AND [EstimatedStartDateUtc]>=@EstimatedStartDateUtc) " &
                                          " OR ([SequenceBase]>@SequenceBase)) " &
                                          " AND [ItemStatus]<>" & CStr(LogItemStatusEnum.Complete) & " " &
                                          "ORDER BY [SequenceBase],[SequenceIndex] ASC"

                ' The base and the @EstimatedStartDateUtc parameter are both taken from the UTC
                ' time, so the hour match and the time comparison use the same clock.
                Dim sequenceBase = LogItemSequence.GetSequenceBaseFromUtcDateTime(startTime.ToUniversalTime)

                Using sqlCmd As New SqlCommand(sqlString, sqlCn)
                    sqlCmd.Parameters.Add("@SequenceBase", SqlDbType.Int).Value = sequenceBase
                    sqlCmd.Parameters.Add("@EstimatedStartDateUtc", SqlDbType.DateTime2).Value = startTime.ToUniversalTime

                    Try
                        Using sqlReader = sqlCmd.ExecuteReaderRetry(5, 250)
                            If sqlReader.Read Then
                                Return LogItemSequence.GetFromSqlReader(sqlReader)
                            Else
                                sqlReader.Close()
                                Return Nothing
                            End If
                        End Using

                    Catch ex As Exception
                        Return Nothing
                    Finally
                        sqlCn.Close()
                    End Try
                End Using
            End Using

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the strict successor in (base, index) order. After (100,5), it returns the lowest
    ''' index above 5 in base 100, or else the first row of the lowest later base. It returns
    ''' Nothing after the last row or on error.
    ''' </summary>
    Public Function ReadNextItemSequence(ByVal startSequence As LogItemSequence) As LogItemSequence Implements ILog.ReadNextItemSequence

        Try
            Using sqlCn As SqlConnection = _MyriadDatabase.GetNewDbConnection(False)
                Dim sqlString As String = "SELECT TOP 1 Reference,SequenceBase, SequenceIndex " &
                                          " FROM [" & _TableName & "] " &
                                          " WHERE ((SequenceBase = @SequenceBase And SequenceIndex > @SequenceIndex) Or SequenceBase > @SequenceBase)" &
                                          " ORDER BY SequenceBase, SequenceIndex"

                Using sqlCmd As New SqlCommand(sqlString, sqlCn)
                    sqlCmd.Parameters.Add("@SequenceBase", SqlDbType.Int).Value = startSequence.SequenceBase
                    sqlCmd.Parameters.Add("@SequenceIndex", SqlDbType.Int).Value = startSequence.SequenceIndex

                    Try
                        Using sqlReader = sqlCmd.ExecuteReaderRetry(5, 250)
                            If sqlReader.Read Then
                                Return LogItemSequence.GetFromSqlReader(sqlReader)

                            Else
                                Return Nothing
                            End If
                        End Using

                    Catch ex As Exception
                        Return Nothing
                    Finally
                        sqlCn.Close()
                    End Try

                End Using
            End Using

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The derived table T2 finds the start row's position, and T1 then takes its strict successor
    ''' as in the sequence overload. If the reference does not exist, T2 is empty, the join yields
    ''' no rows and the method returns Nothing.
    ''' </summary>
    Public Function ReadNextItemSequence(ByVal startReference As Integer) As LogItemSequence Implements ILog.ReadNextItemSequence
        Try
            Using sqlCn As SqlConnection = _MyriadDatabase.GetNewDbConnection(False)
                Dim sqlString As String = "SELECT TOP 1 T1.Reference,T1.SequenceBase, T1.SequenceIndex " &
                                          " FROM [" & _TableName & "] AS T1, " &
                                              " (SELECT SequenceBase, SequenceIndex" &
                                                  " FROM [" & _TableName & "]" &
                                                  " WHERE Reference = @startReference)" &
                                              " AS T2 " &
                                          " WHERE ((T1.SequenceBase = T2.SequenceBase And T1.SequenceIndex > T2.SequenceIndex) Or T1.SequenceBase > T2.SequenceBase)" &
                                          " ORDER BY T1.SequenceBase, T1.SequenceIndex"

                Using sqlCmd As New SqlCommand(sqlString, sqlCn)
                    sqlCmd.Parameters.Add("@startReference", SqlDbType.Int).Value = startReference

                    Try
                        Using sqlReader = sqlCmd.ExecuteReaderRetry(5, 250)
                            If sqlReader.Read Then
                                Return LogItemSequence.GetFromSqlReader(sqlReader)

                            Else
                                Return Nothing
                            End If
                        End Using

                    Catch ex As Exception
                        Return Nothing
                    Finally
                        sqlCn.Close()
                    End Try

                End Using
            End Using

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Rows with a base of 0 or less are excluded, so the result is the earliest row in a real
    ''' hour. It returns Nothing for an empty log or on error.
    ''' </summary>
    Public Function ReadFirstSequence() As LogItemSequence Implements ILog.ReadFirstSequence
        Try
            Using sqlCn As SqlConnection = _MyriadDatabase.GetNewDbConnection(False)
                Dim sqlString As String = "SELECT TOP 1 Reference,SequenceBase, SequenceIndex " &
                                          " FROM [" & _TableName & "] " &
                                          " WHERE SequenceBase>0" &
                                          " ORDER BY SequenceBase, SequenceIndex"

                Using sqlCmd As New SqlCommand(sqlString, sqlCn)
                    Try
                        Using sqlReader = sqlCmd.ExecuteReaderRetry(5, 250)
                            If sqlReader.Read Then
                                Return LogItemSequence.GetFromSqlReader(sqlReader)

                            Else
                                Return Nothing
                            End If
                        End Using

                    Catch ex As Exception
                        Return Nothing
                    Finally
                        sqlCn.Close()
                    End Try

                End Using
            End Using

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

#Region " UpdateHourStartTimes "

    Private _IsBulkChangeActive As Boolean
    Private ReadOnly _UpdateHourStartTimesBackLog As New List(Of LogItemSequence)

    Public Event PreviewHourStartTimesUpdated As PreviewHourStartTimesUpdatedEventHandler
    Public Event HourStartTimesUpdated As HourStartTimesUpdatedEventHandler
#End Region '/UpdateHourStartTimes

#Region " WriteItemStatus Semaphores "

    ''' <summary>
    ''' With an initial count of 1, at most one caller can hold this semaphore at a time, so it
    ''' works as an async-capable lock.
    ''' </summary>
    Private _WritingItemStatusSemaphoreSlim As New Threading.SemaphoreSlim(1)

#End Region '/WriteItemStatus Semaphores

    ''' <summary>
    ''' Friend lets other types in this assembly acquire it. Like the other semaphores here, it
    ''' admits one holder at a time.
    ''' </summary>
    Friend ReadOnly AutoScheduleActiveSemaphore As New Threading.SemaphoreSlim(1)
    Private _AutoScheduleActive As Boolean
#Region " WriteAdReconciliationLock Semaphores "

    ''' <summary>
    ''' Readonly, so the same instance is shared by every caller for the lifetime of this log
    ''' object.
    ''' </summary>
    Private ReadOnly _WriteAdRecLockSemaphore As New Threading.SemaphoreSlim(1)

#End Region '/WriteAdReconciliationLock Semaphores

End Class
