' Defines an abstract base for split players reached over a remote connection, plus event-argument
' classes that describe cue, play and dump actions on a split group or a break.
' RemoteSplitPlayerBase builds on SplitPlayerBase with two fixed True flags and tracks a remote
' status that notifies listeners only on change. The action classes share StationId, ActionType
' and Reference through one base, and each subclass adds its own target to the ToString text.
Imports GaldeLio.Common5
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadCore5.Connections
Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.StationSettings
Imports GaldeLio.MyriadMediaEngineCore5.Splits

Namespace Splits

    Public MustInherit Class RemoteSplitPlayerBase
        Inherits SplitPlayerBase

        Public Property RemoteConnectionId As String

        Public MustOverride Function SendCurrentAndNextLogItemsAsync() As Task
        Public MustOverride Function SendCurrentShowInfoAsync() As Task

        Public Event RemoteStatusUpdated(sender As RemoteSplitPlayerBase, newStatus As SplitStatus)

        Private _RemoteStatus As SplitStatus
        Public Property RemoteStatus As SplitStatus
            Get
                Return _RemoteStatus
            End Get
            Set(value As SplitStatus)
                ' Until a status is first stored, any assignment, even Nothing, raises both
                ' notifications; after that only a value that Equals reports as different does, so
                ' repeating the same status is silent.
                If _RemoteStatus Is Nothing OrElse Not _RemoteStatus.Equals(value) Then
                    _RemoteStatus = value
                    ' The typed event fires before the generic property-change notification, so
                    ' its handlers run first.
                    RaiseEvent RemoteStatusUpdated(Me, value)
                    NotifyPropertyChanged(NameOf(RemoteStatus))
                End If
            End Set
        End Property

        Public Sub New(database As MyriadDatabase, stationId As Integer, settings As SplitSettingsClass)
            MyBase.New(database, stationId, settings, True, True)
        End Sub

        Public MustOverride Function GetNumberSplits() As Task(Of BooleanResult)
    End Class

    Public MustInherit Class SplitActionEventArgsBase
        Inherits EventArgs

        Public StationId As Integer
        Public ActionType As ActionTypeEnum
        Public Reference As Integer

        Public Enum ActionTypeEnum
            Cue
            Play
            Dump
            DumpAll
        End Enum

        ''' <summary>
        ''' Leaves every field at its default: StationId and Reference are 0, and ActionType is Cue,
        ''' the first enum member.
        ''' </summary>
        Public Sub New()

        End Sub

        Protected Sub New(stationId As Integer, actionType As ActionTypeEnum, reference As Integer)
            Me.StationId = stationId
            Me.ActionType = actionType
            Me.Reference = reference
        End Sub

        Public Overrides Function ToString() As String
            Return $"StationId:{StationId}, Action: {ActionType.ToString}, Reference: {Reference}"
        End Function

    End Class

    Public Class SplitGroupActionEventArgs
        Inherits SplitActionEventArgsBase
        Public GroupId As Integer

        Public Sub New()

        End Sub

        Public Sub New(stationId As Integer, actionType As ActionTypeEnum, groupId As Integer, reference As Integer)
            MyBase.New(stationId, actionType, reference)
            Me.GroupId = groupId
        End Sub

        Public Overrides Function ToString() As String
            Return String.Format("{0}, GroupId:{1} ", MyBase.ToString, GroupId)
        End Function
    End Class

    Public Class SplitBreakActionEventArgs
        Inherits SplitActionEventArgsBase
        Public BreakDateUtc As Date

        Public Sub New()

        End Sub

        Public Sub New(stationId As Integer, actionType As ActionTypeEnum, breakDateUtc As Date, reference As Integer)
            ' Nothing becomes 0 for the Integer reference, and the real reference is assigned just
            ' below, so the end state matches passing it straight to the base.
            MyBase.New(stationId, actionType, Nothing)
            Me.BreakDateUtc = breakDateUtc
            Me.Reference = reference
        End Sub

        Public Overrides Function ToString() As String
            ' The base text already contains the reference, so it appears twice, e.g.
            ' "StationId:3, Action: Play, Reference: 7, BreakDateUtc:…, Reference:7 ".
            Return String.Format("{0}, BreakDateUtc:{1}, Reference:{2} ", MyBase.ToString, BreakDateUtc, Reference)
        End Function
    End Class


End Namespace
