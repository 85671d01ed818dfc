Imports GaldeLio.MyriadMediaEngineCore5

Namespace Schedule

    ''' <summary>
    ''' How many items of a type a station's category holds, split into those that may be
    ''' scheduled and those that may not, with their average lengths.
    ''' </summary>
    Public Class ItemCountStructure
        Public Property ItemType As MediaItemTypes
        Public Property ItemCategory As Integer
        ''' <summary>The category's station attribute; Nothing for media in a category the station lacks.</summary>
        Public Property AttributeInfo As StationAttribute
        Public Property SchedulableItemCount As Integer
        Public Property SchedulableAverageLength As TimeSpan
        Public Property NonSchedulableItemCount As Integer
        Public Property NonSchedulableAverageLength As TimeSpan

        Public Function GetAllItemsCount() As Integer
            Return SchedulableItemCount + NonSchedulableItemCount
        End Function
    End Class

End Namespace
