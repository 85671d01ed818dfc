' Wraps a StationInfo for display and adds enabler code details, on-air controller details, a logo
' file and a parent view model. It listens to the wrapped model through WithEvents and re-raises
' the derived HasOnAirInformation when the model's IsEnabled changes. The Model and
' OnAirInformation setters raise it as well, since it is computed from both. Setting
' StationLogoFilename recomputes HasStationLogo, so callers assign the filename rather than the
' flag.
Imports System.ComponentModel
Imports GaldeLio.MyriadDatabaseCore5.Stations
Public Class StationInfoViewModel
    Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' Handles binds this handler to whichever StationInfo is currently in _Model. Reassigning
    ''' Model detaches the old object and attaches the new one, so only the current model's changes
    ''' are forwarded. Of the model's properties, only IsEnabled feeds a value here.
    ''' </summary>
    Private Sub _Model_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _Model.PropertyChanged
        Select Case e.PropertyName
            Case "IsEnabled"
                NotifyPropertyChanged("HasOnAirInformation")
        End Select
    End Sub

    Private WithEvents _Model As StationInfo
    ''' <summary>
    ''' Requires implementation of INotifyPropertyChanged
    ''' </summary>
    Public Property Model As StationInfo
        Get
            Return _Model
        End Get
        Set(value As StationInfo)
            ' While _Model is Nothing the assignment always runs, even for Nothing again.
            ' StationInfo does not override Equals, so otherwise this compares references.
            If _Model Is Nothing OrElse Not _Model.Equals(value) Then
                _Model = value
                NotifyPropertyChanged("Model")
                NotifyPropertyChanged("HasOnAirInformation")
            End If
        End Set
    End Property

    Private _EnablerCodeInfo As Stations.StationEnablerCodeInfo

    Public Property EnablerCodeInfo() As Stations.StationEnablerCodeInfo
        Get
            Return _EnablerCodeInfo
        End Get
        Set(value As Stations.StationEnablerCodeInfo)
            If _EnablerCodeInfo Is Nothing OrElse Not _EnablerCodeInfo.Equals(value) Then
                _EnablerCodeInfo = value
                NotifyPropertyChanged("EnablerCodeInfo")
            End If
        End Set
    End Property


    Private _OnAirInformation As OnAirControl.OnAirControllerInformation
    ''' <summary>
    ''' Requires implementation of INotifyPropertyChanged
    ''' </summary>
    Public Property OnAirInformation As OnAirControl.OnAirControllerInformation
        Get
            Return _OnAirInformation
        End Get
        Set(value As OnAirControl.OnAirControllerInformation)
            If _OnAirInformation Is Nothing OrElse Not _OnAirInformation.Equals(value) Then
                _OnAirInformation = value
                NotifyPropertyChanged("OnAirInformation")
                NotifyPropertyChanged("HasOnAirInformation")
            End If
        End Set
    End Property

    Public ReadOnly Property HasOnAirInformation() As Boolean
        Get
            ' All four checks must pass: a model, on-air information, a non-zero
            ' OnAirControllerLocationId, and an enabled station. For example, location id 0 gives
            ' False even for an enabled station.
            If _Model Is Nothing Then Return False
            If _OnAirInformation Is Nothing Then Return False
            If _OnAirInformation.OnAirControllerLocationId = 0 Then Return False

            Return _Model.IsEnabled
        End Get
    End Property

    Private _StationLogoFilename As String

    Public Property StationLogoFilename() As String
        Get
            Return _StationLogoFilename
        End Get
        Set(value As String)
            If _StationLogoFilename Is Nothing OrElse Not _StationLogoFilename.Equals(value) Then
                _StationLogoFilename = value
                ' HasStationLogo is assigned before the filename notification, so its own
                ' PropertyChanged, if any, fires first. A Nothing field forces this path even when
                ' the new value is also Nothing.
                HasStationLogo = CheckFileExists(_StationLogoFilename)
                NotifyPropertyChanged("StationLogoFilename")
            End If
        End Set
    End Property

    Private _HasStationLogo As Boolean

    Public Property HasStationLogo() As Boolean
        Get
            Return _HasStationLogo
        End Get
        Set(value As Boolean)
            If Not _HasStationLogo.Equals(value) Then
                _HasStationLogo = value
                NotifyPropertyChanged("HasStationLogo")
            End If
        End Set
    End Property

    Private _ParentStation As StationInfoViewModel

    Public Property ParentStation() As StationInfoViewModel
        Get
            Return _ParentStation
        End Get
        Set(value As StationInfoViewModel)
            ' StationInfoViewModel does not override Equals, so this is a reference comparison.
            ' Assigning a parent does not subscribe to the parent's changes.
            If _ParentStation Is Nothing OrElse Not _ParentStation.Equals(value) Then
                _ParentStation = value
                NotifyPropertyChanged("ParentStation")
            End If
        End Set
    End Property

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Assigning through the Model setter sets up the WithEvents subscription and raises
    ''' notifications. The parameterless constructor leaves Model as Nothing, so HasOnAirInformation
    ''' stays False until a model is set.
    ''' </summary>
    Public Sub New(station As StationInfo)
        Model = station
    End Sub
End Class
