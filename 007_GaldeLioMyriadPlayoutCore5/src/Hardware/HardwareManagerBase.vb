' Provides the abstract core of a hardware manager. It keeps integer-keyed device connections to
' hardware servers, a collection of line assignments that tie a device/line address to a job, and
' a list of other devices. Derived classes must implement reading and setting line states and
' clearing connections. DeviceConnection turns server connection events into ConnectionState
' change notifications. LineAddress holds a device index and a 1-based line index with a
' "{device:line}" text form, and LineAssignment pairs an address with an assignment and its
' current line state. Derived classes report line activity through the two protected trigger
' methods, which raise LineEvent and OtherDeviceLineEvent.
Namespace Hardware
''' <summary>
''' Base class for hardware management.
''' </summary>
Public MustInherit Class HardwareManagerBase
    ''' <summary>
    ''' GetLineInformation treats the keys as positions from 0 to Count - 1, so connections are
    ''' expected to be added under contiguous keys starting at zero.
    ''' </summary>
    Protected _DeviceConnections As New Common5.ObservableDictionary(Of Integer, DeviceConnection)
    ''' <summary>
    ''' Stays Nothing until the constructor assigns a new collection.
    ''' </summary>
    Protected _LineAssignments As ObjectModel.ObservableCollection(Of LineAssignment)

