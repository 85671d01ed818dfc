' Looks up each test item in the media database by its title and artist, and gathers a result for
' every item that gets at least one hit, holding those hits as sorted child duplicates. One
' SearchMediaParams object is set up once, with most search fields turned off and every item type
' turned on. Inside the loop only its title and artist fields change before each awaited search,
' so the items are searched one after another. Params must be set before FindDuplicatesAsync runs,
' and the database comes from the constructor.
Imports System.Collections.ObjectModel
Imports System.Threading.Tasks

Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5

Public Class DuplicateMediaFinder

#Region "Public Properties"
    Public Property Params As FindDuplicateMediaParams

#End Region

#Region "Public Classes"

    Public Class FindDuplicateMediaParams
        ''' <summary>
        ''' Starts as an empty list, so a new Params gets past the null check, and
        ''' FindDuplicatesAsync returns Nothing until items are added.
        ''' </summary>
        Public TestItems As New List(Of FindDuplicateTestItem)
        Public StartId As Integer
        Public EndId As Integer
        Public AllowRemove As Boolean
        Public ItemTypes As List(Of MediaItemTypes)
        Public DuplicateSearchType As FindDuplicateTypeEnum
        Public DuplicateMatchType As FindDuplicateMatchTypeEnum

    End Class


    ''' <summary>
    ''' One candidate to check. A blank Title or Artist drops that field from the search, and Tag
    ''' reaches the result unchanged through the TestItem reference.
    ''' </summary>
    Public Class FindDuplicateTestItem
        Public Property Filename As String
        Public Property Title As String
        Public Property Duration As TimeSpan?
        Public Property Artist As String
        Public Property Tag As Object
    End Class


#End Region

#Region "Public Enums"
    ''' <summary>
    ''' Flag values, so All (3) is Artist (1) Or Title (2) and can be tested bit by bit.
    ''' </summary>
    <Flags>
    Public Enum FindDuplicateTypeEnum
        Title = 2
        Artist = 1
        All = Artist Or Title
    End Enum


    Public Enum FindDuplicateMatchTypeEnum
        Equals
        Contains
        StartsWith

    End Enum


#End Region

#Region "Private Variables"
    Private _myriadDatabase As MyriadDatabase

#End Region


    Sub New(myriadDatabase As MyriadDatabase,
            params As FindDuplicateMediaParams)
        _myriadDatabase = myriadDatabase
        Me.Params = params

    End Sub


    Public Async Function FindDuplicatesAsync() As Task(Of List(Of DuplicateMediaResult))

        If Params Is Nothing Then
            Throw New ArgumentNullException(NameOf(Params))
        End If

        Dim results As New List(Of DuplicateMediaResult)

        If Params?.TestItems Is Nothing Then
            Throw New ArgumentNullException(NameOf(Params))
        End If

        ' An empty list gives Nothing rather than an empty list, so callers must check for Nothing
        ' as well as for zero results.
        If Params.TestItems.Count = 0 Then
            Return Nothing
        End If

        Dim searchParams As New SearchMediaParams

        With searchParams
            .AdvancedMode = True

            .SearchAlbumTitle = False
            .SearchContentType = False
            .SearchEnding = False
            .SearchExternalReference = False
            .SearchIsSweeper = False
            .SearchItemDescription = False
            .SearchItemDescriptionAdvanced = False
            .SearchItemTypeAdverts = True
            .SearchItemTypeLinks = True
            .SearchItemTypeOthers = True
            .SearchItemTypeSongs = True
            .SearchMediaId = False
            .SearchMediaIdAdvanced = False
            .SearchNotesAdvanced = False
            .SearchOtherInfo = False
            .SearchTitles = False
            .UseSearchYearRange = False
        End With


        For Each testItem In Params.TestItems

            ' Both the switch and the value are reset on each pass. Because searchParams is
            ' shared, it would otherwise keep the previous item's title or artist.
            searchParams.SearchItemTitle = Not String.IsNullOrWhiteSpace(testItem.Title)

            If searchParams.SearchItemTitle Then
                searchParams.ItemTitle = testItem.Title
            Else
                searchParams.ItemTitle = Nothing
            End If


            searchParams.SearchArtistName = Not String.IsNullOrWhiteSpace(testItem.Artist)
            If searchParams.SearchArtistName Then
                searchParams.ArtistName = testItem.Artist
            Else
                searchParams.ArtistName = Nothing
            End If


            Dim searchResults = Await _myriadDatabase.Media.SearchMediaAsync(searchParams)

            ' A null result, or a search with no hits, adds nothing, so results can hold fewer
            ' entries than TestItems.
            If searchResults?.Items IsNot Nothing AndAlso searchResults.Items.Any Then

                Dim duplicateResult As New DuplicateMediaResult
                duplicateResult.TestItem = testItem
                duplicateResult.Title = testItem.Title

                If testItem.Duration.HasValue Then
                    duplicateResult.Duration = testItem.Duration.Value.RoundUpToSecond
                End If

                duplicateResult.ArtistNames = testItem.Artist
                ' The Duplicates setter below recomputes this count from the copied list, which
                ' has the same number of entries.
                duplicateResult.DuplicateCount = searchResults.Items.Count

                ' cast out he duplicates from the original item
                Dim tmpList As New List(Of DuplicateMediaResult)

                For Each item In searchResults.Items

                    Dim irItem As New DuplicateMediaResult
                    irItem.Title = item.ItemTitle
                    irItem.ArtistNames = item.ArtistNames
                    irItem.MediaId = item.MediaId
                    If item.MediaLength.HasLength Then
                        irItem.Duration = item.MediaLength.Length.RoundUpToSecond
                    End If

                    tmpList.Add(irItem)

                Next

                ' Sorted by Duration, with items of unknown length first, then by MediaId. For
                ' example, durations 3:10, none, 3:05 come out as none, 3:05, 3:10.
                duplicateResult.Duplicates = New ObservableCollection(Of DuplicateMediaResult)(tmpList _
                    .OrderBy(Function(d) d.Duration) _
                    .ThenBy(Function(d) d.MediaId))

                results.Add(duplicateResult)

            End If

        Next

        Return results

    End Function


End Class
