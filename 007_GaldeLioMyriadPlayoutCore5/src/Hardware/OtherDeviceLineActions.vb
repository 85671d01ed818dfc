Option Explicit On
Option Strict On
Imports GaldeLio.Common5
Imports GaldeLio.MyriadCore5

Namespace Hardware
    Public Class OtherDeviceLineActions

        '+++Action Delays

        'All this is to allow a delay trigger action without tieing up a thread of the action or the timer management

        '  Need to use a different type of delay (not a cue item)
        '   as the standard cue item delay tracks cue position
        '   and this cannot easily be retrieved. Also it does not need
        '	to be as accurate as the cue delay
        Public UseDelayedAction As Boolean  'Does Cart/Bit/etc use a DelayedTriggerAction? ShortCutKey, MMDevice, etc.

        Public PressActionAssignment As LineAssignmentBase
        Public PressActionIsActive As Boolean

        ''' <summary>
        ''' Each delayed trigger needs its own source, because CancelDelayTrigger always clears this
        ''' field.
        ''' </summary>
        Public DelayTriggerCts As Threading.CancellationTokenSource
        '+++End Action Delays


        'We have a press/release capability for some action types.
        ' For instance, CFC Commands or DDD Shortcube Gestures
        Public ReleaseActionAssignment As LineAssignmentBase
        ''' <summary>
        ''' Release actions start active and press actions start inactive.
        ''' </summary>
        Public ReleaseActionIsActive As Boolean = True

        Public Sub CancelDelayTrigger()
            Try
                If DelayTriggerCts IsNot Nothing Then
                    ' Checking IsCancellationRequested first means the token is cancelled only
                    ' once. Any exception from Cancel, such as a registered callback throwing or
                    ' the source being disposed, is swallowed.
                    If Not DelayTriggerCts.IsCancellationRequested Then DelayTriggerCts.Cancel()
                End If
            Catch ex As Exception
                'Nothing
            Finally
                DelayTriggerCts = Nothing
            End Try
        End Sub

        Public Sub New(ByVal pressAction As LineAssignmentBase)
            PressActionAssignment = pressAction
        End Sub
        ''' <summary>
        ''' The other constructors leave UseDelayedAction False.
        ''' </summary>
        Public Sub New(ByVal pressAction As LineAssignmentBase, ByVal useDelayedAction As Boolean)
            Me.PressActionAssignment = pressAction
            Me.UseDelayedAction = useDelayedAction
        End Sub
        Public Sub New(ByVal pressAction As LineAssignmentBase, ByVal releaseAction As LineAssignmentBase)
            PressActionAssignment = pressAction
            ReleaseActionAssignment = releaseAction
        End Sub
    End Class


    ''' <summary>
    ''' There are no device related properties/events etc. to contain here
    ''' </summary>
    ''' <remarks></remarks>
    Public MustInherit Class OtherDeviceLineBase
        Public MustOverride Function GetState(ByVal displayReference As Integer) As HardwareLineStateEnum
        Public MustOverride Overrides Function ToString() As String
    End Class
End Namespace