#Region "Public Class DeviceConnection"
    ''' <summary>
    ''' Describes one hardware server endpoint and the device it serves, and passes the server
    ''' connection's state changes on to bindings through INotifyPropertyChanged.
    ''' </summary>
    Public Class DeviceConnection
        Implements System.ComponentModel.INotifyPropertyChanged

        Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propName))
        End Sub

        Public Property ServerAddress As String
        Public Property ServerPort As Integer
        Public Property DeviceReference As Integer
        Public Property Description As String
        ''' <summary>
        ''' WithEvents makes assigning a new connection unhook the handlers below from the old
        ''' connection and hook them to the new one, so only the current connection drives
        ''' ConnectionState notifications.
        ''' </summary>
        Private WithEvents _ServerConnection As HardwareServiceCore5.Connection
        Public Property ServerConnection As HardwareServiceCore5.Connection
            Get
                Return _ServerConnection
            End Get
            Set(value As HardwareServiceCore5.Connection)
                ' When the field is Nothing the value is always stored, even if it is Nothing
                ' again. Replacing the connection raises only "ServerConnection" and not
                ' "ConnectionState", so listeners must watch both names.
                If _ServerConnection Is Nothing OrElse Not _ServerConnection.Equals(value) Then
                    _ServerConnection = value
                    NotifyPropertyChanged("ServerConnection")
                End If
            End Set
        End Property
        ''' <summary>
        ''' Each of these handlers raises "ConnectionState" because that property is computed from
        ''' the connection and has no setter of its own to raise the change.
        ''' </summary>
        Private Sub _ServerConnection_Connected(sender As Object, e As EventArgs) Handles _ServerConnection.Connected
            NotifyPropertyChanged("ConnectionState")
        End Sub
        Private Sub _ServerConnection_DeviceUnavailable(sender As Object, e As HardwareServiceCore5.HardwareServerEventArgs) Handles _ServerConnection.DeviceUnavailable
            NotifyPropertyChanged("ConnectionState")
        End Sub
        Private Sub _ServerConnection_Disconnected(sender As Object, e As EventArgs) Handles _ServerConnection.Disconnected
            NotifyPropertyChanged("ConnectionState")
        End Sub
        Private Sub _ServerConnection_Faulted(sender As Object, e As EventArgs) Handles _ServerConnection.Faulted
            NotifyPropertyChanged("ConnectionState")
        End Sub
        Private Sub _ServerConnection_OnServiceTerminating(sender As Object, e As HardwareServiceCore5.HardwareServerEventArgs) Handles _ServerConnection.OnServiceTerminating
            NotifyPropertyChanged("ConnectionState")
        End Sub
        Public ReadOnly Property ConnectionState As HardwareCommunicationState
            Get
                ' With no connection assigned the state is Unavailable rather than an error, so
                ' callers can read it at any time.
                If ServerConnection Is Nothing Then Return HardwareCommunicationState.Unavailable
                Return ServerConnection.ConnectionState
            End Get
        End Property
        Public Property DeviceConfiguration As HardwareServiceCore5.DeviceBase
        Public Overrides Function ToString() As String
            ' With no connection this yields text such as "host (Studio desk) : not connected";
            ' otherwise the last part is the connection's own state.
            Return String.Format("{0} ({1}) : {2}", ServerAddress, Description, If(ServerConnection Is Nothing, "not connected", ServerConnection.ConnectionState))
        End Function
        ''' <summary>
        ''' ServerConnection is left out, so the copy starts out reporting Unavailable until a
        ''' connection is assigned to it.
        ''' </summary>
        Public Function GetCopy() As HardwareManagerBase.DeviceConnection
            'Return a copy of this DeviceConnection
            Return New HardwareManagerBase.DeviceConnection With {.ServerAddress = Me.ServerAddress,
                .ServerPort = Me.ServerPort,
                .DeviceReference = Me.DeviceReference,
                .Description = Me.Description,
                .DeviceConfiguration = Me.DeviceConfiguration}
        End Function
    End Class
#End Region

#Region "Public Class LineAddress"
    ''' <summary>
    ''' Both indexes start at 0. Each setter also raises AddressString and LineReference, because
    ''' those two values are computed from the indexes.
    ''' </summary>
    Public Class LineAddress
        Implements System.ComponentModel.INotifyPropertyChanged

        Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propName))
        End Sub

        Private _DeviceConnectionIndex As Integer
        Property DeviceConnectionIndex As Integer
            Get
                Return _DeviceConnectionIndex
            End Get
            Set(value As Integer)
                If Not _DeviceConnectionIndex.Equals(value) Then
                    _DeviceConnectionIndex = value
                    NotifyPropertyChanged("DeviceConnectionIndex")
                    NotifyPropertyChanged("AddressString")
                    NotifyPropertyChanged("LineReference")
                End If
            End Set
        End Property
        Private _LineIndex As Integer = 0
        Property LineIndex As Integer
            Get
                Return _LineIndex
            End Get
            Set(value As Integer)
                If Not _LineIndex.Equals(value) Then
                    _LineIndex = value
                    NotifyPropertyChanged("LineIndex")
                    NotifyPropertyChanged("AddressString")
                    NotifyPropertyChanged("LineReference")
                End If
            End Set
        End Property
        ''' <summary>
        ''' Leaves the address at {0:0}, which IsEmpty does not count as empty and
        ''' HasValidLineSettings rejects.
        ''' </summary>
        Public Sub New()
            'Initialize with empty values
        End Sub
        Public Sub New(ByVal deviceConnectionIndex As Integer, ByVal lineIndex As Integer)
            'Initialize with supplied values
            Me.DeviceConnectionIndex = deviceConnectionIndex
            Me.LineIndex = lineIndex
        End Sub
        Public Function IsEmpty() As Boolean
            If DeviceConnectionIndex < 0 And LineIndex = 0 Then
                Return True
            Else
                Return False
            End If
        End Function
        Public Function HasValidLineSettings() As Boolean
            ' Line indexes are 1-based, so a line must be above zero. {0:1} passes, while {0:0}
            ' and {-1:2} fail.
            Return (DeviceConnectionIndex >= 0 AndAlso LineIndex > 0)
        End Function
        Public Property AddressString As String
            Get
                Return ToString()
            End Get
            Set(value As String)
                ' Blank text, or text equal to the current "{d:l}" form, is ignored and changes
                ' nothing.
                If String.IsNullOrWhiteSpace(value) = False AndAlso value.Equals(Me.ToString) = False Then
                    Dim fixedValue As String = value.Replace("{", "").Replace("}", "")
                    Dim pieces As String() = Split(fixedValue, ":")
                    If pieces.Length = 2 Then
                        DeviceConnectionIndex = Val(pieces(0))
                        LineIndex = Val(pieces(1))
                    End If
                End If
            End Set
        End Property
        Public Overrides Function ToString() As String
            ' Doubled braces in the format string emit literal braces, producing "{2:5}".
            ' AddressString's setter reads this same form back.
            Return String.Format("{{{0}:{1}}}", DeviceConnectionIndex, LineIndex)
        End Function
        Public ReadOnly Property LineReference As Integer
            Get
                ' Packs the address into one number. For example {2:5} gives 2*100+5 = 205.
                ' Results stay distinct only while LineIndex is below 100.
                Return (DeviceConnectionIndex * 100) + LineIndex
            End Get
        End Property

    End Class

#End Region

#Region "Public Class LineAssignment"
    ''' <summary>
    ''' Links a hardware line address to the assignment that handles it, and tracks the line's last
    ''' known state.
    ''' </summary>
    Public Class LineAssignment
        Implements ComponentModel.INotifyPropertyChanged

        Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propName))
        End Sub

        Public Property Address As LineAddress
        Public Property Assignment As LineAssignmentBase
        ''' <summary>
        ''' A plain field, so changing it raises no change notification.
        ''' </summary>
        Public Subscription As HardwareServiceCore5.ClientLineSubscription
        ''' <summary>
        ''' Both constructors start at address {0:0}. IsValid accepts that address, since it is not
        ''' empty, even though HasValidLineSettings rejects it.
        ''' </summary>
        Public Sub New()
            'Initialize empty line assignment
            Address = New LineAddress(0, 0)
        End Sub
        Public Sub New(ByVal assignment As LineAssignmentBase)
            'Initialize complete line assignment
            Address = New LineAddress(0, 0)
            Me.Assignment = assignment
        End Sub

        Private _State As HardwareLineStateEnum
        Property State As HardwareLineStateEnum
            Get
                Return _State
            End Get
            Set(value As HardwareLineStateEnum)
                ' The notification is raised only when the state actually changes, so setting the
                ' same state again is silent.
                If Not _State.Equals(value) Then
                    _State = value
                    NotifyPropertyChanged("State")
                End If
            End Set
        End Property
        Public Overrides Function ToString() As String
            Return String.Format("{0} (Current State:{1}) Address: {2}", Description, State.ToString(), Address.ToString)
        End Function
        Private _Description As String = ""
        Property Description As String
            Get
                ' An unset description falls back to the assignment's ToString, or to "(Unknown)"
                ' when there is no assignment. VB's = treats Nothing as equal to "", so assigning
                ' Nothing also brings back the fallback.
                If _Description = "" Then
                    Return If(Me.Assignment Is Nothing, "(Unknown)", String.Format("{0}", Me.Assignment.ToString))
                Else
                    Return _Description
                End If
            End Get
            Set(value As String)
                ' Unlike the other setters in this file, this one raises no PropertyChanged event,
                ' so bound views will not refresh when the description changes.
                If _Description Is Nothing OrElse Not _Description.Equals(value) Then
                    _Description = value
                End If
            End Set
        End Property

        Public ReadOnly Property IsValid As Boolean
            Get
                ' The address check uses IsEmpty, not HasValidLineSettings, so a line index of 0
                ' with device 0 still passes this step.
                If Me.Address.IsEmpty Then Return False
                ' Because of the fallback text this check fails only when a whitespace-only
                ' description has been set explicitly.
                If String.IsNullOrWhiteSpace(Me.Description) Then Return False
                ' The checks run in order, and this one must come before the call below so that it
                ' never runs on Nothing.
                If Me.Assignment Is Nothing Then Return False
                Return Me.Assignment.IsValid
            End Get
        End Property
    End Class

