Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Transactions
Imports GaldeLio.Common5
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadDatabaseCore5.Schedule.Rules
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadSettings5
Imports CsvHelper
Imports LinqToTwitter
Imports Microsoft.Win32

Namespace Schedule

    Partial Public Class Scheduler
        Implements INotifyPropertyChanged


#Region "Create"

#Region "Rule Checks"
        Private Sub FillCategoryItemFromRecordset(ByVal item As CategoryItem, ByVal reader As SqlDataReader, attributesStationId As Integer, destinationDateTimeUtc As Date?, generator As Random, silentMode As Boolean)
            'CAUTION - DO NOT EDIT THIS WITHOUT CHECKING PRELOADEDITEMS INFORMATION IN CategoryItem class
            'If you add any extra items for Intended Schedule - modify DT
            'This is a High Speed version
            item.MediaInfo = New MediaItemInfo()
            With item.MediaInfo
                .MediaId = SafeItem(Of Integer)(reader, "MediaId", 0)
                .ItemTitleId = SafeItem(Of Integer)(reader, "ItemTitleId", 0)
                .AlbumId = SafeItem(Of Integer)(reader, "AlbumId", 0)

                Dim year As Short = SafeItem(Of Short)(reader, "FirstReleaseYear", 0)
                If year > 0 Then .FirstReleaseYear = year

                Dim allArtists As String = SafeItem(reader, "AllArtists", "")
                If allArtists > "" Then
                    If allArtists.StartsWith("<", StringComparison.InvariantCultureIgnoreCase) Then
                        Dim xMediaArtists As XElement = XElement.Parse(allArtists)
                        For Each mediaArtistElement In xMediaArtists.Descendants(XName.Get("a", ""))
                            Try
                                Dim mediaArtist As Integer = mediaArtistElement.<i>.Value
                                .ArtistIds.Add(mediaArtist)
                            Catch ex As Exception
                                'Nothing
                            End Try
                        Next
                    Else
                        Dim mediaArtists As String()
                        mediaArtists = allArtists.Split(","c)

                        For Each mediaArtistString In mediaArtists
                            Try
                                Dim mediaArtist As Integer = Convert.ToInt32(mediaArtistString)
                                .ArtistIds.Add(mediaArtist)
                            Catch ex As Exception
                                'Nothing
                            End Try
                        Next
                    End If
                End If

                Dim PerStationAttrs As String = SafeItem(reader, "PerStationAttrs", "")
                If PerStationAttrs > "" Then
                    Dim xPerStationAttrs As XElement = XElement.Parse(PerStationAttrs)
                    For Each psaElement In xPerStationAttrs.Descendants(XName.Get("a", ""))
                        Try
                            Dim stationId As Integer = psaElement.<s>.Value
                            Dim attrType As Integer = psaElement.<t>.Value
                            Dim attrNum As Integer = psaElement.<i>.Value
                            Dim attrName As Integer = psaElement.<n>.Value
                            Dim itemAttribute As New ItemAttribute(stationId, attrType, attrNum, attrName)
                            .ItemAttributes.Add(itemAttribute)
                        Catch ex As Exception
                            'Nothing
                        End Try
                    Next
                End If

                Dim itemStartDate As DateTime = SafeItem(Of DateTime)(reader, "StartDateUtc", Nothing)
                If itemStartDate > Nothing Then
                    .StartDateTime = itemStartDate
                End If
                Dim tmpDate As DateTime = SafeItem(Of DateTime)(reader, "EndDateUtc", Nothing)
                If tmpDate > Nothing Then
                    .EndDateTime = tmpDate
                End If

                Dim tmp As MediaItem.ContentTypesEnum = SafeItem(Of MediaItem.ContentTypesEnum)(reader, "MediaContentType", Nothing)
                Select Case tmp
                    Case MediaItem.ContentTypesEnum.MediaListAll, MediaItem.ContentTypesEnum.MediaListRotate, MediaItem.ContentTypesEnum.MediaListRandom
#Region "Spot or Music"
                        Dim tmpMedia As MediaItem = GetOrReadMediaItemFromCache(.MediaId, attributesStationId, silentMode)
                        If tmpMedia IsNot Nothing Then
                            Using selfAndRelated As New MediaList(tmpMedia.GetSelfAndRelatedAsFlattened(generator, destinationDateTimeUtc), False)
                                If selfAndRelated.Items.Count > 0 Then
                                    Dim summary As MediaItem = selfAndRelated.SummaryMediaItem
                                    .MediaStart = summary.MediaLength.Start
                                    Dim len As TimeSpan = summary.MediaLength.Length

                                    .MediaStart = summary.MediaLength.Start
                                    .MediaEnd = summary.MediaLength.End

                                    .IntroStart = summary.Intro.Start
                                    .IntroEnd = summary.Intro.End

                                    .ExtroStart = summary.Extro.Start
                                    .TimeStretchOption = summary.TimeStretchOption
                                    .Ending = summary.Ending
                                    .HasLoops = summary.HasLoops
                                End If
                            End Using
                        End If
