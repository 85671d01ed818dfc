' Holds the state shared by every connection settings type, along with change notification for
' data binding. Subclasses must supply the connection type, the summary text, and the conversion
' of their own fields to and from a settings string, and must report their missing fields through
' GetSettingsErrors. The address, port, description and enabled values stored here are not part of
' that string, so callers copy them separately. Three Force values can override the stored enabled
' state, address and port. The Effective properties combine each Force value with its stored value
' and are left out of serialization.
Option Infer On

Imports GaldeLio.MyriadCore5.Connections
Imports EnumFunctions
Imports Newtonsoft.Json
Imports System.ComponentModel
Imports System.Runtime.Serialization

Namespace Stations.Settings.Connections

    ''' <summary>
    ''' Base Class for specific Connection Settings Objects
    ''' </summary>
    Public MustInherit Class SettingsBase
        Implements INotifyPropertyChanged

        Public MustOverride ReadOnly Property ConnectionType As ConnectionTypeEnum

        Public MustOverride Function GetSettingsString() As String

        Public MustOverride Function SetFromSettingsString(settings As String) As Boolean

        Public MustOverride Function GetSettingsErrors() As String

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Protected Friend so that subclasses and other code in the assembly can raise
        ''' notifications for derived properties such as Summary. Raising the event with no handlers
        ''' attached does nothing.
        ''' </summary>
        Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

        Private _StationId As Integer

        Public Property StationId As Integer
            Get
                Return _StationId
            End Get
            Set(value As Integer)
                If Not _StationId.Equals(value) Then
                    _StationId = value
                    NotifyPropertyChanged("StationId")
                End If
            End Set
        End Property

        Private _ConnectionNumber As Integer

        Public Property ConnectionNumber As Integer
            Get
                Return _ConnectionNumber
            End Get
            Set(value As Integer)
                If Not _ConnectionNumber.Equals(value) Then
                    _ConnectionNumber = value
                    NotifyPropertyChanged("ConnectionNumber")
                End If
            End Set
        End Property

        ''' <summary>
        ''' New connections point at the local machine until an address is set.
        ''' </summary>
        Private _ComputerAddress As String = "localhost"

        Public Property ComputerAddress As String
            Get
                Return _ComputerAddress
            End Get
            Set(value As String)
                If _ComputerAddress Is Nothing OrElse Not _ComputerAddress.Equals(value) Then
                    _ComputerAddress = value
                    NotifyPropertyChanged("ComputerAddress")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Default port is 1, and EffectiveComputerPort falls back to this value whenever no
        ''' positive forced port is set.
        ''' </summary>
        Private _ComputerPort As Integer = 1

        Public Property ComputerPort As Integer
            Get
                Return _ComputerPort
            End Get
            Set(value As Integer)
                If Not _ComputerPort.Equals(value) Then
                    _ComputerPort = value
                    NotifyPropertyChanged("ComputerPort")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Protected so that a subclass constructor can set its own default without raising change
        ''' events.
        ''' </summary>
        Protected _ExternalReference As String = ""

        Public Property ExternalReference As String
            Get
                Return _ExternalReference
            End Get
            Set(value As String)
                If _ExternalReference Is Nothing OrElse Not _ExternalReference.Equals(value) Then
                    _ExternalReference = value
                    NotifyPropertyChanged("ExternalReference")
                    ' Summary is defined by subclasses and may be built from this value, so it is
                    ' refreshed as well.
                    NotifyPropertyChanged("Summary")
                End If
            End Set
        End Property

        Private _Description As String = ""
        Public Property Description As String
            Get
                Return _Description
            End Get
            Set(value As String)
                If _Description Is Nothing OrElse Not _Description.Equals(value) Then
                    _Description = value
                    NotifyPropertyChanged("Description")
                    NotifyPropertyChanged("Summary")
                End If
            End Set
        End Property

        ''' <summary>
        ''' A typed event with the new value, so listeners need not read the property again. It is
        ''' raised before the general PropertyChanged notification.
        ''' </summary>
        Public Delegate Sub IsEnabledChangedEventHandler(sender As SettingsBase, newValue As Boolean)
        Public Event IsEnabledChanged As IsEnabledChangedEventHandler

        Private _IsEnabled As Boolean = True

        Public Property IsEnabled As Boolean
            Get
                Return _IsEnabled
            End Get
            Set(value As Boolean)
                If Not _IsEnabled.Equals(value) Then
                    _IsEnabled = value
                    RaiseEvent IsEnabledChanged(Me, _IsEnabled)
                    NotifyPropertyChanged("IsEnabled")
                End If
            End Set
        End Property

        ''' <summary>
        ''' When True, it overrides IsEnabled through EffectiveEnabled without changing the stored
        ''' setting.
        ''' </summary>
        Private _ForceDisabled As Boolean

        Public Property ForceDisabled As Boolean
            Get
                Return _ForceDisabled
            End Get
            Set(value As Boolean)
                If Not _ForceDisabled.Equals(value) Then
                    _ForceDisabled = value
                    NotifyPropertyChanged("ForceDisabled")
                    NotifyPropertyChanged("EffectiveEnabled")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Nothing means no override. Any other value, including an empty string, replaces
        ''' ComputerAddress in EffectiveComputerAddress.
        ''' </summary>
        Private _ForceComputerAddress As String

        Public Property ForceComputerAddress As String
            Get
                Return _ForceComputerAddress
            End Get
            Set(value As String)
                If _ForceComputerAddress Is Nothing OrElse Not _ForceComputerAddress.Equals(value) Then
                    _ForceComputerAddress = value
                    NotifyPropertyChanged("ForceComputerAddress")
                    NotifyPropertyChanged("EffectiveComputerAddress")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Zero, the default, means no override, and only values above zero are used.
        ''' </summary>
        Private _ForceComputerPort As Integer

        Public Property ForceComputerPort As Integer
            Get
                Return _ForceComputerPort
            End Get
            Set(value As Integer)
                If Not _ForceComputerPort.Equals(value) Then
                    _ForceComputerPort = value
                    NotifyPropertyChanged("ForceComputerPort")
                    NotifyPropertyChanged("EffectiveComputerPort")
                End If
            End Set
        End Property

        <JsonIgnore>
        <IgnoreDataMember>
        Public ReadOnly Property EffectiveEnabled As Boolean
            Get
                ' A forced disable always wins. Otherwise the stored setting decides, so clearing
                ' ForceDisabled restores the previous state.
                If ForceDisabled Then
                    Return False
                Else
                    Return IsEnabled
                End If
            End Get
        End Property

        <IgnoreDataMember>
        <JsonIgnore>
        Public ReadOnly Property EffectiveComputerAddress As String
            Get
                Return If(_ForceComputerAddress, ComputerAddress)
            End Get
        End Property

        <JsonIgnore>
        <IgnoreDataMember>
        Public ReadOnly Property EffectiveComputerPort As Integer
            Get
                ' Uses the forced port only when it is positive. For example, a forced port of 0
                ' with 1 stored gives 1, and a forced port of 5000 gives 5000.
                Return If(ForceComputerPort > 0, _ForceComputerPort, ComputerPort)
            End Get
        End Property

        Public Overrides Function ToString() As String
            ' Produces the connection type text and the description joined by " - ". A Nothing
            ' description shows as empty, and subclasses trim the result and append their own
            ' details.
            Return String.Format("{0} - {1}", EnumDescription(ConnectionType), If(Description, ""))
        End Function


        Public MustOverride ReadOnly Property Summary As String
    End Class

End Namespace