#End Region

#Region "Public Class OtherDeviceLineEventArgs"
    ''' <summary>
    ''' Carries the details of a line change on an OtherDeviceBase, and is raised through
    ''' TriggerOtherDeviceLineEvent.
    ''' </summary>
    Public Class OtherDeviceLineEventArgs
        Inherits EventArgs
        Public OtherDevice As OtherDeviceBase
        Public Assignment As LineAssignmentBase
        Public IsOn As Boolean
        Public SourceReference As String
    End Class
#End Region

#Region "Public Enum LineAssignmentTypeEnum"

    ''' <summary>
    ''' The numbers are not in sequence and are separate from the Order values in the attributes.
    ''' Both Favourite members share Order 20, and NotAssigned has the only negative Order.
    ''' </summary>
    Public Enum LineAssignmentTypeEnum
        <System.ComponentModel.Description("Not assigned")> <EnumFunctions.EnumOrderAttribute(Order:=-1)> NotAssigned = 0
        ' Player controls and displays
        <System.ComponentModel.Description("Player control")> <EnumFunctions.EnumOrderAttribute(Order:=130)> PlayerControl = 3
        <System.ComponentModel.Description("Player status display")> <EnumFunctions.EnumOrderAttribute(Order:=140)> PlayerStatus = 4

        ' OnAir controls and displays
        <System.ComponentModel.Description("OnAir control")> <EnumFunctions.EnumOrderAttribute(Order:=100)> OACControl = 80
        <System.ComponentModel.Description("OnAir status display")> <EnumFunctions.EnumOrderAttribute(Order:=101)> OACStatus = 81

        ' Recorder control and display
        <System.ComponentModel.Description("Recorder control")> <EnumFunctions.EnumOrderAttribute(Order:=150)> RecorderControl = 7
        <System.ComponentModel.Description("Recorder status display")> <EnumFunctions.EnumOrderAttribute(Order:=160)> RecorderStatus = 8

        ' MediaWall Navigation
        <System.ComponentModel.Description("MediaWall navigation")> <EnumFunctions.EnumOrderAttribute(Order:=64)> MediaWallNavigationControl = 9

        ' Command Processor display and control
        <System.ComponentModel.Description("Command Processor control")> <EnumFunctions.EnumOrderAttribute(Order:=10)> CommandProcessorControl = 112

        ' QAE Control and display
        <System.ComponentModel.Description("Log playback control")> <EnumFunctions.EnumOrderAttribute(Order:=51)> QaeControl = 97
        <System.ComponentModel.Description("Log playback status display")> <EnumFunctions.EnumOrderAttribute(Order:=52)> QaeStatus = 98

        ' MediaItem control
        <System.ComponentModel.Description("MediaItem control")> <EnumFunctions.EnumOrderAttribute(Order:=60)> MediaItemControl = 64

        ' MediaView Control and display
        <System.ComponentModel.Description("MediaView control")> <EnumFunctions.EnumOrderAttribute(Order:=62)> MediaViewControl = 66

        'MediaEditor control and display
        <System.ComponentModel.Description("MediaEditor control")> <EnumFunctions.EnumOrderAttribute(Order:=55)> MediaEditorControl = 68
        <System.ComponentModel.Description("MediaEditor status display")> <EnumFunctions.EnumOrderAttribute(Order:=56)> MediaEditorStatus = 69

        ' SegEditor Control and display
        <System.ComponentModel.Description("SegEdit control")> <EnumFunctions.EnumOrderAttribute(Order:=170)> SegEditorControl = 101
        <System.ComponentModel.Description("SegEdit status display")> <EnumFunctions.EnumOrderAttribute(Order:=180)> SegEditorStatus = 102

        ' Favourite display and control
        <System.ComponentModel.Description("Favourite control")> <EnumFunctions.EnumOrderAttribute(Order:=20)> FavouriteControl = 1
        <System.ComponentModel.Description("Favourite status display")> <EnumFunctions.EnumOrderAttribute(Order:=20)> FavouriteStatus = 2

        ' Log Control and Display
        <System.ComponentModel.Description("Log control")> <EnumFunctions.EnumOrderAttribute(Order:=30)> LogControl = 5

        ' Layout Control and display
        <System.ComponentModel.Description("Layout control")> <EnumFunctions.EnumOrderAttribute(Order:=40)> LayoutControl = 6

        ' MixerInterface dispaly
        <System.ComponentModel.Description("Mixer Interface status display")> <EnumFunctions.EnumOrderAttribute(Order:=70)> MixerInterfaceStatus = 103

        ' OCP Status
        <System.ComponentModel.Description("OCP status display")> <EnumFunctions.EnumOrderAttribute(Order:=105)> OCPStatus = 85

        ' MyraidScreen status and controls
        <System.ComponentModel.Description("Myriad Network status display")> <EnumFunctions.EnumOrderAttribute(Order:=81)> MyriadNetworkStatus = 86
        <System.ComponentModel.Description("Myriad Network control")> <EnumFunctions.EnumOrderAttribute(Order:=80)> MyriadNetworkControl = 87

        ' Accessibility
        <System.ComponentModel.Description("Accessibility control")> <EnumFunctions.EnumOrderAttribute(Order:=0)> AccessibilityControl = 128

        ' Notification
        <System.ComponentModel.Description("Notification display")> <EnumFunctions.EnumOrderAttribute(Order:=90)> NotificationStatus = 512

        ' Dashboard
        <System.ComponentModel.Description("Dashboard control")> <EnumFunctions.EnumOrderAttribute(Order:=15)> DashboardControl = 257

        <System.ComponentModel.Description("Other control")> <EnumFunctions.EnumOrderAttribute(Order:=400)> OtherControl = 144
    End Enum
