Imports System.ComponentModel
Imports GaldeLio.MyriadMediaEngineCore5
Imports Prism.Commands

Partial Public Class SearchMediaParams

    ''' <summary>
    ''' What a search is for and how it is run stays through a filter reset: the text, the station,
    ''' the information read, the result limit, date-hour restrictions, the id range and the
    ''' most-rested order.
    ''' </summary>
    Private Shared ReadOnly KeptThroughReset As String() = {
        NameOf(BasicSearchText), NameOf(AttributesStationId), NameOf(AdditionalInfo), NameOf(LimitNumberOfResults),
        NameOf(BypassDateHourRestrictions), NameOf(DateHourRestrictionsDateUtc), NameOf(OverrideFirstMediaId), NameOf(OverrideLastMediaId),
        NameOf(SearchMediaIdAdvanced), NameOf(FirstMediaIdAdvanced), NameOf(LastMediaIdAdvanced),
        NameOf(UseOrderByMostRested), NameOf(OrderByMostRestedStationID), NameOf(OrderByMostRestedFromDateTimeUtc)}

    Private _ResetFiltersCommand As DelegateCommand
    ''' <summary>
    ''' Back to a basic search of the text in every field (ids, titles, artists, description, other
    ''' information) and every item type, with no advanced criterion, attribute or copyright
    ''' condition.
    ''' </summary>
    Public ReadOnly Property ResetFiltersCommand As DelegateCommand
        Get
            If _ResetFiltersCommand Is Nothing Then _ResetFiltersCommand = New DelegateCommand(AddressOf ResetFilters)
            Return _ResetFiltersCommand
        End Get
    End Property

    Private Sub ResetFilters()
        For Each name In _Values.Keys.Except(KeptThroughReset).ToList
            _Values.Remove(name)
        Next
        RequiredAttributes = New List(Of ItemAttribute)
        AlternativeAttributes = Nothing
        ForceItemTypes = Nothing
        Copyright = New MediaCopyright
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Nothing))
        SearchMediaId = True
        SearchTitles = True
        SearchArtists = True
        SearchItemDescription = True
        SearchOtherInfo = True
        SearchItemTypeSongs = True
        SearchItemTypeLinks = True
        SearchItemTypeAdverts = True
        SearchItemTypeOthers = True
    End Sub

End Class
