' Decides which scheduling rules can be offered for an item type, and turns a chosen entry into a
' concrete rule object. GetAvailableRules builds an ordered list of AvailableRuleItem descriptors,
' labels each with category text and numbers them by position. GetNewRule then takes one of those
' descriptors and creates the matching SeparationRule, MinMaxRule or FollowRule. Entries that
' belong to the extended feature set take the caller's flag as IsEnabled. When that flag is False
' they stay in the list but are marked disabled.
Imports GaldeLio.MyriadMediaEngineCore5

Namespace Schedule.Rules
    Public Class AvailableRules
        ''' <summary>
        ''' Only Link and DT_HybridSong produce entries; any other item type returns an empty list,
        ''' not Nothing.
        ''' </summary>
        Public Shared Function GetAvailableRules(itemType As MyriadItemTypes, schedulePlusFeaturesEnabled As Boolean) As List(Of AvailableRuleItem)
            Dim l As New List(Of AvailableRuleItem)
            With l
                Select Case itemType
                    Case MyriadItemTypes.Link
                        ' Entries built without the flag use the one-argument constructor and stay
                        ' enabled, so separation and tag max rules are offered whatever
                        ' schedulePlusFeaturesEnabled is.
                        .Add(New AvailableRuleItem(RuleBase.RuleNumberEnum.LinkSeparation) With {.CategoryDescription = "Link Rules"})
                        .Add(New AvailableRuleItem(RuleBase.RuleNumberEnum.LinkTypeMinMaxSep, schedulePlusFeaturesEnabled) With {.CategoryDescription = "Type Rules"})
                        .Add(New AvailableRuleItem(RuleBase.RuleNumberEnum.LinkTypeFollow, schedulePlusFeaturesEnabled) With {.CategoryDescription = "Type Rules"})
                        .Add(New AvailableRuleItem(RuleBase.RuleNumberEnum.LinkGenderMinMaxSep, schedulePlusFeaturesEnabled) With {.CategoryDescription = "Gender Rules"})
                        .Add(New AvailableRuleItem(RuleBase.RuleNumberEnum.LinkGenderFollow, schedulePlusFeaturesEnabled) With {.CategoryDescription = "Gender Rules"})
                        .Add(New AvailableRuleItem(RuleBase.RuleNumberEnum.LinkEraMinMaxSep, schedulePlusFeaturesEnabled) With {.CategoryDescription = "Era Rules"})
                        .Add(New AvailableRuleItem(RuleBase.RuleNumberEnum.LinkEraFollow, schedulePlusFeaturesEnabled) With {.CategoryDescription = "Era Rules"})
                        .Add(New AvailableRuleItem(RuleBase.RuleNumberEnum.LinkTagMax) With {.CategoryDescription = "Tag Rules"})
                    ' Follows the link layout but splits separation into title and artist rules,
                    ' each with an adjacent-day variant that depends on the flag.
                    Case MyriadItemTypes.DT_HybridSong
                        .Add(New AvailableRuleItem(RuleBase.RuleNumberEnum.SongTitleSeparation) With {.CategoryDescription = "Song Title Rules"})
                        .Add(New AvailableRuleItem(RuleBase.RuleNumberEnum.SongTitleAdjacentDaySeparation, schedulePlusFeaturesEnabled) With {.CategoryDescription = "Song Title Rules"})
                        .Add(New AvailableRuleItem(RuleBase.RuleNumberEnum.SongArtistSeparation) With {.CategoryDescription = "Artist Rules"})
                        .Add(New AvailableRuleItem(RuleBase.RuleNumberEnum.SongArtistAdjacentDaySeparation, schedulePlusFeaturesEnabled) With {.CategoryDescription = "Artist Rules"})
                        .Add(New AvailableRuleItem(RuleBase.RuleNumberEnum.SongTypeMinMaxSep, schedulePlusFeaturesEnabled) With {.CategoryDescription = "Type Rules"})
                        .Add(New AvailableRuleItem(RuleBase.RuleNumberEnum.SongTypeFollow, schedulePlusFeaturesEnabled) With {.CategoryDescription = "Type Rules"})
                        .Add(New AvailableRuleItem(RuleBase.RuleNumberEnum.SongGenderMinMaxSep, schedulePlusFeaturesEnabled) With {.CategoryDescription = "Gender Rules"})
                        .Add(New AvailableRuleItem(RuleBase.RuleNumberEnum.SongGenderFollow, schedulePlusFeaturesEnabled) With {.CategoryDescription = "Gender Rules"})
                        .Add(New AvailableRuleItem(RuleBase.RuleNumberEnum.SongEraMinMaxSep, schedulePlusFeaturesEnabled) With {.CategoryDescription = "Era Rules"})
                        .Add(New AvailableRuleItem(RuleBase.RuleNumberEnum.SongEraFollow, schedulePlusFeaturesEnabled) With {.CategoryDescription = "Era Rules"})
                        .Add(New AvailableRuleItem(RuleBase.RuleNumberEnum.SongTagMax) With {.CategoryDescription = "Tag Rules"})
                End Select
            End With
            ' SortIndex records the order of insertion. For Link, LinkSeparation gets 0 and
            ' LinkTagMax gets 7; for DT_HybridSong the 11 entries run from 0 to 10, ending at
            ' SongTagMax.
            For idx As Integer = 0 To l.Count - 1
                l(idx).SortIndex = idx
            Next
            Return l
        End Function

        ''' <summary>
        ''' Chooses the rule class by rule family; IsEnabled is not checked, so a disabled entry
        ''' still yields a rule.
        ''' </summary>
        Public Shared Function GetNewRule(basedOnRule As AvailableRuleItem) As RuleBase
            ' A Nothing descriptor returns Nothing rather than throwing.
            If basedOnRule Is Nothing Then Return Nothing
            Select Case basedOnRule.RuleNumber
                ' Also accepts separation numbers such as SongSeparation and SongAlbumSeparation
                ' that GetAvailableRules never offers, so descriptors created directly with them
                ' still map.
                Case RuleBase.RuleNumberEnum.LinkSeparation,
                     RuleBase.RuleNumberEnum.SongSeparation,
                     RuleBase.RuleNumberEnum.SongTitleSeparation,
                     RuleBase.RuleNumberEnum.SongTitleAdjacentDaySeparation,
                     RuleBase.RuleNumberEnum.SongArtistSeparation,
                     RuleBase.RuleNumberEnum.SongArtistAdjacentDaySeparation,
                     RuleBase.RuleNumberEnum.SongArtistGroupSeparation,
                     RuleBase.RuleNumberEnum.SongArtistGroupAdjacentDaySeparation,
                     RuleBase.RuleNumberEnum.SongAlbumSeparation
                    Return New SeparationRule(basedOnRule.RuleNumber)
                ' Tag max rules share MinMaxRule with the min/max separation rules for type,
                ' gender and era.
                Case RuleBase.RuleNumberEnum.LinkTagMax,
                     RuleBase.RuleNumberEnum.LinkTypeMinMaxSep,
                     RuleBase.RuleNumberEnum.LinkGenderMinMaxSep,
                     RuleBase.RuleNumberEnum.LinkEraMinMaxSep,
                     RuleBase.RuleNumberEnum.SongTypeMinMaxSep,
                     RuleBase.RuleNumberEnum.SongGenderMinMaxSep,
                     RuleBase.RuleNumberEnum.SongEraMinMaxSep,
                     RuleBase.RuleNumberEnum.SongTagMax
                    Return New MinMaxRule(basedOnRule.RuleNumber)
                Case RuleBase.RuleNumberEnum.LinkTypeFollow,
                     RuleBase.RuleNumberEnum.LinkGenderFollow,
                     RuleBase.RuleNumberEnum.LinkEraFollow,
                     RuleBase.RuleNumberEnum.SongTypeFollow,
                     RuleBase.RuleNumberEnum.SongGenderFollow,
                     RuleBase.RuleNumberEnum.SongEraFollow
                    Return New FollowRule(basedOnRule.RuleNumber)
                ' Any rule number not listed above returns Nothing, so callers must allow for
                ' getting no rule back.
                Case Else
                    Return Nothing
            End Select
        End Function

    End Class

    Public Class AvailableRuleItem
        ''' <summary>
        ''' Sets only IsEnabled, leaving RuleNumber at the enum's default value and Description as
        ''' Nothing.
        ''' </summary>
        Public Sub New()
            IsEnabled = True
        End Sub
        Public Sub New(ruleNumber As RuleBase.RuleNumberEnum)
            IsEnabled = True
            Me.RuleNumber = ruleNumber
            ' Description comes from EnumFunctions.EnumDescription for the rule number;
            ' CategoryDescription and SortIndex are left for the caller to set, as
            ' GetAvailableRules does.
            Me.Description = EnumFunctions.EnumDescription(ruleNumber)
        End Sub
        Public Sub New(ruleNumber As RuleBase.RuleNumberEnum, isEnabled as Boolean)
            ' Chains to the one-argument constructor first so RuleNumber and Description are
            ' filled in, then replaces its default True enabled state.
            Me.New(ruleNumber)
            Me.IsEnabled = isEnabled
        End Sub
        Public Property RuleNumber As RuleBase.RuleNumberEnum
        Public Property Description As String
        Public Property CategoryDescription As String
        Public Property SortIndex As Integer
        Public Property IsEnabled As Boolean
    End Class
End Namespace
