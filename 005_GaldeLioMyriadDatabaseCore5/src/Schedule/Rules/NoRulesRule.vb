Imports GaldeLio.Common5
Imports System.Runtime.Serialization

Namespace Schedule.Rules

    ''' <summary>
    ''' Written as the only row of a rule set that overrides the defaults with no rules at all, so
    ''' that the override is kept in the ScheduleRules table. It has no settings.
    ''' </summary>
    <DataContract>
    Public Class NoRulesRule
        Inherits RuleBase

        Public Overrides Property RuleNumber As RuleNumberEnum
            Get
                Return RuleNumberEnum.NoRules
            End Get
            Set(value As RuleNumberEnum)
                ' Always NoRules.
            End Set
        End Property

        Public Overrides ReadOnly Property RuleName As String
            Get
                Return EnumFunctions.EnumDescription(RuleNumberEnum.NoRules)
            End Get
        End Property

        Public Overrides ReadOnly Property Summary As String
            Get
                Return ""
            End Get
        End Property

        Public Overrides Sub SetSettings(value As String)
            ' A NoRules row carries no settings.
        End Sub

        Public Overrides Function GetSettings() As String
            Return ""
        End Function

        Public Overrides Function GetCopy() As RuleBase
            Return New NoRulesRule With {.IsBreakable = IsBreakable}
        End Function

    End Class

End Namespace
