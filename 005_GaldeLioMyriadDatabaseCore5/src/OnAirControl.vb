Imports GaldeLio.Common5

''' <summary>
''' Which location has on-air control of a station: the one whose id the station's row names
''' (MyriadDatabase.Read/WriteOnAirController). Only the controller times the current hour and sends
''' information updates. The controller is read again from the database when IsController is asked
''' and the last read is older than RefreshInterval; a change raises IsControllerChangedEvent.
''' </summary>
Public Class OnAirControl

    Public Enum LockLevelEnum
        NoLocking = 0
        ReleaseImmediately = 1
        Proactive = 2
        LockAll = 3
        AdministratorLock = 4
    End Enum

    Public Enum ControlModeEnum
        None
        ModeA
        [ReadOnly]
        LocalOnly
        Standalone
    End Enum

    Public Enum RequestReasonEnum
        Unknown
        ProgrammedStart
    End Enum

    Public Enum ReleaseReasonEnum
        Normal
        SwitchToLocallyMaster
    End Enum

    Public Enum StatusEnum
        NotController
        Controller
    End Enum

    ''' <summary>The controller named in the station's row, with its location's details.</summary>
    Public Class OnAirControllerInformation
        Public Property OnAirControllerLocationId As Integer
        Public Property LocationName As String
        Public Property LocationNetworkName As String
        Public Property LocationSoftwareType As LocationInfo.SoftwareTypeEnum
        Public Property OnAirControllerLockLevel As LockLevelEnum
        Public Property OnAirControllerLastUpdatedUtc As Date
    End Class

    Public Shared ReadOnly RefreshInterval As TimeSpan = TimeSpan.FromSeconds(5)

    Public Event IsControllerChangedEvent(sender As OnAirControl)
    Public Event IsControlRequestedChangedEvent(sender As OnAirControl)

    Private ReadOnly _Database As MyriadDatabase
    Private ReadOnly _StationId As Integer
    Private _IsController As Boolean
    Private _IsControlRequested As Boolean
    Private _LastReadUtc As Date = Date.MinValue

    Public Sub New(database As MyriadDatabase, stationId As Integer)
        _Database = database
        _StationId = stationId
        If database IsNot Nothing Then LocationId = database.LocationId
    End Sub

    ''' <summary>This location's id; 0 means no location, which is never the controller.</summary>
    Public Property LocationId As Integer

    ''' <summary>The lock level written with this location when it takes control.</summary>
    Public Property LockLevel As LockLevelEnum = LockLevelEnum.NoLocking

    Public ReadOnly Property IsController As Boolean
        Get
            If Date.UtcNow - _LastReadUtc >= RefreshInterval Then Refresh(True)
            Return _IsController
        End Get
    End Property

    ''' <summary>Only the controller sends now-playing and other information updates.</summary>
    Public ReadOnly Property IsSendingInformationUpdatesEnabled As Boolean
        Get
            Return IsController
        End Get
    End Property

    ''' <summary>True while this location is asking for control.</summary>
    Public ReadOnly Property IsControlRequested As Boolean
        Get
            Return _IsControlRequested
        End Get
    End Property

    ''' <summary>Reads the controller from the database; False when it could not be read.</summary>
    Public Function Refresh(silentMode As Boolean) As Boolean
        _LastReadUtc = Date.UtcNow
        If _Database Is Nothing Then Return False
        Dim information = _Database.ReadOnAirController(_StationId, silentMode)
        If information Is Nothing Then Return False
        SetIsController(LocationId <> 0 AndAlso information.OnAirControllerLocationId = LocationId)
        Return True
    End Function

    ''' <summary>Makes this location the controller, with LockLevel; True when it is.</summary>
    Public Function RequestOnAirControl(reason As RequestReasonEnum, silentMode As Boolean) As Boolean
        ___BRDebug.Append($"Requesting on-air control of station {_StationId} for location {LocationId} ({reason})", DebugMode.Normal, DebugIndent.None)
        If _Database Is Nothing OrElse LocationId = 0 Then Return False
        SetIsControlRequested(True)
        Try
            If _Database.WriteOnAirController(_StationId, LocationId, LockLevel, silentMode) Then Refresh(silentMode)
            Return _IsController
        Finally
            SetIsControlRequested(False)
        End Try
    End Function

    ''' <summary>Gives up control, leaving the station with no controller, when this location has it.</summary>
    Public Function ReleaseOnAirControl(reason As ReleaseReasonEnum, silentMode As Boolean) As Boolean
        ___BRDebug.Append($"Releasing on-air control of station {_StationId} from location {LocationId} ({reason})", DebugMode.Normal, DebugIndent.None)
        If Not IsController Then Return True
        If Not _Database.WriteOnAirController(_StationId, 0, LockLevelEnum.NoLocking, silentMode) Then Return False
        SetIsController(False)
        Return True
    End Function

    Private Sub SetIsController(value As Boolean)
        If _IsController = value Then Return
        _IsController = value
        RaiseEvent IsControllerChangedEvent(Me)
    End Sub

    Private Sub SetIsControlRequested(value As Boolean)
        If _IsControlRequested = value Then Return
        _IsControlRequested = value
        RaiseEvent IsControlRequestedChangedEvent(Me)
    End Sub

    Public Overrides Function ToString() As String
        Return $"Station {_StationId}, location {LocationId}: {If(_IsController, StatusEnum.Controller, StatusEnum.NotController)}"
    End Function

End Class
