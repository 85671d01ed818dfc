' Represents the start of an hour in the playout log. Cueing removes play markers from the log the
' first time, if this engine holds on-air control, and cues any secondary item. Playing records
' the hour's show details on the parent engine, requests a mode change, and sends current-hour
' info over enabled network links. It then asks for the next item to be cued and schedules this
' item's completion.
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5

<Runtime.Serialization.DataContract()>
Public Class QaeHourStartItem
    Inherits QaeBaseItem

    Public Sub New(logItem As LogItem, qae As QnxtAudioEngine)
        MyBase.New(QaeItemTypeEnum.HourStartItem, logItem, qae)
        ' Hour-start items cannot be paused and have no chain type; the pausable field is
        ' ReadOnly, so it can only be set here.
        _IsPausable = False
        HasChainType = False
    End Sub


    Protected Overrides Sub DoCloseWork(closeLevel As MediaListPlayer.CloseItemLevelEnum)
        If SecondaryQaeItem IsNot Nothing Then
            SecondaryQaeItem.Close(closeLevel)
        End If
    End Sub

    Protected Friend Overrides Sub DoCompletedWork()
        'nothing to do
    End Sub

    Protected Overrides Function DoCueWork(level As CueLevelEnum) As CueResultEnum
        With _ParentQae
            ' CueLevel is checked before it is updated below, so the markers are removed only on
            ' the first cue from NotCued.
            If CueLevel = CueLevelEnum.NotCued AndAlso
               .OnAirControl IsNot Nothing AndAlso
               .OnAirControl.IsController Then
                ' we have the OAC.  Remove any PlayMarker items.
                ___BRDebug.Append("Have On-Air Control so Removing Play Markers", DebugMode.Normal, DebugIndent.None)
                If .FullLog IsNot Nothing Then
                    ' Play markers are removed from this hour's sequence base, starting at the
                    ' hour-start index.
                    .FullLog.RemoveItemsPlayMarkers(_LogItem.SequenceBase, MyriadLog.HourStartIndex(), .SilentMode)
                End If
            End If

            If SecondaryQaeItem IsNot Nothing Then
                SecondaryQaeItem.Cue(level)
            End If
        End With

        CueLevel = level
        ' Any requested level short of FullyCued is reported as PartCued; for example, a partial
        ' cue returns PartCued and a full cue returns Success.
        If CueLevel <> CueLevelEnum.FullyCued Then
            Return CueResultEnum.PartCued
        End If
        Return CueResultEnum.Success
    End Function


    Protected Overrides Function DoPlaySelfWork() As CueResultEnum
        ' Without a log item there is no mode or hour data to read, so play fails outright.
        If LogItem Is Nothing Then
            Return CueResultEnum.FatallyFailed
        End If
        StartDateTimeUtc = DateTime.UtcNow
        HasStarted = QaeItemHasStartedEnum.FullyStarted
        With _ParentQae
            If .MyriadNetworkConnection IsNot Nothing Then
                ___BRDebug.Append("Marking SplitLengthsNeeded", DebugMode.Normal, DebugIndent.None)
                .SplitLengthsRequest.LengthsNeeded = SplitLengthsRequestStructure.LengthsNeededEnum.Needed
            End If

            ' Information(1) holds the new mode as an integer; a value that is not numeric makes
            ' CInt throw.
            Dim newMode As DbCoreShared.QaeModeEnum = CType(CInt(_LogItem.Information(1)), DbCoreShared.QaeModeEnum)
            Dim params As IQae.ChangeModeParams

            .QaeState.CurrentHourDateTimeUtc = _LogItem.SequenceBaseDateTimeUtc
            .QaeState.CurrentHourShowReference = If(_LogItem.ItemReference, "")
            ' In VB, > "" is false for both Nothing and empty, so the title falls back from
            ' ItemTitle to ItemReference, and then to the stored reference.
            Dim showTitle As String = If(_LogItem.ItemTitle > "", _LogItem.ItemTitle, _LogItem.ItemReference)
            If showTitle Is Nothing Then
                showTitle = ""
            End If
            If showTitle = "" Then
                showTitle = If(.QaeState.CurrentHourShowReference, "")
            End If
            .QaeState.CurrentHourShowTitle = showTitle

            params = New IQae.ChangeModeParams
            params.StartSequence = _LogItem.ItemSequence
            params.NewMode = newMode
            params.Reason = IQae.ChangeModeReasonEnum.StartOfHour
            params.PromptStartAfterCurrent = False
            params.SilentMode = _ParentQae.SilentMode
            params.ActualHourStartItem = New ILog.HourStartItem(_LogItem)
            ' The hour state is set above before the mode change is requested; the call is not
            ' awaited.
            .ChangeModeAsync(params)

            ' Shared hour info is updated once if either link is enabled, and then every link that
            ' exists sends it.
            If (.OcpConnection IsNot Nothing AndAlso .OcpConnection.Settings IsNot Nothing AndAlso .OcpConnection.Settings.IsEnabled) Or
               (.MyriadNetworkConnection IsNot Nothing AndAlso .MyriadNetworkConnection.Settings IsNot Nothing AndAlso .MyriadNetworkConnection.Settings.IsEnabled) Then
                MyriadNetConnectionBase.UpdatedCurrentHourInfo(_ParentQae)
                If .OcpConnection IsNot Nothing Then .OcpConnection.SendCurrentHourInfo()
                If .MyriadNetworkConnection IsNot Nothing Then .MyriadNetworkConnection.SendCurrentHourInfo()
            End If
        End With
        CueNextItemNeeded(CueNextItemNeededReasonEnum.ImmediateCueOnItemPlay)
        SetItemCompletedDelay()
        Return CueResultEnum.Success
    End Function

    Protected Overrides Function HandleSecondaryDone() As Boolean
        ' If the secondary was not meant to play first, this item has already played; otherwise it
        ' plays now and reports success only on a Success result.
        If SecondaryPlayFirst = False Then
            Return True
        End If

        If DoPlaySelfWork() = CueResultEnum.Success Then
            Return True
        End If

        Return False
    End Function

#Region "Properties and Classes"

    Private ReadOnly _IsPausable As Boolean

    Public Overrides ReadOnly Property IsPausable As Boolean
        Get
            Return _IsPausable
        End Get
    End Property

    Private _HasChainType As Boolean

    Public Overrides Property HasChainType As Boolean
        Get
            Return _HasChainType
        End Get
        Set(value As Boolean)
            _HasChainType = value
        End Set
    End Property


#End Region

End Class
