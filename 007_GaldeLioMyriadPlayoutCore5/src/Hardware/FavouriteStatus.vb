' Defines a line-assignment kind that reports whether a numbered favourite holds an item. It also
' defines an abstract base that exposes that state as an integer DisplayValue. FavouriteStatus
' stores a Display choice and a FavouriteIndex, and raises change notifications only when a value
' really changes. It writes both values to a favouriteStatus XML element and restores them from
' one. It counts as the same as another assignment only when the type, Display and index all
' match.
Namespace Hardware
Public MustInherit Class LineAssignmentStatusBase
  Inherits LineAssignmentBase

  ''' <summary>
  ''' Integer form of the status, for callers that work with plain numbers instead of the enum.
  ''' </summary>
  Public MustOverride ReadOnly Property DisplayValue As Integer

End Class
Public Class FavouriteStatus
  Inherits LineAssignmentStatusBase


  Public Overrides ReadOnly Property AssignmentType As HardwareManagerBase.LineAssignmentTypeEnum
    Get
      Return HardwareManagerBase.LineAssignmentTypeEnum.FavouriteStatus
    End Get
  End Property

  Public Enum DisplayEnum
    HasItem
    IsEmpty
  End Enum


  ''' <summary>
  ''' Defaults to 1 so that a fresh instance passes IsValid, which requires a positive index.
  ''' </summary>
  Private _FavouriteIndex As Integer = 1

  Public Property FavouriteIndex As Integer
    Get
      Return _FavouriteIndex
    End Get
    Set(value As Integer)
      If Not _FavouriteIndex.Equals(value) Then
        _FavouriteIndex = value
        NotifyPropertyChanged("FavouriteIndex")
      End If
    End Set
  End Property

  Private _Display As DisplayEnum = DisplayEnum.HasItem

  Public Property Display As DisplayEnum
    Get
      Return _Display
    End Get
    Set(value As DisplayEnum)
      If Not _Display.Equals(value) Then
        _Display = value
        NotifyPropertyChanged("Display")
        ' DisplayValue is derived from Display, so its listeners are told as well.
        NotifyPropertyChanged("DisplayValue")
      End If
    End Set
  End Property

  Public Overrides ReadOnly Property DisplayValue As Integer
    Get
      ' The enum converts to its underlying value: HasItem gives 0 and IsEmpty gives 1.
      Return _Display
    End Get
  End Property

  Public Overrides Property Xml As XElement
    Get
      Dim represent = New XElement(XName.Get("favouriteStatus", ""))
      represent.Add(New XElement(XName.Get("display", ""), Display))
      represent.Add(New XElement(XName.Get("favouriteIndex", ""), FavouriteIndex))
      Return represent
    End Get
    Set(ByVal value As XElement)
      ' Searches all descendants, so the element may sit at any depth and the first match wins; if
      ' the element is missing, the current value stays.
      Dim locX As XElement = (From d In value.Descendants(XName.Get("display", "")) Select d).FirstOrDefault()
      If Not locX Is Nothing Then
        [Enum].TryParse(Of DisplayEnum)(locX.Value, True, Display)
      End If

      Dim locY As XElement = (From d In value.Descendants(XName.Get("favouriteIndex", "")) Select d).FirstOrDefault()
      ' A zero or negative index is ignored, and the previous index is kept.
      If Not locY Is Nothing AndAlso CInt(locY.Value) > 0 Then
        FavouriteIndex = CInt(locY.Value)
      End If

    End Set
  End Property

  Public Overrides Function IsSame(assignment As LineAssignmentBase) As Boolean

    ' Checks the type first so that the downcast on the next line only runs on a FavouriteStatus.
    If assignment.AssignmentType <> AssignmentType Then Return False
    Dim checkitem As FavouriteStatus = assignment
    Return (checkitem.Display = Display And checkitem.FavouriteIndex = FavouriteIndex)

  End Function

  Public Sub New(ByVal display As DisplayEnum, ByVal favouriteIndex As Integer)
    ' Goes through the property setters, so change notifications fire during construction.
    Me.Display = display
    Me.FavouriteIndex = favouriteIndex
  End Sub

  Public Overrides Function ToString() As String
    Return String.Format("Favourite {0} {1}", FavouriteIndex, EnumFunctions.EnumDescription(Display))
  End Function

  ''' <summary>
  ''' Display must be a defined value and FavouriteIndex must be positive.
  ''' </summary>
  Public Overrides ReadOnly Property IsValid As Boolean
    Get
      Return [Enum].IsDefined(GetType(DisplayEnum), Display) AndAlso FavouriteIndex > 0
    End Get
  End Property

End Class
End Namespace
