' ClockInfo is a bindable, JSON-serializable summary of a Clock. It holds the clock's reference,
' name, type, hour mode and a station rules reference. Most setters raise PropertyChanged only
' when the value actually differs. The Clock-based constructor copies four of these fields, and
' IsSelected holds selection state that is kept out of JSON.
Imports System.ComponentModel
Imports Newtonsoft.Json

Namespace Schedule
Public Class ClockInfo : Implements INotifyPropertyChanged

#Region "SupportingClass"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' ClockReference is an auto-property, so changing it raises no PropertyChanged, unlike the
    ''' other properties.
    ''' </summary>
    Public Property ClockReference As Integer
    Private _ClockName As String
    Public Property ClockName() As String
        Get
            Return _ClockName
        End Get
        Set(ByVal value As String)
            ' The Nothing test comes first because calling Equals on a null _ClockName would
            ' throw; while the field is Nothing, any assignment, even Nothing, notifies.
            If _ClockName Is Nothing OrElse Not _ClockName.Equals(value) Then
                _ClockName = value
                NotifyPropertyChanged("ClockName")
            End If
        End Set
    End Property
    ' -- Clock Types
    Private _HourMode As Clock.AvailableHourModes
    Public Property HourMode As Clock.AvailableHourModes
        Get
            Return _HourMode
        End Get
        Set(ByVal value As Clock.AvailableHourModes)
            ' Enum Equals compares the underlying values, so reassigning the current mode raises
            ' no event.
            If _HourMode.Equals(value) = False Then
                _HourMode = value
                NotifyPropertyChanged("HourMode")
            End If
        End Set
    End Property
    Private _ClockType As Clock.ClockTypeEnum
    Public Property ClockType As Clock.ClockTypeEnum
        Get
            Return _ClockType
        End Get
        Set(ByVal value As Clock.ClockTypeEnum)
            If _ClockType.Equals(value) = False Then
                _ClockType = value
                NotifyPropertyChanged("ClockType")
            End If
        End Set
    End Property
    Private _StationRulesReference As Integer
    Public Property StationRulesReference As Integer
        Get
            Return _StationRulesReference
        End Get
        Set(ByVal value As Integer)
            If _StationRulesReference.Equals(value) = False Then
                _StationRulesReference = value
                NotifyPropertyChanged("StationRulesReference")
            End If
        End Set
    End Property
#End Region
    Private _IsSelected As Boolean
    ''' <summary>
    ''' JsonIgnore keeps selection out of Newtonsoft.Json output and input.
    ''' </summary>
    <JsonIgnore()>
    Public Property IsSelected As Boolean
        Get
            Return _IsSelected
        End Get
        Set(ByVal value As Boolean)
            If _IsSelected.Equals(value) = False Then
                _IsSelected = value
                NotifyPropertyChanged("IsSelected")
            End If
        End Set
    End Property

    Public Overrides Function toString() As String
        ' For a name of Morning this yields the enum member name followed by 'Morning' in single
        ' quotes.
        Return String.Format("{0} '{1}'", ClockType.ToString(), ClockName)

    End Function

    Public Sub New()

    End Sub

    ''' <summary>
    ''' A Nothing argument leaves every field at its default. StationRulesReference is never copied
    ''' from the Clock.
    ''' </summary>
    Public Sub New(fromClock As Clock)
        If fromClock Is Nothing = False Then
            With fromClock
                Me.ClockReference = .ClockReference
                Me.ClockName = .ClockName
                Me.ClockType = .ClockType
                Me.HourMode = .HourMode
            End With
        End If

    End Sub

End Class
End Namespace
