Option Explicit On
Option Strict On
Imports System.ComponentModel
Imports GaldeLio.Common5
Imports GaldeLio.MyriadCore5


Namespace Hardware
    Public MustInherit Class OtherDeviceBase
        Implements INotifyPropertyChanged

#Region "Events"
        ''' <summary>
        ''' Let the MainWindow know something has happened.
        ''' </summary>
        ''' <remarks></remarks>
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

        Public Event ItemEvent(ByVal sender As OtherDeviceBase, ByVal assignment As LineAssignmentBase, ByVal isOn As Boolean, ByVal sourceReference As String)

#End Region

#Region "Shared Events"

#End Region

#Region "Friend Events"

#End Region

#Region "Constructor"

#End Region

#Region "Destructor"

#End Region

#Region "Private Fields"

#End Region

#Region "Class Properties"
        ''' <summary>
        ''' Only the list reference is read-only. Callers can still add or remove items directly,
        ''' which skips the checks in AddStatusDisplayLine.
        ''' </summary>
        Public ReadOnly StatusDisplayLines As New List(Of StatusDisplayLine)


#End Region

#Region "Class Property Events"

#End Region

#Region "Public Methods"

#Region "Status Display Lines"
        ''' <summary>
        ''' Can be called by other functions to allow the device to visually display its status.
        ''' When used for a single line, set State and the device will show the device line in the correct state.
        ''' When used to display a number, use SetDisplayNumber which will activate only the requested lines.
        ''' </summary>
        ''' <remarks></remarks>
        Protected MustOverride Sub SetStatusDisplayLine(ByVal line As StatusDisplayLine, ByVal newState As HardwareLineStateEnum, ByVal pulseDuration As TimeSpan, ByVal reason As String)


        Public Sub AddStatusDisplayLine(ByVal statusLine As StatusDisplayLine)
            ' A null line, or a line with no Assignment, is ignored. Contains uses reference
            ' equality because StatusDisplayLine does not override Equals, so only the same
            ' instance counts as a duplicate.
            If statusLine?.Assignment IsNot Nothing AndAlso Not StatusDisplayLines.Contains(statusLine) Then
                StatusDisplayLines.Add(statusLine)
            End If
        End Sub

        Public Sub AddStatusDisplayLine(ByVal statusLine As StatusDisplayLine, ByVal initialState As HardwareLineStateEnum)
            'Forward to the overload so that any future changes will be automatically included here.
            Me.AddStatusDisplayLine(statusLine)
            ' The initial state is applied whether or not the line was added above, so overrides
            ' can receive a line that is not in StatusDisplayLines.
            SetStatusDisplayLine(statusLine, initialState, TimeSpan.Zero, "InitialSetup")
        End Sub

        Public Sub RemoveStatusDisplayLine(ByVal statusLine As StatusDisplayLine)
            ' Removing a line that is not in the list does nothing.
            StatusDisplayLines.Remove(statusLine)
        End Sub

        ''' <summary>
        ''' Maintains one line of status display information.
        ''' </summary>
        ''' <remarks></remarks>
        Public Class StatusDisplayLine
            Public Assignment As LineAssignmentBase
            Public DeviceLine As OtherDeviceLineBase
            Public DisplayReference As Integer 'Used however the device wants to (Eg: GPIO can track the state of multiple loads in 1 assignment)

            ''' <summary>
            ''' The line holds its device weakly, so it does not keep the device alive.
            ''' </summary>
            Private _ParentDeviceReference As WeakReference(Of OtherDeviceBase)

            Public Sub New(ByVal parentDevice As OtherDeviceBase, ByVal assignment As LineAssignmentBase, ByVal deviceLine As OtherDeviceLineBase)
                Me.New(parentDevice, assignment, deviceLine, 0)
            End Sub
            Public Sub New(ByVal parentDevice As OtherDeviceBase, ByVal assignment As LineAssignmentBase, ByVal deviceLine As OtherDeviceLineBase, ByVal displayReference As Integer)
                _ParentDeviceReference = New WeakReference(Of OtherDeviceBase)(parentDevice)
                Me.Assignment = assignment
                Me.DeviceLine = deviceLine
                Me.DisplayReference = displayReference
            End Sub

            Public Sub SetState(ByVal newState As HardwareLineStateEnum, ByVal pulseDuration As TimeSpan, ByVal reason As String)
                Dim parentDevice As OtherDeviceBase = Nothing
                ' If the device has already been collected, the state change is dropped and
                ' nothing is reported.
                If _ParentDeviceReference IsNot Nothing AndAlso _ParentDeviceReference.TryGetTarget(parentDevice) = True Then
                    parentDevice.SetStatusDisplayLine(Me, newState, pulseDuration, reason)
                End If
            End Sub

            Public Overrides Function ToString() As String
                ' Both Assignment and DeviceLine must be set, or this throws.
                Return String.Format("{0}:{1}", Assignment.ToString, DeviceLine.ToString)
            End Function
        End Class
#End Region

        Protected Sub TriggerItemEvent(ByVal assignment As LineAssignmentBase, ByVal isOn As Boolean, ByVal sourceReference As String)
            ' If no handler is attached, nothing happens.
            RaiseEvent ItemEvent(Me, assignment, isOn, sourceReference)
        End Sub


#End Region

#Region "Public Shared Methods"

#End Region

#Region "Friend Methods"

#End Region

#Region "Private Methods"

#End Region

    End Class
End Namespace
