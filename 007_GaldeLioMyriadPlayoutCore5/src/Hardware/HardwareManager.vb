Imports GaldeLio.HardwareServiceCore5

Namespace Hardware

''' <summary>
''' Drives the hardware lines: holds the devices of the hardware servers and what each line is
''' assigned to, saves and loads them as XML, connects to the servers, sets lines and reports the
''' lines' changes (LineEvent) for the assignments.
''' </summary>
Public Class HardwareManager
    Inherits HardwareManagerBase

#Region "Assignment types"

    ''' <summary>
    ''' A new, default action for the assignment type, or Nothing for a type no action class holds
    ''' </summary>
    Public Shared Function GetHardwareActionClass(assignmentType As LineAssignmentTypeEnum) As LineAssignmentBase
        Select Case assignmentType
            Case LineAssignmentTypeEnum.FavouriteControl
                Return New FavouriteControl
            Case LineAssignmentTypeEnum.FavouriteStatus
                Return New FavouriteStatus(FavouriteStatus.DisplayEnum.HasItem, 1)
            Case LineAssignmentTypeEnum.LogControl
                Return New LogControl
            Case LineAssignmentTypeEnum.LayoutControl
                Return New LayoutControl
            Case LineAssignmentTypeEnum.MediaItemControl
                Return New MediaItemControl
            Case LineAssignmentTypeEnum.CommandProcessorControl
                Return New CommandProcessorControl
            Case LineAssignmentTypeEnum.MyriadNetworkControl
                Return New MyriadNetworkControl
            Case LineAssignmentTypeEnum.AccessibilityControl
                Return New AccessibilityControl
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' The kind of line an assignment needs: a control needs an input line, a status display an
    ''' output line
    ''' </summary>
    Public Shared Function GetAssignmentTypeRequiresLineType(assignmentType As LineAssignmentTypeEnum) As HardwareLineTypeEnum
        Select Case assignmentType
            Case LineAssignmentTypeEnum.NotAssigned
                Return HardwareLineTypeEnum.None
            Case LineAssignmentTypeEnum.PlayerStatus, LineAssignmentTypeEnum.OACStatus, LineAssignmentTypeEnum.RecorderStatus,
                 LineAssignmentTypeEnum.QaeStatus, LineAssignmentTypeEnum.MediaEditorStatus, LineAssignmentTypeEnum.SegEditorStatus,
                 LineAssignmentTypeEnum.FavouriteStatus, LineAssignmentTypeEnum.MixerInterfaceStatus, LineAssignmentTypeEnum.OCPStatus,
                 LineAssignmentTypeEnum.MyriadNetworkStatus, LineAssignmentTypeEnum.NotificationStatus
                Return HardwareLineTypeEnum.Output
            Case Else
                Return HardwareLineTypeEnum.Input
        End Select
    End Function

    ''' <summary>
    ''' A copy to edit, so the original is left as it was when the edit is cancelled
    ''' </summary>
    Public Shared Function GetCopyOfLineAssignment(lineAssignment As LineAssignment) As LineAssignment
        If lineAssignment Is Nothing Then Return Nothing
        Dim copy As New LineAssignment
        copy.Address = New LineAddress(lineAssignment.Address.DeviceConnectionIndex, lineAssignment.Address.LineIndex)
        If lineAssignment.Assignment IsNot Nothing Then
            copy.Assignment = GetHardwareActionClass(lineAssignment.Assignment.AssignmentType)
            If copy.Assignment IsNot Nothing Then copy.Assignment.Xml = lineAssignment.Assignment.Xml
        End If
        ' Only a description the user gave is copied; the one made from the action follows it.
        If lineAssignment.Assignment Is Nothing OrElse lineAssignment.Description <> lineAssignment.Assignment.ToString Then
            copy.Description = lineAssignment.Description
        End If
        Return copy
    End Function

#End Region

#Region "Settings"

    ''' <summary>
    ''' The devices and line assignments: &lt;hardware&gt; with &lt;device&gt; and
    ''' &lt;lineAssignment&gt; elements, each assignment holding its action's own XML. Setting it
    ''' disconnects and replaces what was held; assignments whose action is unknown are skipped.
    ''' </summary>
    Public Property Xml As XElement
        Get
            Dim x As New XElement("hardware")
            For Each pair In _DeviceConnections
                With pair.Value
                    x.Add(New XElement("device",
                                       New XAttribute("index", pair.Key),
                                       New XAttribute("serverAddress", If(.ServerAddress, "")),
                                       New XAttribute("serverPort", .ServerPort),
                                       New XAttribute("deviceReference", .DeviceReference),
                                       New XAttribute("description", If(.Description, ""))))
                End With
            Next
            For Each assignment As LineAssignment In _LineAssignments
                If assignment.Assignment Is Nothing Then Continue For
                Dim lineX As New XElement("lineAssignment",
                                          New XAttribute("address", assignment.Address.AddressString),
                                          New XAttribute("type", assignment.Assignment.AssignmentType.ToString),
                                          assignment.Assignment.Xml)
                If assignment.Description <> assignment.Assignment.ToString Then lineX.Add(New XAttribute("description", assignment.Description))
                x.Add(lineX)
            Next
            Return x
        End Get
        Set(value As XElement)
            RemoveAllConnections()
            _LineAssignments.Clear()
            If value Is Nothing Then Return
            For Each deviceX In value.Elements("device")
                _DeviceConnections(CInt(deviceX.@index)) = New DeviceConnection With {
                    .ServerAddress = deviceX.@serverAddress,
                    .ServerPort = CInt(Val(deviceX.@serverPort)),
                    .DeviceReference = CInt(Val(deviceX.@deviceReference)),
                    .Description = deviceX.@description}
            Next
            For Each lineX In value.Elements("lineAssignment")
                Dim assignmentType As LineAssignmentTypeEnum
                If Not [Enum].TryParse(lineX.@type, True, assignmentType) Then Continue For
                Dim action As LineAssignmentBase = GetHardwareActionClass(assignmentType)
                If action Is Nothing Then Continue For
                Dim actionX As XElement = lineX.Elements.FirstOrDefault
                If actionX IsNot Nothing Then action.Xml = actionX
                Dim assignment As New LineAssignment(action)
                assignment.Address.AddressString = lineX.@address
                If lineX.@description IsNot Nothing Then assignment.Description = lineX.@description
                _LineAssignments.Add(assignment)
            Next
        End Set
    End Property

