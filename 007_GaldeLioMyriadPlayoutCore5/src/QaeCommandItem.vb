Option Explicit On

Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5

<Runtime.Serialization.DataContract()> Public Class QaeCommandItem
    Inherits QaeBaseItem

    Private WithEvents _CommandExecutioner As Commands.ExecutionerBase

    Public Sub New(logItem As LogItem, qae As QnxtAudioEngine)
        MyBase.New(QaeItemTypeEnum.CommandItem, logItem, qae)

        _IsPausable = False
        HasDuration = False
    End Sub

    Protected Friend Overrides Sub DoCompletedWork()
        ' Nothing to do
    End Sub

    ''' <summary>
    ''' Only the Completed status finishes the item; every other status change is ignored.
    ''' </summary>
    Private Sub _CommandExecutioner_StatusChanged(sender As Commands.ExecutionerBase, e As Commands.ExecutionerBase.StatusEventArgs) Handles _CommandExecutioner.StatusChanged
        If e.Status = Commands.ExecutionerBase.StatusEnum.Completed Then
            SetItemCompleted()
        End If
    End Sub

    Protected Overrides Function DoCueWork(level As CueLevelEnum) As CueResultEnum
        Dim pConnector = _ParentQae

        Select Case _LogItem.ItemType

            Case MyriadItemTypes.Command
                If (pConnector.CommandProcessor Is Nothing) Then
                    Return CueResultEnum.FatallyFailed
                ElseIf _LogItem.MediaId = 0 Then
                    Return CueResultEnum.FatallyFailed
                ElseIf _LogItem.MediaItem Is Nothing Then
                    ' The media item is loaded on first cue only; a MediaId of 0 has already
                    ' failed, so no lookup is made for it.
                    _LogItem.MediaItem = pConnector.MyriadDatabase.MediaBasic.ReadItem(_LogItem.MediaId, MyriadMediaEngineCore5.MediaItem.AdditionalInfoEnum.None, True, True)
                End If
                If _LogItem.MediaItem Is Nothing Then
                    Return CueResultEnum.FatallyFailed
                ElseIf String.IsNullOrWhiteSpace(_LogItem.MediaItem.CommandText) Then
                    Return CueResultEnum.FatallyFailed
                End If

            Case MyriadItemTypes.Event
                If (pConnector.HardwareManager Is Nothing) Then
                    Return CueResultEnum.FatallyFailed
                End If

            Case MyriadItemTypes.SocialNetwork, MyriadItemTypes.BuzzerLed
                ' Either connection is enough to send; the item fails only when both are missing.
                If pConnector.MyriadNetworkConnection Is Nothing AndAlso pConnector.OcpConnection Is Nothing Then
                    Return CueResultEnum.FatallyFailed
                End If

        End Select

        ' If we have a secondary item, get it ready too
        If Not SecondaryQaeItem Is Nothing Then
            SecondaryQaeItem.Cue(level)
        End If

        ' Nothing to do
        CueLevel = level

        ' Once the checks pass, a level short of FullyCued reports PartCued.
        Return If(CueLevel = CueLevelEnum.FullyCued, CueResultEnum.Success, CueResultEnum.PartCued)

    End Function

    Protected Overrides Function DoPlaySelfWork() As CueResultEnum

        ___BRDebug.EnterMethod(ToString)

        If LogItem Is Nothing Then
            ___BRDebug.ExitMethod("failed - no LogItem")
            Return CueResultEnum.FatallyFailed
        End If

        Dim rv As Boolean = False

        Dim currentItem As LogItem = _LogItem
        Select Case currentItem.ItemType

            Case MyriadItemTypes.Command
                ' With no MediaItem the null-conditional yields Nothing, so this falls to the
                ' failure branch, which still completes the item.
                If _ParentQae.CommandProcessor IsNot Nothing AndAlso currentItem.MediaItem?.CommandText IsNot Nothing Then
                    Dim ce As Commands.ExecutionerBase =
                        _ParentQae.CommandProcessor.PerformMediaItemCommand(currentItem.MediaItem, Commands.ProcessorBase.CommandSourceEnum.QAE, currentItem.Reference)
                    ' Hooked (WithEvents) before Status is read, so a command that finishes in
                    ' between still completes the item from its StatusChanged handler.
                    _CommandExecutioner = ce
                    If ce Is Nothing Then
                        ' Failed, and logged already
                    ElseIf ce.Status = Commands.ExecutionerBase.StatusEnum.Completed Then
                        ' Done - so check result...
                        rv = (ce.Result.Result = Commands.PerformResult.ResultEnum.Success)
                        ' The next item is cued at once whether or not the command has finished.
                        CueNextItemNeeded(CueNextItemNeededReasonEnum.ImmediateCueOnItemPlay)
                        SetItemCompletedDelay()
                    Else
                        rv = True
                        ' A command still running completes the item later from its handler.
                        CueNextItemNeeded(CueNextItemNeededReasonEnum.ImmediateCueOnItemPlay)
                    End If
                Else
                    rv = False
                    CueNextItemNeeded(CueNextItemNeededReasonEnum.ImmediateCueOnItemPlay)
                    SetItemCompletedDelay()
                End If

            Case MyriadItemTypes.Event
                ' Event - note, we dont check the current state here, because possibly the hardware is hung
                ' in the opposite state (i.e. it missed a start command, so is in STOP state when we expect it
                ' to already be STARTED. So, we just issue the correct command to the associated line.
                If _ParentQae.HardwareManager IsNot Nothing Then
                    ' Information(1) packs two parts of the line address as a two-digit split, so
                    ' 1203 becomes (12, 3) and 7 becomes (0, 7).
                    Dim link As New Hardware.HardwareManagerBase.LineAddress(currentItem.Information(1) \ 100, currentItem.Information(1) Mod 100)
                    ' The line is held for one second; G17 keeps every significant digit of the
                    ' reference in the source tag.
                    rv = _ParentQae.HardwareManager.SetHardwareLine(link, CInt(currentItem.Information(2)), TimeSpan.FromSeconds(1), "QAE:" & currentItem.Reference.ToString("G17"))
                End If

                CueNextItemNeeded(CueNextItemNeededReasonEnum.ImmediateCueOnItemPlay)
                SetItemCompletedDelay()

            Case MyriadItemTypes.SocialNetwork, MyriadItemTypes.BuzzerLed
                rv = _ParentQae.SendSocialMessage(currentItem.ItemReference, currentItem.InformationString(1))
                CueNextItemNeeded(CueNextItemNeededReasonEnum.ImmediateCueOnItemPlay)
                SetItemCompletedDelay()

            ' Unknown item types do nothing but still complete, and report Failed because rv stays
            ' False.
            Case Else
                CueNextItemNeeded(CueNextItemNeededReasonEnum.ImmediateCueOnItemPlay)
                SetItemCompletedDelay()

        End Select

        ___BRDebug.ExitMethod("Success:" & rv)

        Return If(rv, CueResultEnum.Success, CueResultEnum.Failed)

    End Function

    Protected Overrides Function HandleSecondaryDone() As Boolean
        ' We have a choice - here we can either begin playing our item at the start of the
        ' secondary only, or we can also wait for the end of the secondary, so we can better
        ' control hitting the outcue.

        If Not SecondaryPlayFirst Then
            Return True
        ElseIf DoPlaySelfWork() = CueResultEnum.Success Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Overrides ReadOnly Property IsPausable As Boolean
        Get
            Return _IsPausable
        End Get
    End Property

    Protected Overrides Sub DoCloseWork(closeLevel As MediaListPlayer.CloseItemLevelEnum)
    End Sub

    Public Overrides Property HasDuration As Boolean
End Class
