Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadDatabaseCore5.Schedule.Rules
Imports Newtonsoft.Json

Namespace Schedule

    ''' <summary>
    ''' The per-attribute criteria of songs and links, by attribute type and attribute number. This
    ''' is what a <see cref="StationRules"/> stores as JSON in StationRules.Settings.
    ''' </summary>
    Public Class AllItemTypeCategoryCriteria

        Public Property Criteria As New Dictionary(Of MyriadItemTypes, Dictionary(Of AttributeTypeInfo.AttributesTypeEnum, Dictionary(Of Integer, PerAttributeCriteria)))

        ''' <summary>
        ''' The criteria of one attribute type, keyed by attribute number. The song and link variants
        ''' of the item types share one set; a missing set is created empty.
        ''' </summary>
        Public Function GetAttributeTypeCriteria(itemType As MyriadItemTypes, attributeType As AttributeTypeInfo.AttributesTypeEnum) As Dictionary(Of Integer, PerAttributeCriteria)
            SyncLock Criteria
                Dim byType As Dictionary(Of AttributeTypeInfo.AttributesTypeEnum, Dictionary(Of Integer, PerAttributeCriteria)) = Nothing
                If Not Criteria.TryGetValue(GetRulesItemType(itemType), byType) Then
                    byType = New Dictionary(Of AttributeTypeInfo.AttributesTypeEnum, Dictionary(Of Integer, PerAttributeCriteria))
                    Criteria.Add(GetRulesItemType(itemType), byType)
                End If
                Dim byNumber As Dictionary(Of Integer, PerAttributeCriteria) = Nothing
                If Not byType.TryGetValue(attributeType, byNumber) Then
                    byNumber = New Dictionary(Of Integer, PerAttributeCriteria)
                    byType.Add(attributeType, byNumber)
                End If
                Return byNumber
            End SyncLock
        End Function

        <JsonIgnore>
        Public ReadOnly Property SongCategoryCriteria As Dictionary(Of Integer, PerAttributeCriteria)
            Get
                Return GetAttributeTypeCriteria(MyriadItemTypes.Song, AttributeTypeInfo.AttributesTypeEnum.Category)
            End Get
        End Property

        <JsonIgnore>
        Public ReadOnly Property LinkCategoryCriteria As Dictionary(Of Integer, PerAttributeCriteria)
            Get
                Return GetAttributeTypeCriteria(MyriadItemTypes.Link, AttributeTypeInfo.AttributesTypeEnum.Category)
            End Get
        End Property

        ''' <summary>Song and Link for their plural, item and media variants; any other type as it is.</summary>
        Public Shared Function GetRulesItemType(itemType As MyriadItemTypes) As MyriadItemTypes
            Select Case itemType
                Case MyriadItemTypes.Songs, MyriadItemTypes.SongItem, MyriadItemTypes.DT_HybridSong, MyriadItemTypes.Media
                    Return MyriadItemTypes.Song
                Case MyriadItemTypes.Links, MyriadItemTypes.LinkItem
                    Return MyriadItemTypes.Link
                Case Else
                    Return itemType
            End Select
        End Function

    End Class

End Namespace
