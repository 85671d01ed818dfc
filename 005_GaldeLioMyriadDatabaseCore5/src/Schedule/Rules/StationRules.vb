Imports GaldeLio.MyriadMediaEngineCore5
Imports Newtonsoft.Json

Namespace Schedule.Rules

    ''' <summary>
    ''' A named set of station rules (table StationRules): the criteria of every attribute, kept as
    ''' JSON in the Settings column, and the rule set of each song and link category, kept in
    ''' ScheduleRules with set type Standard and the rules reference as set reference.
    ''' </summary>
    Public Class StationRules
        Inherits StationRulesInformation

        Private _Settings As AllItemTypeCategoryCriteria
        Public Property Settings As AllItemTypeCategoryCriteria
            Get
                If _Settings Is Nothing Then _Settings = New AllItemTypeCategoryCriteria
                Return _Settings
            End Get
            Set(value As AllItemTypeCategoryCriteria)
                _Settings = value
                NotifyPropertyChanged("Settings")
            End Set
        End Property

        Public ReadOnly Property SongCategoriesRuleSet As New Dictionary(Of Integer, RuleSet)
        Public ReadOnly Property LinkCategoriesRuleSet As New Dictionary(Of Integer, RuleSet)

        ''' <summary>The rule set of a song or link category, or Nothing.</summary>
        Public Function GetRuleSet(itemType As MyriadItemTypes, categoryNumber As Integer) As RuleSet
            Dim sets As Dictionary(Of Integer, RuleSet)
            Select Case AllItemTypeCategoryCriteria.GetRulesItemType(itemType)
                Case MyriadItemTypes.Song
                    sets = SongCategoriesRuleSet
                Case MyriadItemTypes.Link
                    sets = LinkCategoriesRuleSet
                Case Else
                    Return Nothing
            End Select
            Dim found As RuleSet = Nothing
            sets.TryGetValue(categoryNumber, found)
            Return found
        End Function

        ''' <summary>The Settings column's text.</summary>
        Public Function GetSettingsJson() As String
            Return JsonConvert.SerializeObject(Settings)
        End Function

        ''' <summary>Loads the Settings column's text; text that is not JSON leaves empty criteria.</summary>
        Public Sub SetSettingsJson(value As String)
            Try
                Settings = If(JsonConvert.DeserializeObject(Of AllItemTypeCategoryCriteria)(If(value, "")), New AllItemTypeCategoryCriteria)
            Catch ex As JsonException
                Settings = New AllItemTypeCategoryCriteria
            End Try
        End Sub

    End Class

End Namespace