#End Region

#Region "Connections"

    ''' <summary>
    ''' Connects to every device's hardware server, reads the device's lines and subscribes to the
    ''' lines the assignments use. Returns how many devices connected.
    ''' </summary>
    Public Function ConnectDevices() As Integer
        Dim connected As Integer = 0
        For Each pair In _DeviceConnections
            Dim device As DeviceConnection = pair.Value
            If device.ServerConnection IsNot Nothing AndAlso device.ServerConnection.ConnectionState = HardwareCommunicationState.Connected Then
                connected += 1
                Continue For
            End If
            Dim connection As New Connection($"MyriadPlayout.{pair.Key}.{Guid.NewGuid()}")
            connection.Server.Address = device.ServerAddress
            connection.Server.Port = device.ServerPort
            Dim result As HardwareReturnCodeEnum = connection.Connect()
            If result <> HardwareReturnCodeEnum.Success Then
                ___BRDebug.Append($"Hardware: connecting to {device}: {EnumFunctions.GetEnumDescription(result)}", DebugMode.Normal, DebugIndent.None)
                connection.Dispose()
                Continue For
            End If
            Dim configuration As HardwareConfiguration = connection.QueryHardware3()
            device.DeviceConfiguration = configuration?.Devices.FirstOrDefault(Function(d) d.DeviceReference = device.DeviceReference)
            device.ServerConnection = connection
            AddHandler connection.LineEvent, AddressOf Connection_LineEvent
            Dim deviceIndex As Integer = pair.Key
            For Each assignment In _LineAssignments.Where(Function(a) a.Address.DeviceConnectionIndex = deviceIndex AndAlso a.Address.HasValidLineSettings)
                assignment.Subscription = connection.SubscribeLine(device.DeviceReference, CShort(assignment.Address.LineIndex))
                assignment.State = connection.GetLineState(device.DeviceReference, CShort(assignment.Address.LineIndex))
            Next
            connected += 1
        Next
        Return connected
    End Function

    Public Overrides Sub RemoveAllConnections()
        For Each device As DeviceConnection In _DeviceConnections.Values
            Dim connection As Connection = device.ServerConnection
            If connection Is Nothing Then Continue For
            RemoveHandler connection.LineEvent, AddressOf Connection_LineEvent
            connection.Dispose()
            device.ServerConnection = Nothing
        Next
        For Each assignment As LineAssignment In _LineAssignments
            assignment.Subscription = Nothing
        Next
    End Sub

    ''' <summary>
    ''' A subscribed line changed: every assignment on it takes the state and is reported
    ''' </summary>
    Private Sub Connection_LineEvent(sender As Object, e As HardwareEvent)
        Dim deviceIndex As Integer = _DeviceConnections.Where(Function(p) p.Value.ServerConnection Is sender).Select(Function(p) p.Key).DefaultIfEmpty(-1).First()
        If deviceIndex < 0 Then Return
        For Each assignment In _LineAssignments.Where(Function(a) a.Address.DeviceConnectionIndex = deviceIndex AndAlso a.Address.LineIndex = e.LineIndex).ToList()
            assignment.State = e.State
            TriggerLineEvent(assignment, e)
        Next
    End Sub

    Private Function GetConnection(address As LineAddress, ByRef device As DeviceConnection) As Connection
        If address Is Nothing OrElse Not address.HasValidLineSettings Then Return Nothing
        If Not _DeviceConnections.TryGetValue(address.DeviceConnectionIndex, device) Then Return Nothing
        Return device.ServerConnection
    End Function

#End Region

#Region "Lines"

    Public Overrides Function GetHardwareLineState(address As LineAddress) As HardwareLineStateEnum
        Dim device As DeviceConnection = Nothing
        Dim connection As Connection = GetConnection(address, device)
        If connection Is Nothing Then Return HardwareLineStateEnum.Off
        Return connection.GetLineState(device.DeviceReference, CShort(address.LineIndex))
    End Function

    ''' <summary>
    ''' Sets a line (a pulse turns it on for pulseDuration); False when its device is not
    ''' connected or refuses
    ''' </summary>
    Public Overrides Function SetHardwareLine(address As LineAddress, newState As HardwareLineStateEnum, pulseDuration As TimeSpan, reason As String) As Boolean
        Dim device As DeviceConnection = Nothing
        Dim connection As Connection = GetConnection(address, device)
        If connection Is Nothing Then Return False
        Dim result As HardwareReturnCodeEnum = connection.SetLineState(device.DeviceReference, CShort(address.LineIndex), newState, pulseDuration)
        ___BRDebug.Append($"Hardware: line {address} set {newState} ({reason}): {result}", DebugMode.Maximum, DebugIndent.None)
        Return result = HardwareReturnCodeEnum.Success
    End Function

    ''' <summary>
    ''' Sets the lines of the status assignments of kind T that show this display value
    ''' (e.g. FavouriteStatus for favourite 3)
    ''' </summary>
    Public Overrides Sub SetHardwareStatusLines(Of T)(display As Integer, newState As HardwareLineStateEnum, pulseDuration As TimeSpan, reason As String)
        For Each assignment In _LineAssignments.Where(Function(a) TypeOf a.Assignment Is T).ToList()
            Dim status = TryCast(assignment.Assignment, LineAssignmentStatusBase)
            If status IsNot Nothing AndAlso status.DisplayValue <> display Then Continue For
            If SetHardwareLine(assignment.Address, newState, pulseDuration, reason) Then assignment.State = newState
        Next
    End Sub

#End Region

End Class

End Namespace