#End Region

    ''' <summary>
    ''' Exposed directly through OtherDevices, so callers can add or remove items without the base
    ''' class knowing.
    ''' </summary>
    Protected _OtherDevices As New List(Of OtherDeviceBase)

    ''' <summary>
    ''' Derived classes decide how to close and discard their server connections.
    ''' </summary>
    Public Overloads MustOverride Sub RemoveAllConnections()

    ''' <summary>
    ''' Takes a LineAddress whose line index is 1-based, as used throughout this class.
    ''' </summary>
    Public MustOverride Function GetHardwareLineState(ByVal address As LineAddress) As HardwareLineStateEnum
    Public MustOverride Function SetHardwareLine(ByVal address As LineAddress, ByVal newState As HardwareLineStateEnum, ByVal pulseDuration As TimeSpan, ByVal reason As String) As Boolean
    ''' <summary>
    ''' The target lines are chosen by the display number and the type argument. The pulse duration
    ''' and reason are passed through in the same way as in SetHardwareLine.
    ''' </summary>
    Public MustOverride Sub SetHardwareStatusLines(Of T)(ByVal display As Integer, ByVal newState As HardwareLineStateEnum, ByVal pulseDuration As TimeSpan, ByVal reason As String)

    Public Property DeviceConnections As Common5.ObservableDictionary(Of Integer, DeviceConnection)
        Get
            Return _DeviceConnections
        End Get
        Private Set(value As Common5.ObservableDictionary(Of Integer, DeviceConnection))
            ' The Equals check means only a different collection instance replaces the stored one.
            ' The setter is private, so the collection is replaced only inside this class.
            If _DeviceConnections Is Nothing OrElse Not _DeviceConnections.Equals(value) Then
                _DeviceConnections = value
            End If
        End Set
    End Property
    Public Property LineAssignments As ObjectModel.ObservableCollection(Of LineAssignment)
        Get
            Return _LineAssignments
        End Get
        Private Set(value As ObjectModel.ObservableCollection(Of LineAssignment))
            If _LineAssignments Is Nothing OrElse Not _LineAssignments.Equals(value) Then
                _LineAssignments = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Returns Nothing instead of throwing whenever the device index, its configuration or the line
    ''' index is out of range, so callers must check for Nothing.
    ''' </summary>
    Public Function GetLineInformation(ByVal deviceIndex As Integer, ByVal lineIndex As Integer) As HardwareServiceCore5.Line
        If _DeviceConnections Is Nothing Then Return Nothing
        ' The range check compares the key against Count, which is correct only when keys run from
        ' 0 to Count - 1. A gap in the keys would let a missing key through to the lookup below.
        If (deviceIndex < 0) Or (deviceIndex >= _DeviceConnections.Count) Then
            Return Nothing
        Else
            With _DeviceConnections(deviceIndex)
                If .DeviceConfiguration Is Nothing Then
                    Return Nothing
                Else
                    ' The 1-based line index is mapped onto the 0-based Lines list. For example,
                    ' with 8 lines, index 1 returns Lines(0), index 8 returns Lines(7), and 0 or 9
                    ' return Nothing.
                    If ((lineIndex <= 0) Or (lineIndex > .DeviceConfiguration.Lines.Count)) Then
                        Return Nothing
                    Else
                        Return .DeviceConfiguration.Lines(lineIndex - 1)
                    End If
                End If
            End With
        End If
    End Function

    Public ReadOnly Property OtherDevices As List(Of OtherDeviceBase)
        Get
            Return _OtherDevices
        End Get
    End Property

    ''' <summary>
    ''' Goes through the private setters, so both collections exist before a derived constructor
    ''' runs. LineAssignments has no field initializer and would otherwise be Nothing.
    ''' </summary>
    Public Sub New()
        DeviceConnections = New Common5.ObservableDictionary(Of Integer, DeviceConnection)
        LineAssignments = New ObjectModel.ObservableCollection(Of LineAssignment)
    End Sub

    ''' <summary>
    ''' Listeners receive the manager, the affected LineAssignment and the hardware event, and are
    ''' called on whatever thread the derived class uses to trigger it.
    ''' </summary>
    Public Event LineEvent As Action(Of HardwareManagerBase, LineAssignment, HardwareServiceCore5.HardwareEvent)
    ''' <summary>
    ''' Derived classes call this when a hardware event arrives for an assigned line, because a VB
    ''' event can only be raised from inside the class that declares it.
    ''' </summary>
    Protected Sub TriggerLineEvent(ByVal assignment As LineAssignment, ByVal e As HardwareServiceCore5.HardwareEvent)
        RaiseEvent LineEvent(Me, assignment, e)
    End Sub
    Public Event OtherDeviceLineEvent(ByVal sender As HardwareManagerBase, ByVal e As OtherDeviceLineEventArgs)
    ''' <summary>
    ''' Serves the same purpose for lines on OtherDevices. The args carry the device, the
    ''' assignment, the on/off state and a source reference.
    ''' </summary>
    Protected Sub TriggerOtherDeviceLineEvent(ByVal e As OtherDeviceLineEventArgs)
        RaiseEvent OtherDeviceLineEvent(Me, e)
    End Sub
End Class
End Namespace
