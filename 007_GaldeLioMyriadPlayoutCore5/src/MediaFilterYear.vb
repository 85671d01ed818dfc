' Year filter tagged with a media item type. The base year filter always receives the Unknown
' database type, and the media type is kept in ItemType.
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadDatabaseCore5

Public Class MediaFilterYear
  Inherits FilterYear

#Region " Properties "

  Private _ItemType As MediaItemTypes
  Public ReadOnly Property ItemType As MediaItemTypes
    Get
      Return _ItemType
    End Get
  End Property

#End Region

#Region " Constructors "

  Public Sub New()
    MyBase.New()
  End Sub

  Public Sub New(caption As String, year As Short, itemType As MediaItemTypes)
    MyBase.New(caption, year, MyriadItemTypes.Unknown)
    _ItemType = itemType
  End Sub

#End Region

End Class
