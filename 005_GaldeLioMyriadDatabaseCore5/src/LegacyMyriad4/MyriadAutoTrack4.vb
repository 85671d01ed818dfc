' Carries scheduling rules from a clock-level rule set into a station's rule settings and into a
' clock's category weightings. MergeClockRulesIntoStationRules walks songs and then links, copying
' category limits and then, optionally, attribute limits. It finishes with song style maxima,
' writing only onto criteria the station settings already hold for each key. ClockRulesSet stores
' every value as a RULES_MINMAXWEIGHT record keyed by category, attribute or style number. Its
' ReplaceClockWeightings rebuilds a clock's category weighting list from those same category
' records.
Option Explicit On
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadDatabaseCore5.Admin
Imports GaldeLio.MyriadDatabaseCore5.Schedule
Imports GaldeLio.MyriadDatabaseCore5.Schedule.Rules
Imports GaldeLio.MyriadMediaEngineCore5

Namespace LegacyMyriad4

    Partial Public Class MyriadAutoTrack4

        Private Const MV4_MAXIMUM_NUMBER_CATEGORIES As Integer = 64
        Private Const MV40_NUMBERATTRIBUTES As Integer = 3
        Private Const MV40_NUMBER_CUSTOMCOPYRIGHT As Integer = 3

        Private Const AT40_NUMBER_STYLES As Integer = 64
        Private Const AT40_NUMBER_CHARACTERISTICS As Integer = 5
        Private Const AT40_NUMBER_CHARACTERISTICS_TYPES As Integer = 6

        ''' <summary>
        ''' The flag gates only the Attribute1 to Attribute3 step. Category and style values are
        ''' merged on every call.
        ''' </summary>
        Public Shared Sub MergeClockRulesIntoStationRules(sourceClockRules As ClockRulesSet, destStationRules As StationRules, schedulePlusFeaturesEnabled As Boolean)
            With sourceClockRules
                Dim styleCriteria As Dictionary(Of Integer, PerAttributeCriteria)

                For Each loopFileTypeNum In {MyriadItemTypes.Songs, MyriadItemTypes.Links}

                    ' Each pass reads the dictionary for its own item type. A Nothing dictionary
                    ' skips the category step for that type but not the attribute step.
                    Dim categoryRules = If(loopFileTypeNum = MyriadItemTypes.Songs, .SongCategoriesWeightings, .LinkCategoriesWeightings)
                    If categoryRules IsNot Nothing Then
                        For Each loopCategory In categoryRules
                            Dim criteria As PerAttributeCriteria = Nothing
                            ' Only categories whose key already has station criteria are updated.
                            ' A clock category with no matching station entry is ignored rather
                            ' than added.
                            If destStationRules.Settings.GetAttributeTypeCriteria(loopFileTypeNum, AttributeTypeInfo.AttributesTypeEnum.Category).TryGetValue(loopCategory.Key, criteria) Then
                                With loopCategory.Value
                                    criteria.MinInRow = .Min
                                    criteria.MaxInRow = .Max
                                    criteria.Separation = .Separation
                                    criteria.Weighting = .Weight
                                End With
                            End If
                        Next
                    End If

                    ' Attribute limits apply only when the flag is set and AttributeMinMax has an
                    ' entry for this item type. Each attribute type is then checked on its own.
                    If schedulePlusFeaturesEnabled AndAlso .AttributeMinMax.ContainsKey(loopFileTypeNum) Then
                        For Each loopAttributeType In {AttributeTypeInfo.AttributesTypeEnum.Attribute1, AttributeTypeInfo.AttributesTypeEnum.Attribute2, AttributeTypeInfo.AttributesTypeEnum.Attribute3}
                            If .AttributeMinMax(loopFileTypeNum).ContainsKey(loopAttributeType) Then
                                Dim attributeCriteria As Dictionary(Of Integer, PerAttributeCriteria) = destStationRules.Settings.GetAttributeTypeCriteria(loopFileTypeNum, loopAttributeType)
                                If attributeCriteria IsNot Nothing Then
                                    Dim attributeRules As Dictionary(Of Integer, ClockRulesSet.RULES_MINMAXWEIGHT) = .AttributeMinMax(loopFileTypeNum)(loopAttributeType)
                                    For Each loopAttribute In attributeRules
                                        Dim criteria As PerAttributeCriteria = Nothing
                                        If attributeCriteria.TryGetValue(loopAttribute.Key, criteria) Then
                                            With loopAttribute.Value
                                                criteria.MinInRow = .Min
                                                criteria.MaxInRow = .Max
                                                criteria.Separation = .Separation
                                                ' Attribute weighting comes from Min, and the stored
                                                ' Weight is not used. For example, Min 2 gives
                                                ' weighting 1 and Min 0 gives 0, so only attributes
                                                ' with a required minimum end up weighted.
                                                criteria.Weighting = If(.Min > 0, 1, 0)
                                            End With
                                        End If
                                    Next
                                End If
                            End If
                        Next
                    End If
                Next

                ' Styles are looked up for songs only. Only MaxInRow and Weighting are assigned
                ' here, so Min and Separation on style criteria keep their earlier values.
                styleCriteria = destStationRules.Settings.GetAttributeTypeCriteria(MyriadItemTypes.Songs, AttributeTypeInfo.AttributesTypeEnum.Style)
                If styleCriteria IsNot Nothing Then
                    For Each loopStyle In .SongStyleMax
                        Dim criteria As PerAttributeCriteria = Nothing
                        If styleCriteria.TryGetValue(loopStyle.Key, criteria) Then
                            With loopStyle.Value
                                criteria.MaxInRow = .Max
                                ' Every style found in the station criteria gets weighting 1,
                                ' whatever its Weight field holds.
                                criteria.Weighting = 1
                            End With
                        End If
                    Next
                End If
            End With
        End Sub

        Public Class ClockRulesSet
            Public SongCategoriesWeightings As New Dictionary(Of Integer, RULES_MINMAXWEIGHT)
            Public LinkCategoriesWeightings As New Dictionary(Of Integer, RULES_MINMAXWEIGHT)
            ''' <summary>
            ''' Keys nest as item type, then attribute type, then attribute number, with one record
            ''' at the innermost level.
            ''' </summary>
            Public AttributeMinMax As New Dictionary(Of MyriadItemTypes, Dictionary(Of AttributeTypeInfo.AttributesTypeEnum, Dictionary(Of Integer, RULES_MINMAXWEIGHT)))
            Public SongStyleMax As New Dictionary(Of Integer, RULES_MINMAXWEIGHT)
            ''' <summary>
            ''' Min, Max and Separation feed MinInRow, MaxInRow and Separation on station criteria.
            ''' Weight is read only for categories.
            ''' </summary>
            Public Structure RULES_MINMAXWEIGHT
                Public Min As Integer
                Public Max As Integer
                Public Weight As Integer
                Public Separation As Integer
            End Structure


            Public Sub ReplaceClockWeightings(newClock As Clock)
                With newClock
                    ' Clearing first means the clock ends up with weightings only for categories
                    ' from this rule set, for both songs and links.
                    .Settings.CategoryWeightings.Clear()
                End With

                For Each loopFileTypeNum In {MyriadItemTypes.Songs, MyriadItemTypes.Links}

                    For Each loopCategory In If(loopFileTypeNum = MyriadItemTypes.Songs, SongCategoriesWeightings, LinkCategoriesWeightings)

                        ' A category needs both a positive Min and a positive Weight to get an
                        ' entry. For example, Min 1 with Weight 0 is dropped.
                        If loopCategory.Value.Min > 0 AndAlso loopCategory.Value.Weight > 0 Then
                            ' An existing entry matches when both its item type and its category
                            ' equal the current pair.
                            Dim criteria As AttributeWeighting = newClock.Settings.CategoryWeightings.FirstOrDefault(
                            Function(w) CInt(w.ItemType) = loopFileTypeNum And w.ItemCategory = loopCategory.Key)

                            If criteria Is Nothing Then
                                ' New entries are built with TimeSpan.Zero and added to the
                                ' clock's list before their weighting is set.
                                criteria = New AttributeWeighting(loopFileTypeNum, loopCategory.Key, TimeSpan.Zero)
                                newClock.Settings.CategoryWeightings.Add(criteria)
                            End If
                            ' The category Weight goes through ToRange with bounds 0 and this
                            ' entry's MaxAllowedWeighting before it is stored.
                            criteria.Weighting = ToRange(loopCategory.Value.Weight, 0, criteria.MaxAllowedWeighting)
                        End If
                    Next
                Next
            End Sub

        End Class
    End Class

End Namespace
