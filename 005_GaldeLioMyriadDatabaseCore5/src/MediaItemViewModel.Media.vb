Imports GaldeLio.Common5
Imports GaldeLio.MyriadMediaEngineCore5

''' <summary>
''' The media details the playout's grid and library read from a wrapped item: whether the slot
''' holds content, its id as text, lengths, hook and extro, types and which attributes it has.
''' Every one follows MediaItem, so the notification its setter raises covers them.
''' </summary>
Partial Public Class MediaItemViewModel

    ''' <summary>
    ''' Ordered so that every status above NoItem has content: NoItem is no item or an empty slot
    ''' (negative length), Offline an item whose media cannot be found.
    ''' </summary>
    Public Enum ContentStatusEnum
        NoItem
        Offline
        Available
    End Enum

    Public ReadOnly Property ContentStatus As ContentStatusEnum
        Get
            If _MediaItem Is Nothing OrElse _MediaItem.TotalLength < TimeSpan.Zero Then Return ContentStatusEnum.NoItem
            If _MediaItem.ContentExists = MediaItem.ContentExistsEnum.No Then Return ContentStatusEnum.Offline
            Return ContentStatusEnum.Available
        End Get
    End Property

    Public ReadOnly Property MediaIdString As String
        Get
            Return MediaId.ToInvariantString
        End Get
    End Property

    ''' <summary>The item's length; without an item, minus one second like an empty slot.</summary>
    Public ReadOnly Property TotalLength As TimeSpan
        Get
            Return If(_MediaItem?.TotalLength, TimeSpan.FromSeconds(-1))
        End Get
    End Property

    ''' <summary>Where the extro starts, the length a listener hears before the next item.</summary>
    Public ReadOnly Property Extro As TimeSpan
        Get
            Return If(_MediaItem?.Extro?.Start, TimeSpan.Zero)
        End Get
    End Property

    Public ReadOnly Property HasHook As Boolean
        Get
            Return _MediaItem?.Hook IsNot Nothing AndAlso _MediaItem.Hook.HasLength
        End Get
    End Property

    Public ReadOnly Property HasExtro As Boolean
        Get
            Return _MediaItem?.Extro IsNot Nothing AndAlso _MediaItem.Extro.HasLength
        End Get
    End Property

    Public ReadOnly Property ItemType As MediaItemTypes
        Get
            Return If(_MediaItem?.ItemType, CType(0, MediaItemTypes))
        End Get
    End Property

    ''' <summary>The item type under the log's numbering, which uses the same values.</summary>
    Public ReadOnly Property EquivalentItemType As MyriadItemTypes
        Get
            Return CType(ItemType, MyriadItemTypes)
        End Get
    End Property

    Public ReadOnly Property ContentType As MediaItem.ContentTypesEnum
        Get
            Return If(_MediaItem?.ContentType, MediaItem.ContentTypesEnum.AudioFile)
        End Get
    End Property

    Public ReadOnly Property HasTypeAttribute As Boolean
        Get
            Return TypeAttribute IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property HasGenderAttribute As Boolean
        Get
            Return GenderAttribute IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property HasEraAttribute As Boolean
        Get
            Return EraAttribute IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property HasTagAttributes As Boolean
        Get
            Return TagAttributes IsNot Nothing AndAlso TagAttributes.Count > 0
        End Get
    End Property

End Class
