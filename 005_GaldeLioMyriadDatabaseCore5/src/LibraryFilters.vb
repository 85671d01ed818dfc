''' <summary>
''' The filters a library list applies.
''' </summary>
Public NotInheritable Class LibraryFilters

    Private Sub New()
    End Sub

    ''' <summary>Which kinds of favourite sets a favourites list takes.</summary>
    <Flags>
    Public Enum FilterFeatures
        None = 0
        Favourites_Personal = 1
        Favourites_Shared = 2
        Favourites_Network = 4
        Favourites_All = Favourites_Personal Or Favourites_Shared Or Favourites_Network
    End Enum

    ''' <summary>True when the features take sets of the type.</summary>
    Public Shared Function Includes(features As FilterFeatures, setType As DbCoreShared.FavouritesTypeEnum) As Boolean
        Select Case setType
            Case DbCoreShared.FavouritesTypeEnum.Personal
                Return (features And FilterFeatures.Favourites_Personal) <> 0
            Case DbCoreShared.FavouritesTypeEnum.Shared
                Return (features And FilterFeatures.Favourites_Shared) <> 0
            Case DbCoreShared.FavouritesTypeEnum.Network
                Return (features And FilterFeatures.Favourites_Network) <> 0
            Case Else
                Return False
        End Select
    End Function

End Class
