' Filter entry keyed by a media item type. The base filter always gets the Unknown database type,
' and the media type is stored here.
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadDatabaseCore5

Public Class MediaFilterItemType
  Inherits FilterItemType

#Region " Properties "

  Private _ItemType As MediaItemTypes
  Public ReadOnly Property ItemType As MediaItemTypes
    Get
      Return _ItemType
    End Get
  End Property

#End Region

#Region " Constructors "

  ''' <summary>
  ''' The parameterless constructor leaves ItemType at its enum default.
  ''' </summary>
  Public Sub New()
    MyBase.New()
  End Sub

  Public Sub New(itemType As MediaItemTypes, caption As String)
    MyBase.New(MyriadItemTypes.Unknown, caption)
    _ItemType = itemType
  End Sub

#End Region

End Class
