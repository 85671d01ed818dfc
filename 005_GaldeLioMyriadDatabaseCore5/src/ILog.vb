' Defines the contract for a station's playout log: reading items by reference, sequence range,
' count or hour; stepping through item sequences; writing, flagging, copying, moving, deleting and
' restoring items; and recording actions in history. Callers are told of changes through the item
' and hour events, whose change kinds are the two enums. HourStartItem is a light copy of an
' hour-start log item that converts both ways with LogItem. BulkChangeManager pairs
' BeginBulkChange with FinishBulkChange around a Using block. The timing structures carry inputs
' into UpdateHourStartTimes and bring its Ret results back through the ByRef parameter.
Imports System.Threading
Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.MyriadMediaEngineCore5

Public Interface ILog

  Property StationInfo As StationInfo
  ReadOnly Property AttributesStationId As Integer
  Property StationSettings As StationSettings
  ReadOnly Property MyriadItemTypeDetailsDictionary As Common5.ObservableDictionary(Of MyriadItemTypes, MyriadItemTypeDetailsClass)


  Function ReadPreviousItem(ByVal reference As Integer, ByVal additionalInfo As LogItem.AdditionalInfoEnum) As LogItem
  Function ReadItem(ByVal reference As Integer, ByVal additionalInfo As LogItem.AdditionalInfoEnum) As LogItem

  ''' <summary>
  ''' The two ReadItems overloads differ only in how the range ends: at an end sequence here, or
  ''' after a count of items in the next overload.
  ''' </summary>
  Function ReadItems(startSequence As LogItemSequence, endSequence As LogItemSequence, additionalInfo As LogItem.AdditionalInfoEnum, additionalWhereSQL As String, silentMode As Boolean) As LogItems
  Function ReadItems(ByVal startSequence As LogItemSequence, ByVal numberItems As Integer, ByVal additionalInfo As LogItem.AdditionalInfoEnum, ByVal additionalWhereSQL As String, ByVal silentMode As Boolean) As LogItems
  ''' <summary>
  ''' The async range read returns its items inside a ReadItemsResult, whose EndOfLogReached flag is
  ''' not available from the synchronous overloads.
  ''' </summary>
  Function ReadItemsAsync(startSequence As LogItemSequence, endSequence As LogItemSequence, additionalInfo As LogItem.AdditionalInfoEnum, additionalWhereSQL As String) As Task(Of ObjectResult(Of ReadItemsResult))
  Function ReadNextItem(ByVal reference As Integer, ByVal additionalInfo As LogItem.AdditionalInfoEnum) As LogItem

  Function ReadHourStartItem(ByVal sequenceBase As Integer, ByVal silentMode As Boolean) As HourStartItem
  Function ReadHourStartItem(ByVal hourDateTime As Date, ByVal silentMode As Boolean) As HourStartItem
  ''' <summary>
  ''' Returns HourStartItem objects instead of full LogItems for every hour start between the two
  ''' UTC hours.
  ''' </summary>
  Function ReadHourStartItemsAsync(ByVal startHourUtc As Date, ByVal endHourUtc As Date, Byval ct As CancellationToken,
                                   ByVal silentMode As Boolean) As Task(Of List(Of HourStartItem))
  Function ReadDisplayItemsAsync(ByVal startSequence As LogItemSequence, ByVal endSequence As LogItemSequence, ByVal silentMode As Boolean) As Task(Of ReadItemsResult)

  Function ReadDisplayItemsForHoursAsync(startSequenceBase As Integer, endSequenceBase As Integer, populateMissingSequences As Boolean, silentMode As Boolean) As Task(Of LogItems)


  Function ReadItemSequence(ByVal reference As Integer) As LogItemSequence

  Function ReadFirstSequence() As LogItemSequence
  Function ReadNextItemSequence(ByVal startSequence As LogItemSequence) As LogItemSequence
  Function ReadNextItemSequence(ByVal startReference As Integer) As LogItemSequence
  Function ReadLastSequence() As LogItemSequence
  ''' <summary>
  ''' Two forms of the same offset lookup: one takes a whole sequence, the other takes its base and
  ''' index as separate integers.
  ''' </summary>
  Function ReadItemSequenceByOffset(ByVal sequence As LogItemSequence, ByVal offset As Integer, ByVal silentMode As Boolean) As LogItemSequence
  Function ReadItemSequenceByOffset(ByVal sequenceBase As Integer, ByVal sequenceIndex As Integer, ByVal offset As Integer, ByVal silentMode As Boolean) As LogItemSequence
  Function ReadNearestItemSequenceBaseByOffsetAsync(ByVal sequenceBase As LogItemSequence, ByVal maxOffset As Integer, ByVal maxHours As Integer) As Task(Of Integer)
  Function ReadFirstItemSequenceAfterTime(ByVal startTime As DateTime) As LogItemSequence
  Function WriteNewItem(ByVal logItem As LogItem, ByVal silentMode As Boolean) As Boolean
  Function WriteItem(ByVal item As LogItem, ByVal silentMode As Boolean) As Boolean
  Function SetItemFlags(ByVal logReference As Double, ByVal itemFlags As LogItemFlagsEnum, ByVal silentMode As Boolean) As Boolean

  Function SetItemChainTypeAsync(itemSequence As LogItemSequence, newChainType As LogItemChainTypeEnum, silentMode As Boolean) As Task(Of Boolean)

  Function AddHour(ByVal hourDateTime As Date, ByVal logItems As LogItems, ByVal updateTiming As Boolean,
                   ByVal actionLogNotes As String, ByVal addToHistory As Boolean, ByVal silentMode As Boolean) As Boolean
  Function ChangeHourMode(ByVal sequenceBase As Integer, ByVal newHourMode As DbCoreShared.QaeModeEnum, ByVal silentMode As Boolean) As Boolean
  'PROG REC CODE BEGIN
  Function SetAllItemsInHourChainTypeAsync(ByVal startSequence As LogItemSequence, ByVal newChainType As LogItemChainTypeEnum, ByVal silentMode As Boolean) As Task(Of Boolean)
  'PROG REC CODE END
  Function GetBulkChangeManager() As BulkChangeManager
  ''' <summary>
  ''' Begin and finish calls must be paired. BulkChangeManager makes each call once, from its
  ''' constructor and from Dispose.
  ''' </summary>
  Sub BeginBulkChange()
  Sub FinishBulkChange()

  ''' <summary>
  ''' params is ByRef because the structure is a value type. Without it, the Ret fields filled in by
  ''' the implementation would be lost to the caller.
  ''' </summary>
  Function UpdateHourStartTimes(ByRef params As UpdateStartTimesStructure, ByVal silentMode As Boolean) As Boolean
  ''' <summary>
  ''' allowEmptyHourCreation is passed through the insert, copy and move methods, so the caller
  ''' decides whether the log may gain an empty hour to make room.
  ''' </summary>
  Function GetInsertSequenceBefore(ByVal itemSequence As LogItemSequence, ByVal allowEmptyHourCreation As Boolean, ByVal silentMode As Boolean) As LogItemSequence
  Function GetSequenceBetween(ByVal prevItemSequence As LogItemSequence, ByVal postItemSequence As LogItemSequence) As LogItemSequence
  Function GetInsertSequenceAfter(ByVal itemSequence As LogItemSequence, ByVal allowEmptyHourCreation As Boolean, ByVal silentMode As Boolean) As LogItemSequence

  Function DeleteItemAsync(ByVal reference As Integer, ByVal softDelete As Boolean, ByVal deleteVoiceLinkMediaItem As Boolean, ByVal silentMode As Boolean) As Task(Of Boolean)
  Function RestoreItemAsync(ByVal reference As Integer, ByVal silentMode As Boolean) As Task(Of Boolean)
  Function CopyItem(ByVal sourceReference As Integer, ByVal copyToBeforeSequence As LogItemSequence, ByVal allowEmptyHourCreation As Boolean, ByVal silentMode As Boolean) As Boolean
  ''' <summary>
  ''' Returns the item's sequence after the move, because its old sequence no longer points to it.
  ''' </summary>
  Function MoveLogItem(ByVal itemSequence As LogItemSequence, ByVal moveToBeforeSequence As LogItemSequence, ByVal allowEmptyHourCreation As Boolean, ByVal silentMode As Boolean) As LogItemSequence

  Function GetNewLogItemFromMediaItem(mediaItem As MediaItem) As LogItem

  Event ItemChangedEvent(sender As ILog, reference As Integer, changeType As ItemChangeTypeEnum, newValue As Object)

  Event HoursChangedEvent(sender As ILog, startHourUtc As DateTime, endHourUtc As DateTime, changeType As HoursChangeTypeEnum)


  Function PopulateAutoHookLogItem(item As LogItem, silentMode As Boolean) As Boolean


  ''' <summary>
  ''' Log an action to the history with a description
  ''' </summary>
  ''' <param name="eventId">The event ID</param>
  ''' <param name="firstReference">code</param>
  ''' <param name="secondReference">name</param>
  ''' <param name="notes">Extra notes written to track the event</param>
  ''' <param name="success">Was it a success or failure?</param>
  Sub LogActionToHistory(ByVal eventId As SecurityLogging.ScheduledLogEventIdsEnum,
                                       firstReference As String,
                                       secondReference As String,
                                       notes As String,
                                       success As Directory5.EventItem.DirectoryEventStatusEnum)
  ''' <summary>
  ''' Log an action to the history with date/times and a description
  ''' </summary>
  ''' <param name="eventId">The event ID</param>
  ''' <param name="dateTime1Utc">Date/time 1 in UTC format</param>
  ''' <param name="dateTime2Utc">Date/time 2 in UTC format</param>
  ''' <param name="notes">Extra notes written to track the event</param>
  ''' <param name="success">Was it a success or failure?</param>
  Sub LogActionWithDatesToHistory(ByVal eventId As SecurityLogging.ScheduledLogEventIdsEnum,
                                  dateTime1Utc As DateTime,
                                  dateTime2Utc As DateTime,
                                  notes As String,
                                  success As Directory5.EventItem.DirectoryEventStatusEnum)

  ''' <summary>
  ''' This overload records both UTC date/times and the two reference strings in one history entry.
  ''' </summary>
  Sub LogActionWithDatesToHistory(ByVal eventId As SecurityLogging.ScheduledLogEventIdsEnum,
                                  dateTime1Utc As DateTime,
                                  dateTime2Utc As DateTime,
                                  firstReference As String,
                                  secondReference As String,
                                  notes As String,
                                  success As Directory5.EventItem.DirectoryEventStatusEnum)

  Sub WriteBillboardFileAsync(logItemsToSend As List(Of LogItem))

  'a lightweight structure for quickly reading hour start items
  Class HourStartItem
    Public Property SequenceBase As Integer
    ''' <summary>
    ''' Defaults to 0 and is never set by the LogItem constructor below. FillLogItem also does not
    ''' copy it back to a LogItem.
    ''' </summary>
    Public Property Reference As Integer = 0
    Public Property HourStartDateTimeUtc As DateTime
    Public Property ShowReference As String = ""
    Public Property ShowTitle As String = ""
    Public Property HourMode As DbCoreShared.QaeModeEnum
    Public Property HourFlags As LogItemFlagsEnum
    ''' <summary>
    ''' Holds one character per category number, counting from 1. Each character is a digit whose
    ''' bit &amp;H1 marks adverts shifted and bit &amp;H2 marks beds shifted, as read by
    ''' IsDeckShifted.
    ''' </summary>
    Public Property ShiftsString As String = ""

    Public Property CreatedDateTime As DateTime
    Public Property LastModifiedDateTime As DateTime
    ''' <summary>
    ''' Nullable, so it can stay Nothing when the source item's Information(2) cannot be converted
    ''' to Short.
    ''' </summary>
    Public Property SelectedAskedYear As Short?
    Public Sub New()
      'nothing to do
    End Sub

    ''' <summary>
    ''' A Nothing item gives an HourStartItem with only the default values, the same as the
    ''' parameterless constructor.
    ''' </summary>
    Public Sub New(fromLogItem As LogItem)
      If fromLogItem Is Nothing Then Exit Sub
      With fromLogItem
        SequenceBase = .SequenceBase
        HourStartDateTimeUtc = .ReferenceDateTimeUtc
        ShowTitle = .ItemTitle
        ShowReference = .ItemReference
        CreatedDateTime = .CreatedDateTime
        LastModifiedDateTime = .LastModifiedDateTime
        ' The shift flags are stored in the log item's InformationString(3), and FillLogItem
        ' writes them back to the same slot.
        _ShiftsString = .InformationString(3)
        ' A failed conversion is swallowed, so HourMode keeps its default enum value instead of
        ' stopping the copy.
        Try
          HourMode = CType(.Information(LogItem.InfoKeyEnum.QAELogMode), DbCoreShared.QaeModeEnum)
        Catch ex As Exception

        End Try
        ' Also swallowed: a missing or non-numeric year leaves SelectedAskedYear as Nothing.
        Try
          SelectedAskedYear = CShort(.Information(2))
        Catch ex As Exception

        End Try

        HourFlags = .ItemFlags

      End With

    End Sub

    ''' <summary>
    ''' Example: with ShiftsString "03", category 2 reads "3", so both Advert (bit 1) and
    ''' DirectToDatabaseBed (bit 2) return True. Category 1 reads "0" and returns False. Category 5
    ''' is past the end and returns False. Any other item type always returns False.
    ''' </summary>
    Public Function IsDeckShifted(itemType As MyriadItemTypes, categoryNumber As Integer) As Boolean
      If Not categoryNumber.IsInRange(1, 250) Then Return False
      If ShiftsString Is Nothing Then Return False
      If categoryNumber > ShiftsString.Length Then Return False
      ' Val of a space or another non-digit gives 0, so padding characters written by
      ' SetDeckShifted count as no shift.
      Dim shiftVal As Integer = Convert.ToInt32(Val(ShiftsString.Substring(categoryNumber - 1, 1)))

      Select Case itemType
        Case MyriadItemTypes.DirectToDatabaseBed
          Return (shiftVal And &H2) <> 0
        Case MyriadItemTypes.Advert
          Return (shiftVal And &H1) <> 0
        Case Else
      End Select
      Return False
    End Function

    ''' <summary>
    ''' Categories outside 1 to 250 are ignored without an error. Other item types pad the string
    ''' but change no digit.
    ''' </summary>
    Public Sub SetDeckShifted(itemType As MyriadItemTypes, categoryNumber As Integer)
      If categoryNumber.IsInRange(1, 250) Then
        If ShiftsString Is Nothing Then ShiftsString = ""
        ' Padding with spaces ensures the character at categoryNumber exists before Mid replaces
        ' it. Example: "" with category 3 becomes "   ".
        ShiftsString = ShiftsString.PadRight(categoryNumber, " "c)
        Dim shiftVal As Integer = Convert.ToInt32(Val(ShiftsString.Substring(categoryNumber - 1, 1)))
        Select Case itemType
          Case MyriadItemTypes.DirectToDatabaseBed
            ' The Mid statement replaces one character in place, and the ORed integer is turned
            ' into its digit text. Example: "   " with Advert on category 3 becomes "  1", and a
            ' later DirectToDatabaseBed call makes it "  3".
            Mid(ShiftsString, categoryNumber, 1) = shiftVal Or &H2
          Case MyriadItemTypes.Advert
            Mid(ShiftsString, categoryNumber, 1) = shiftVal Or &H1
          Case Else
        End Select
      End If
    End Sub


    ''' <summary>
    ''' This and the three properties below are true only when every bit of the named flag is set in
    ''' HourFlags.
    ''' </summary>
    Public ReadOnly Property IsEdited As Boolean
      Get
        Return (HourFlags And LogItemFlagsEnum.HourEdited) = LogItemFlagsEnum.HourEdited
      End Get
    End Property

    Public ReadOnly Property IsSegEdited As Boolean
      Get
        Return (HourFlags And LogItemFlagsEnum.HourSegEdited) = LogItemFlagsEnum.HourSegEdited
      End Get
    End Property

    Public ReadOnly Property Scheduled As Boolean
      Get
        Return (HourFlags And LogItemFlagsEnum.HourScheduled) = LogItemFlagsEnum.HourScheduled
      End Get
    End Property

    Public ReadOnly Property AdvertsMerged As Boolean
      Get
        Return (HourFlags And LogItemFlagsEnum.HourAdvertsMerged) = LogItemFlagsEnum.HourAdvertsMerged
      End Get
    End Property

    Public Overrides Function ToString() As String
      ' Shows the hour in local time, while the stored value stays in UTC.
      Return $"Hour start: {HourStartDateTimeUtc.ToLocalTime}, {ShowTitle}, {HourMode.ToString}"
    End Function

    ''' <summary>
    ''' Writes the hour-start fields into an existing LogItem as an auto-chained HourStart item at
    ''' index 0 of its sequence base, with status Good. Information(2) is only written when a year
    ''' is present, so otherwise the target keeps its old value. Always returns True.
    ''' </summary>
    Public Shared Function FillLogItem(hourStartItem As HourStartItem, logItem As LogItem) As Boolean
      With logItem
        .ItemType = MyriadItemTypes.HourStart
        .ChainType = LogItemChainTypeEnum.Auto
        .SequenceBase = hourStartItem.SequenceBase
        .SequenceIndex = 0
        .CreatedDateTime = hourStartItem.CreatedDateTime
        .LastModifiedDateTime = hourStartItem.LastModifiedDateTime
        .ReferenceDateTimeUtc = hourStartItem.HourStartDateTimeUtc
        .ItemTitle = hourStartItem.ShowTitle
        .ItemReference = hourStartItem.ShowReference
        .Information(LogItem.InfoKeyEnum.QAELogMode) = hourStartItem.HourMode
        .InformationString(3) = hourStartItem.ShiftsString
        If hourStartItem.SelectedAskedYear IsNot Nothing Then
          .Information(2) = hourStartItem.SelectedAskedYear.Value
        End If
        .ItemFlags = hourStartItem.HourFlags
        .ItemStatus = LogItemStatusEnum.Good
      End With
      Return True
    End Function

    ''' <summary>
    ''' A fresh LogItem filled by FillLogItem. Its reference is not set, because FillLogItem does
    ''' not copy Reference.
    ''' </summary>
    Public Function GetAsLogItem() As LogItem
      Dim logItem As New LogItem
      FillLogItem(Me, logItem)
      Return logItem
    End Function

  End Class

  ''' <summary>
  ''' Result of a range read. EndOfLogReached lets a caller tell a short read at the log's end apart
  ''' from a complete one.
  ''' </summary>
  Class ReadItemsResult
    Public Property LogItems As LogItems
    Public Property EndOfLogReached As Boolean

    Public Sub New()
      'nothing to do
    End Sub

    Public Sub New(items As LogItems)
      Me.LogItems = items
    End Sub
  End Class

  ''' <summary>
  ''' Bulk Change manager for logs
  ''' NB Remember to use with(dim x as new BulkChangeManager) otherwise it will immediately finish
  ''' </summary>
  Class BulkChangeManager
    Implements IDisposable

    ''' <summary>
    ''' A weak reference, so an undisposed manager does not keep the log alive. If the log has
    ''' already been collected, Dispose skips FinishBulkChange.
    ''' </summary>
    Private _ParentLog As WeakReference(Of ILog)

    ''' <summary>
    ''' Private so that every manager must be built with a log, which starts the bulk change.
    ''' </summary>
    Private Sub New()

    End Sub

    ''' <summary>
    ''' BeginBulkChange runs as soon as the manager is built, so a Using block marks the span of the
    ''' bulk change.
    ''' </summary>
    Public Sub New(parentLog As ILog)
      _ParentLog = New WeakReference(Of ILog)(parentLog)
      parentLog.BeginBulkChange()
    End Sub

    ''' <summary>
    ''' FinishBulkChange runs at most once: disposedValue and the cleared reference stop repeat
    ''' calls. A call with disposing False only marks the object disposed.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
      If Not disposedValue Then
        If disposing Then
          If _ParentLog IsNot Nothing Then
            Dim parentLog As ILog = Nothing
            If _ParentLog.TryGetTarget(parentLog) Then
              If parentLog IsNot Nothing Then
                parentLog.FinishBulkChange()
              End If
            End If
            _ParentLog = Nothing
          End If
        End If
      End If
      disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
      Dispose(True)
    End Sub


    Private disposedValue As Boolean
  End Class

  ''' <summary>
  ''' The alias members share the numbers of the original members, so either name matches the same
  ''' raised value. Values 19 to 24 exist only under the alias names.
  ''' </summary>
  Enum ItemChangeTypeEnum
    ChainType = 1
    Deleted = 2
    SoftDeleted = 3
    Restored = 4
    Moved = 5
    Copied = 6
    WriteNew = 7
    WriteExisting = 8
    PlayingStateChanged = 9
    StartTimeUpdated = 10
    SplitBreakLengthUpdated = 11
    SplitGroupLengthUpdated = 12
    BulkChangeFinished = 13
    PlayedStateChanged = 14
    LengthUpdated = 15
    FailureCodeChanged = 16
    MediaItemUpdated = 17
    UnSchedulingItem = 18

    ' The names the playout's code (007) gives these values, and the values only it uses.
    ItemAdded = WriteNew
    ItemDeleted = Deleted
    PlayingState = PlayingStateChanged
    PlayedDetails = PlayedStateChanged
    EstimatedStartDateTimeUtc = StartTimeUpdated
    ActualLength = LengthUpdated
    FailureCode = FailureCodeChanged
    ItemContentChanged = MediaItemUpdated
    ItemBreakEffectiveLength = SplitBreakLengthUpdated
    ItemGroupEffectiveLength = SplitGroupLengthUpdated
    ItemTxChanged = 19
    QaeDetailsUpdated = 20
    SequenceDeleted = 21
    SequenceStateChanged = 22
    ValidationErrorsCleared = 23
    ValidationErrorsFound = 24
  End Enum

  ''' <summary>
  ''' Deleted and HoursRemoved both equal HourDeleted, so the three names cannot be told apart in a
  ''' handler. Values 8 to 16 have no earlier name.
  ''' </summary>
  Enum HoursChangeTypeEnum
    HourAdded = 1
    HourDeleted = 2
    AdvertsMerged = 3
    AdvertsRemoved = 4
    AllChainType = 5
    PlayMarkers = 6
    HoursScheduled = 7
    ' The names the playout's code (007) gives these values, and the values only it uses.
    HoursAdded = HourAdded
    Deleted = HourDeleted
    HoursRemoved = HourDeleted
    HoursEdited = 8
    HoursMoved = 9
    HoursReplaced = 10
    Hidden = 11
    Unhidden = 12
    Inserted_Blank = 13
    Inserted_Copied = 14
    JoinHour = 15
    Transferred = 16
  End Enum

  ''' <summary>
  ''' The plain fields are inputs to UpdateHourStartTimes. The Ret-prefixed fields are its outputs,
  ''' read by the caller after the ByRef call returns.
  ''' </summary>
  Structure UpdateStartTimesStructure
    Public StartSequenceBase As Integer
    Public StartSequenceIndex As Integer
    Public BaseStartDateTimeUtc As DateTime
    Public UseAutoFadeInfo As Boolean
    Public RecalculateEntireHourDuration As Boolean
    Public CalledByQae As Boolean
    Public SplitTimingUpdateNeeded As Boolean
    Public WriteTimingChanges As Boolean
    Public LogItemTimings As List(Of LogItemTiming)
    Public RetDurationUntilNextHourStart As TimeSpan
    Public RetTotalItemDurationUntilNextTime As TimeSpan
    Public RetTotalItemDurationUntilNextStop As TimeSpan
    Public RetNextTimeItemType As QaeState.NextTimeItemTypeEnum
    Public RetNextTimeEventSequence As LogItemSequence
    Public RetNextTimeEarlyDuration As TimeSpan
    Public RetNextTimeEventDateTimeUtc As DateTime
    ''' <summary>
    ''' Holds the values for writing timing changes, used together with the WriteTimingChanges flag
    ''' above.
    ''' </summary>
    Public WriteTimingParams As WriteLogItemTimingChangesStruct
    Public RetChangesMade As Boolean
  End Structure

  ''' <summary>
  ''' The item timings to write, plus the hour start they belong to. OverallHourDuration is tied to
  ''' the WriteOverallHourDuration flag.
  ''' </summary>
  Structure WriteLogItemTimingChangesStruct
    Public Items As List(Of LogItemTiming)
    Public HourBaseStartDateTime As DateTime
    Public WriteOverallHourDuration As Boolean
    Public HourStartSequence As LogItemSequence
    Public OverallHourDuration As TimeSpan
  End Structure
End Interface
