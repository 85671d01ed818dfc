' Describes one favourites set as a data contract: its display title, set type, editable flag,
' optional static items and the item list it refers to. Setting Filename derives Title from the
' file name, and Title, SetType and IsEditable raise PropertyChanged only when their value
' actually changes, so bound views refresh without redundant events. Filename carries no
' DataMember attribute, so it is not serialized, while the derived Title is. StaticItems and
' ItemReference are left out of the serialized form when they hold default values.
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports GaldeLio.Common5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.DbCoreShared

' Kept in this assembly so that the favourite set lists here can hold it; its namespace is the playout's.
Namespace Global.GaldeLio.MyriadPlayoutCore5

<DataContract(Name:="favouritesSetListItem")> _
Public Class FavouritesSetListItem : Implements INotifyPropertyChanged

  '' Property Change Event
  Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
  Protected Friend Overloads Sub NotifyPropertyChanged(ByVal propName As String)
    RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propName))
  End Sub

  Private _Filename As String = ""            ''The local Filename of this set (must be unique)
  Public Property Filename() As String
    Get
      Return _Filename
    End Get
    Set(value As String)
      ' String.Equals accepts Nothing on either side; re-assigning the same filename leaves a
      ' separately edited Title untouched.
      If Not String.Equals(_Filename, value) Then
        _Filename = value
        NotifyPropertyChanged("Filename")
        ' VB string comparison treats Nothing as empty, so both Nothing and "" clear the title;
        ' "C:\sets\Rock.fav" gives the title "Rock".
        If _Filename > "" Then
          Me.Title = System.IO.Path.GetFileNameWithoutExtension(_Filename)
        Else
          Me.Title = ""
        End If
      End If
    End Set
  End Property

  Private _Title As String = ""             ''The display title of this set
  <DataMember(Name:="title")> _
  Public Overloads Property Title() As String
    Get
      Return _Title
    End Get
    Set(value As String)
      ' The Nothing check lets a null title be replaced without calling Equals on Nothing.
      If _Title Is Nothing OrElse Not _Title.Equals(value) Then
        _Title = value
        NotifyPropertyChanged("Title")
      End If
    End Set
  End Property

  Private _SetType As FavouritesTypeEnum = FavouritesTypeEnum.SystemCategorySet
  <DataMember(Name:="setType")> _
  Public Overloads Property SetType() As FavouritesTypeEnum
    Get
      Return _SetType
    End Get
    Set(value As FavouritesTypeEnum)
      If Not _SetType.Equals(value) Then
        _SetType = value
        NotifyPropertyChanged("SetType")
      End If
    End Set
  End Property

  Private _IsEditable As Boolean = False
  <DataMember(Name:="isEditable")> _
  Public Overloads Property IsEditable() As Boolean
    Get
      Return _IsEditable
    End Get
    Set(value As Boolean)
      If Not _IsEditable.Equals(value) Then
        _IsEditable = value
        NotifyPropertyChanged("IsEditable")
      End If
    End Set
  End Property

  Private _StaticItems As List(Of FavouriteItemViewModel) = New List(Of FavouriteItemViewModel)
  <DataMember(Name:="staticItems", IsRequired:=False, EmitDefaultValue:=False)> _
  Public Overloads Property StaticItems() As List(Of FavouriteItemViewModel)
    Get
      Return _StaticItems
    End Get
    Set(value As List(Of FavouriteItemViewModel))
      ' Replaces the whole list without raising PropertyChanged, so bound views are not told of
      ' the swap.
      _StaticItems = value
    End Set
  End Property

  Private _ItemReference As Integer
  '''<summary>
  ''' Property to indicate which itemlist if any, should be referenced for the display for the favourites set
  ''' See MetaDataDefinitions for definitions of ID
  ''' </summary>
  <DataMember(Name:="itemReference", IsRequired:=False, EmitDefaultValue:=False)> _
  Public Overloads Property ItemReference() As Integer
    Get
      Return _ItemReference
    End Get
    Set(value As Integer)
      _ItemReference = value
    End Set

  End Property

  Public Sub New()

  End Sub
  ''' <summary>
  ''' Assigns through the property setters rather than the fields, so Title is derived from the
  ''' filename here too.
  ''' </summary>
  Public Sub New(filename As String, setType As FavouritesTypeEnum, isEditable As Boolean)
    Me.Filename = filename
    Me.SetType = setType
    Me.IsEditable = isEditable
  End Sub

  Public Sub New(filename As String, setType As FavouritesTypeEnum, isEditable As Boolean, itemReference As Integer)
    Me.New(filename, setType, isEditable)
    Me.ItemReference = itemReference
  End Sub

End Class

End Namespace