#End Region
                    Case Else
                        .MediaStart = TimeSpan.FromSeconds(SafeItem(Of Double)(reader, "MediaStart", 0))
                        Dim len As Double = SafeItem(Of Double)(reader, "MediaLength", 0)
                        .MediaStart = TimeSpan.FromSeconds(SafeItem(Of Double)(reader, "MediaStart", 0))
                        .MediaEnd = TimeSpan.FromSeconds(SafeItem(Of Double)(reader, "MediaEnd", len))

                        .IntroStart = TimeSpan.FromSeconds(SafeItem(Of Double)(reader, "IntroStart", 0))
                        .IntroEnd = TimeSpan.FromSeconds(SafeItem(Of Double)(reader, "IntroEnd", 0))

                        .ExtroStart = TimeSpan.FromSeconds(SafeItem(Of Double)(reader, "ExtroStart", 0))
                        .TimeStretchOption = SafeItem(Of Integer)(reader, "TimeStretchOption", 0)
                        .Ending = SafeItem(Of MediaItem.MediaEndingEnum)(reader, "Ending", Nothing)
                End Select

            End With
        End Sub




        Private Function CheckItemAttributeGoals(ByVal itemType As MyriadItemTypes, ByVal rule As Rules.RuleBase, ByVal currentRules As StationRules, ByVal item As LogItem,
                                                 ByVal selectedCatItem As CategoryItem, ByVal prevInfo As AdjacentItemsInfo, ByVal nextInfo As AdjacentItemsInfo, ByVal schedulePlusMode As Boolean) As RejectedItem

            Dim attrType As AttributeTypeInfo.AttributesTypeEnum = CType((rule.RuleNumber Mod 10000) \ 100, AttributeTypeInfo.AttributesTypeEnum)
            If attrType <> AttributeTypeInfo.AttributesTypeEnum.Tag Then
                Dim key As Integer = 1 + attrType
                If (schedulePlusMode = False AndAlso (attrType = AttributeTypeInfo.AttributesTypeEnum.Genre Or attrType = AttributeTypeInfo.AttributesTypeEnum.Mood Or attrType = AttributeTypeInfo.AttributesTypeEnum.Supertag)) OrElse
                   (item IsNot Nothing AndAlso item.Information(key) > 0) Then
                    Return Nothing
                End If
            End If

            Dim itemAttrCatsList As List(Of Integer) = selectedCatItem.MediaInfo.ItemAttributes.Where(Function(ia) ia.AttributeType = attrType AndAlso ia.StationId = _StationId).Select(Function(a) a.AttributeNumber).ToList()
            If itemAttrCatsList Is Nothing OrElse itemAttrCatsList.Count = 0 Then
                Return Nothing
            End If

            Dim attrTypeCriteria As Dictionary(Of Integer, Rules.PerAttributeCriteria) = currentRules?.Settings?.GetAttributeTypeCriteria(itemType, attrType)
            If attrTypeCriteria Is Nothing Then
                Return Nothing
            End If

            Dim itemCriteria As New Dictionary(Of Integer, PerAttributeCriteria)
            For Each attrNumber As Integer In itemAttrCatsList
                Dim itemSettings As PerAttributeCriteria = Nothing
                If attrNumber > 0 AndAlso attrTypeCriteria.TryGetValue(attrNumber, itemSettings) AndAlso Not itemCriteria.ContainsKey(attrNumber) Then
                    itemCriteria.Add(attrNumber, itemSettings)
                End If
            Next

            If prevInfo IsNot Nothing AndAlso attrType = AttributeTypeInfo.AttributesTypeEnum.Tag Then
                'New ones first 
                For Each itemAttrSet As KeyValuePair(Of Integer, PerAttributeCriteria) In itemCriteria
                    Dim prevTagsInARow As AdjacentItemAttributeInfo = prevInfo.TagsInARow(itemAttrSet.Key)
                    Dim nextTagsInARow As AdjacentItemAttributeInfo = If(nextInfo Is Nothing, Nothing, nextInfo.TagsInARow(itemAttrSet.Key))
                    Dim TotalAttrInARow = 0
                    If prevTagsInARow.Count > 0 Then TotalAttrInARow += prevTagsInARow.Count
                    TotalAttrInARow += 1
                    If nextTagsInARow IsNot Nothing AndAlso nextTagsInARow.Count > 0 Then TotalAttrInARow += nextTagsInARow.Count
                    If itemAttrSet.Value.MaxInRow > 0 AndAlso TotalAttrInARow > itemAttrSet.Value.MaxInRow Then
                        If Not rule.IsBreakable Then
                            selectedCatItem.AlreadyHardRejected = True
                        End If
                        Dim ruleNumber As RuleBase.RuleNumberEnum
                        Select Case itemType
                            Case MyriadItemTypes.LinkItem
                                ruleNumber = RuleBase.RuleNumberEnum.LinkTagMax
                            Case MyriadItemTypes.SongItem
                                ruleNumber = RuleBase.RuleNumberEnum.SongTagMax
                        End Select
                        Return New RejectedItem(_StationId, itemType, selectedCatItem.MediaInfo.MediaId, ruleNumber, 0, itemAttrSet.Key) With {
                            .RuleReason = 2
                        }
                    End If
                Next
                Return Nothing
            Else

                Dim firstOrDefault As KeyValuePair(Of Integer, PerAttributeCriteria) = itemCriteria.FirstOrDefault(Function(c) c.Value.MaxInRow = 0 Or c.Value.Weighting = 0)
                If firstOrDefault.Key > 0 Then
                    If Not rule.IsBreakable Then
                        selectedCatItem.AlreadyHardRejected = True
                    End If
                    Dim ruleNumber As RuleBase.RuleNumberEnum
                    Select Case itemType
                        Case MyriadItemTypes.LinkItem
                            ruleNumber = 300000
                        Case MyriadItemTypes.SongItem
                            ruleNumber = 700000
                    End Select
                    Return New RejectedItem(_StationId, itemType, selectedCatItem.MediaInfo.MediaId, ruleNumber + attrType * 100 + 10 + 2, 0, firstOrDefault.Key) With {
                        .RuleReason = 8
                    }
                ElseIf prevInfo Is Nothing Then
                    Return Nothing
                Else
                    Dim prevAttrInARow As AdjacentItemAttributeInfo = prevInfo.AttributeInARow(attrType)
                    Dim prevAttrNumber As Integer = prevAttrInARow.AttributeNumber
                    Dim nextAttrInARow As AdjacentItemAttributeInfo = If(nextInfo Is Nothing, Nothing, nextInfo.AttributeInARow(attrType))
                    Dim nextAttrNumber As Integer = If(nextAttrInARow Is Nothing, 0, nextAttrInARow.AttributeNumber)
                    Dim prevItemSettings As PerAttributeCriteria = Nothing
                    'NEW ONES FIRST 
                    If prevAttrNumber > 0 AndAlso attrTypeCriteria.TryGetValue(prevAttrNumber, prevItemSettings) Then
                        If itemAttrCatsList.Contains(prevAttrNumber) Then
                            If prevItemSettings.MinInRow > 0 AndAlso prevAttrInARow.Count < prevItemSettings.MinInRow Then
                                Return Nothing
                            End If
                            Dim totalPrevNextCount As Integer = 0
                            If prevAttrInARow.Count > 0 Then totalPrevNextCount += prevAttrInARow.Count
                            totalPrevNextCount += 1
                            If (nextAttrNumber = prevAttrNumber AndAlso nextAttrInARow.Count > 0) Then totalPrevNextCount += nextAttrInARow.Count
                            If prevItemSettings.MaxInRow > 0 AndAlso totalPrevNextCount > prevItemSettings.MaxInRow Then
                                If Not rule.IsBreakable Then
                                    selectedCatItem.AlreadyHardRejected = True
                                End If
                                Dim ruleNumber As RuleBase.RuleNumberEnum
                                Select Case itemType
                                    Case MyriadItemTypes.LinkItem
                                        ruleNumber = 300000
                                    Case MyriadItemTypes.SongItem
                                        ruleNumber = 700000
                                End Select
                                Return New RejectedItem(_StationId, itemType, selectedCatItem.MediaInfo.MediaId, ruleNumber + attrType * 100 + 10 + 2, 0, prevAttrNumber) With {
                                    .RuleReason = 2
                                }
                            End If
                            Return Nothing
                        End If

                        If prevItemSettings.MinInRow > 0 AndAlso prevAttrInARow.Count < prevItemSettings.MinInRow Then
                            If Not rule.IsBreakable Then
                                selectedCatItem.AlreadyHardRejected = True
                            End If
                            Dim ruleNumber As RuleBase.RuleNumberEnum
                            Select Case itemType
                                Case MyriadItemTypes.LinkItem
                                    ruleNumber = 300000
                                Case MyriadItemTypes.SongItem
                                    ruleNumber = 700000
                            End Select
                            Return New RejectedItem(_StationId, itemType, selectedCatItem.MediaInfo.MediaId, ruleNumber + attrType * 100 + 10 + 2, 0, prevAttrNumber) With {
                                .RuleReason = 1
                            }
                        End If
                    End If

                    Dim nextItemSettings As PerAttributeCriteria = Nothing
                    If nextAttrNumber > 0 AndAlso attrTypeCriteria.TryGetValue(nextAttrNumber, nextItemSettings) Then
                        If itemAttrCatsList.Contains(nextAttrNumber) Then
                            Dim totalNextCount As Integer = 0
                            If nextAttrInARow.Count > 0 Then totalNextCount += nextAttrInARow.Count
                            totalNextCount += 1
                            If nextItemSettings.MaxInRow > 0 AndAlso totalNextCount > nextItemSettings.MaxInRow Then
                                If Not rule.IsBreakable Then
                                    selectedCatItem.AlreadyHardRejected = True
                                End If
                                Dim ruleNumber As RuleBase.RuleNumberEnum
                                Select Case itemType
                                    Case MyriadItemTypes.LinkItem
                                        ruleNumber = 300000
                                    Case MyriadItemTypes.SongItem
                                        ruleNumber = 700000
                                End Select
                                Return New RejectedItem(_StationId, itemType, selectedCatItem.MediaInfo.MediaId, ruleNumber + attrType * 100 + 10 + 2, 0, nextAttrNumber) With {
                                    .RuleReason = 2
                                }
                            Else
                                Return Nothing
                            End If
                        End If
                    End If

                    If schedulePlusMode Then 'New Method around Separation
                        Dim prevAttrSeparationList As Dictionary(Of Integer, AdjacentItemAttributeInfo) = prevInfo.AttributeSeparation(attrType)
                        Dim nextAttrSeparationList As Dictionary(Of Integer, AdjacentItemAttributeInfo) = If(nextInfo Is Nothing, Nothing, nextInfo.AttributeSeparation(attrType))
                        For Each itemAttrSet As KeyValuePair(Of Integer, PerAttributeCriteria) In itemCriteria
                            Dim attributeNumber As Integer = itemAttrSet.Key
                            If attributeNumber <= 0 Then Continue For

                            Dim attrInfo As AdjacentItemAttributeInfo = Nothing
                            If prevAttrSeparationList.TryGetValue(attributeNumber, attrInfo) Then
                                If attrInfo.Count > 0 AndAlso attrInfo.Count < itemAttrSet.Value.Separation Then
                                    If Not rule.IsBreakable Then
                                        selectedCatItem.AlreadyHardRejected = True
                                    End If
                                    Dim ruleNumber As RuleBase.RuleNumberEnum
                                    Select Case itemType
                                        Case MyriadItemTypes.LinkItem
                                            ruleNumber = 300000
                                        Case MyriadItemTypes.SongItem
                                            ruleNumber = 700000
                                    End Select
                                    Return New RejectedItem(_StationId, itemType, selectedCatItem.MediaInfo.MediaId, ruleNumber + attrType * 100 + 10 + 2, 0, attributeNumber, attrInfo.Count, Nothing) With {
                                        .RuleReason = 4
                                    }
                                End If
                            End If

                            attrInfo = Nothing
                            If nextAttrSeparationList IsNot Nothing AndAlso nextAttrSeparationList.TryGetValue(attributeNumber, attrInfo) Then
                                If attrInfo.Count > 0 AndAlso attrInfo.Count < itemAttrSet.Value.Separation Then
                                    If Not rule.IsBreakable Then
                                        selectedCatItem.AlreadyHardRejected = True
                                    End If
                                    Dim ruleNumber As RuleBase.RuleNumberEnum
                                    Select Case itemType
                                        Case MyriadItemTypes.LinkItem
                                            ruleNumber = 300000
                                        Case MyriadItemTypes.SongItem
                                            ruleNumber = 700000
                                    End Select
                                    Return New RejectedItem(_StationId, itemType, selectedCatItem.MediaInfo.MediaId, ruleNumber + attrType * 100 + 10 + 3, 0, attributeNumber, attrInfo.Count, Nothing) With {
                                        .RuleReason = 4
                                    }
                                End If
                            End If
                        Next
                    End If


                    Return Nothing
                End If
            End If
        End Function

#End Region


#End Region


    End Class

End Namespace
