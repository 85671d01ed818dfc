Imports GaldeLio.Common5
Imports System.Runtime.Serialization
Imports Newtonsoft.Json

Namespace Schedule.Rules

    ''' <summary>
    ''' A min/max in a row (or tag maximum) rule for one attribute type. The limits themselves are
    ''' the station's <see cref="PerAttributeCriteria"/>; the rule says that they are checked and
    ''' whether they may be broken.
    ''' </summary>
    <DataContract>
    Public Class MinMaxRule
        Inherits RuleBase

        ''' <summary>
        ''' Holds the number given to the constructor; the parameterless constructor leaves it at 0,
        ''' which is NoRules, until RuleNumber is set.
        ''' </summary>
        Private _RuleNumber As RuleNumberEnum

        Public Sub New()
        End Sub

        Public Sub New(minMaxRuleNumber As RuleNumberEnum)
            MyBase.New()
            _RuleNumber = minMaxRuleNumber
        End Sub

        Public Overrides Property RuleNumber As RuleNumberEnum
            Get
                Return _RuleNumber
            End Get
            Set(value As RuleNumberEnum)
                ' Listeners are notified only when the number actually changes.
                If Not _RuleNumber.Equals(value) Then
                    _RuleNumber = value
                    NotifyPropertyChanged("RuleNumber")
                End If
            End Set
        End Property

        Public Overrides ReadOnly Property RuleName As String
            Get
                Return EnumFunctions.EnumDescription(RuleNumber)
            End Get
        End Property

        Public Overrides ReadOnly Property Summary As String
            Get
                Return ""
            End Get
        End Property

        Private _Settings As FollowRule.MinMaxSettings
        <DataMember>
        Public Property Settings As FollowRule.MinMaxSettings
            Get
                ' Created on first read, so GetSettings and GetCopy always serialise an object and
                ' never write JSON null.
                If _Settings Is Nothing Then _Settings = New FollowRule.MinMaxSettings
                Return _Settings
            End Get
            Set(value As FollowRule.MinMaxSettings)
                ' The first assignment always notifies; later ones notify only when Equals reports
                ' a difference from the current settings.
                If _Settings Is Nothing OrElse Not _Settings.Equals(value) Then
                    _Settings = value
                    NotifyPropertyChanged("Settings")
                End If
            End Set
        End Property

        Public Overrides Sub SetSettings(value As String)
            ' Text that is not JSON, or JSON null, leaves the current settings.
            Try
                Dim loadedSettings = JsonConvert.DeserializeObject(Of FollowRule.MinMaxSettings)(value)
                If loadedSettings IsNot Nothing Then Settings = loadedSettings
            Catch ex As Exception
            End Try
        End Sub

        Public Overrides Function GetSettings() As String
            Return JsonConvert.SerializeObject(Settings)
        End Function

        Public Overrides Function GetCopy() As RuleBase
            ' The rule number goes through the constructor and IsBreakable through the
            ' initializer.
            Dim copy As New MinMaxRule(RuleNumber) With {.IsBreakable = IsBreakable}
            ' A JSON round trip gives the copy its own deserialised settings object, so editing
            ' the copy's settings leaves this rule's settings unchanged.
            copy.SetSettings(GetSettings)
            Return copy
        End Function

    End Class

End Namespace
