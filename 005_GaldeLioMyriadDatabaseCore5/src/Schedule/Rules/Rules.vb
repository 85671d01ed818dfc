' FollowRule keeps a rule number and a nested settings object that round-trips through JSON text,
' and a copy is built by serializing the settings and loading them into a new instance. Change
' events from the settings object are passed on as a change of the rule's Summary.
' StationRulesInformation holds the reference, station and name of a station's rules. It raises
' change notifications for its own properties and for the IScheduleElement aliases that read the
' same fields.
Imports GaldeLio.MyriadDatabaseCore5.EnumFunctions
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports Newtonsoft.Json

Namespace Schedule.Rules
<DataContract>
Public Class FollowRule
    Inherits RuleBase

    Private _RuleNumber As RuleNumberEnum
    ''' <summary>
    ''' Assigns through the overridable RuleNumber property after base construction, because
    ''' RuleName and Summary are both derived from it.
    ''' </summary>
    Public Sub New(minMaxRuleNumber As RuleNumberEnum)
        MyBase.New()
        Me.RuleNumber = minMaxRuleNumber
    End Sub

    ''' <summary>
    ''' Leaves the rule number at the enum's default value and the settings unset until Settings is
    ''' first read.
    ''' </summary>
    Public Sub New()

    End Sub
    Overrides ReadOnly Property RuleName As String
        Get
            ' Computed on every read from the current RuleNumber, so it tracks later changes to
            ' the rule number.
            Return EnumDescription(RuleNumber)
        End Get
    End Property


    ''' <summary>
    ''' NotifyPropertyChanged here is Protected Friend, so code in this assembly can raise a
    ''' settings change that the owning rule then relays.
    ''' </summary>
    Public Class MinMaxSettings
        Implements INotifyPropertyChanged
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub


    End Class


    ''' <summary>
    ''' Because the field is declared WithEvents, each new object assigned to it moves the handler
    ''' to that object, so only the current settings instance reaches _Settings_PropertyChanged.
    ''' </summary>
    Private WithEvents _Settings As MinMaxSettings

    <DataMember()>
    Public Property Settings As MinMaxSettings
        Get
            ' Lazy creation means the getter never returns Nothing.
            If _Settings Is Nothing Then _Settings = New MinMaxSettings
            Return _Settings
        End Get
        Set(value As MinMaxSettings)
            ' MinMaxSettings does not override Equals, so this compares references. Reassigning
            ' the same instance raises nothing, while a different instance raises "Settings" even
            ' if its content is identical.
            If (_Settings Is Nothing OrElse Not _Settings.Equals(value)) Then
                _Settings = value
                NotifyPropertyChanged("Settings")
            End If

        End Set
    End Property

    ''' <summary>
    ''' Any property change inside the current settings object is reported as a change of Summary on
    ''' the rule.
    ''' </summary>
    Private Sub _Settings_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _Settings.PropertyChanged
        NotifyPropertyChanged("Summary")
    End Sub

    ''' <summary>
    ''' Malformed JSON makes DeserializeObject throw, and the exception is swallowed. A JSON null
    ''' yields Nothing and is skipped, so in both cases the existing settings are kept.
    ''' </summary>
    Public Overrides Sub SetSettings(value As String)
        Try
            Dim loadedSettings = JsonConvert.DeserializeObject(Of MinMaxSettings)(value)
            If loadedSettings IsNot Nothing Then
                Me.Settings = loadedSettings
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Overrides Function GetSettings() As String
        ' Reading Me.Settings creates the object first if it is absent, so the result is an
        ' object's JSON rather than "null".
        Return JsonConvert.SerializeObject(Me.Settings)

    End Function

    ''' <summary>
    ''' Copies the rule number and IsBreakable directly and the settings through a JSON round-trip.
    ''' The copy therefore owns a separate settings instance whose events do not reach the original.
    ''' </summary>
    Public Overrides Function GetCopy() As RuleBase
        Dim rule = New FollowRule(Me.RuleNumber) With {.IsBreakable = Me.IsBreakable}
        rule.SetSettings(Me.GetSettings)
        Return rule
    End Function

    Public Overrides Property RuleNumber As RuleNumberEnum
        Get
            Return _RuleNumber
        End Get
        Set(value As RuleNumberEnum)
            _RuleNumber = value
        End Set
    End Property

    Public Overrides ReadOnly Property Summary As String
        Get
            ' Every rule number falls through to Case Else, so Summary is an empty string.
            Select Case RuleNumber
                Case Else
                    Return ""
            End Select

        End Get

    End Property

End Class

Public Class StationRulesInformation
    Implements INotifyPropertyChanged
    Implements IScheduleElement

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Private _RulesReference As Integer

    ''' <summary>
    ''' Id of a particular rule
    ''' </summary>
    ''' <returns></returns>
    Public Property RulesReference As Integer
        Get
            Return _RulesReference
        End Get
        Set(value As Integer)
            ' An unchanged value raises nothing. A new value raises both RulesReference and the
            ' ElementReference alias, so listeners bound to either one refresh.
            If Not _RulesReference.Equals(value) Then
                _RulesReference = value
                NotifyPropertyChanged("RulesReference")
                NotifyPropertyChanged("ElementReference")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Id of a particular rule
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property ElementReference As Integer Implements IScheduleElement.ElementReference
        Get
            Return _RulesReference
        End Get

    End Property

    Private _StationId As Integer

    ''' <summary>
    ''' The id of the station that rules is assigned to
    ''' </summary>
    ''' <returns></returns>
    Public Property StationId As Integer Implements IScheduleElement.StationId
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

    Private _RulesName As String

    ''' <summary>
    ''' The name of the rule
    ''' </summary>
    ''' <returns></returns>
    Public Property RulesName As String
        Get
            Return _RulesName
        End Get
        Set(value As String)
            ' While the name is Nothing, any assignment, including Nothing, raises both
            ' notifications. After that, only a differing value does.
            If (_RulesName Is Nothing OrElse Not _RulesName.Equals(value)) Then
                _RulesName = value
                NotifyPropertyChanged("RulesName")
                NotifyPropertyChanged("ElementName")
            End If

        End Set
    End Property

    ''' <summary>
    ''' The name of the rule
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property ElementName As String Implements IScheduleElement.ElementName
        Get
            Return _RulesName
        End Get
    End Property

    ''' <summary>
    ''' Has no setter, so these rules always report that a default flag applies.
    ''' </summary>
    Private _HasIsDefault As Boolean = True

    ''' <summary>
    ''' Whether it makes sense to flag these rules as a default
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property HasIsDefault As Boolean Implements IScheduleElement.HasIsDefault
        Get
            Return _HasIsDefault
        End Get

    End Property

    Private _IsDefault As Boolean
    Public Property IsDefault As Boolean Implements IScheduleElement.IsDefault
        Get
            Return _IsDefault
        End Get
        Set(value As Boolean)
            If Not _IsDefault.Equals(value) Then
                _IsDefault = value
                NotifyPropertyChanged("IsDefault")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Has no setter, so these rules always report that they have no date range.
    ''' </summary>
    Private _HasDateRange As Boolean = False

    Public ReadOnly Property HasDateRange As Boolean Implements IScheduleElement.HasDateRange
        Get
            Return _HasDateRange
        End Get

    End Property

    Private _SecondaryInformation As String

    Public ReadOnly Property SecondaryInformation As String Implements IScheduleElement.SecondaryInformation
        Get
            Return _SecondaryInformation
        End Get
    End Property
End Class


End Namespace
