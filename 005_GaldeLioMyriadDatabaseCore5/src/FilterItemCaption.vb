' Models the nodes of a filter tree that a bound tree view can display. The base node holds a
' caption, expanded and selected flags, two loose tags, a child collection and a weak link to its
' parent, and it raises change notifications so bindings refresh. Most derived nodes add one
' read-only payload, and two of them append an item count to the caption. Nothing here adds
' children or sets ParentFilterItem, so the code that builds the tree must do both. ClearItems
' tears the tree down recursively.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadCore5

''' <summary>
''' Shared base for every filter node, so a tree can mix node kinds under one Items collection type.
''' </summary>
Public MustInherit Class FilterItemBase
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Protected Friend so derived classes can also raise notifications for computed properties, as
    ''' FilterMyMedia does for Summary.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' Set only by the constructor. The caption constructor turns Nothing into an empty string,
    ''' while the parameterless constructor leaves it Nothing.
    ''' </summary>
    Private _Caption As String
    Public Overridable ReadOnly Property Caption As String
        Get
            Return _Caption
        End Get
    End Property

    Private _IsExpanded As Boolean
    Public Property IsExpanded As Boolean
        Get
            Return _IsExpanded
        End Get
        Set(value As Boolean)
            ' Notifies only on a real change, so setting the same value again does not make bound
            ' views refresh.
            If Not _IsExpanded.Equals(value) Then
                _IsExpanded = value
                NotifyPropertyChanged(NameOf(IsExpanded))
            End If
        End Set
    End Property
    Private _IsSelected As Boolean
    Public Property IsSelected As Boolean
        Get
            Return _IsSelected
        End Get
        Set(value As Boolean)
            If Not _IsSelected.Equals(value) Then
                _IsSelected = value
                NotifyPropertyChanged(NameOf(IsSelected))
            End If
        End Set
    End Property
    ''' <summary>
    ''' Tag and IntegerTag raise no notifications, so a bound view will not see later changes to
    ''' them.
    ''' </summary>
    Private _Tag As Object
    Public Property Tag As Object
        Get
            Return _Tag
        End Get
        Set(value As Object)
            _Tag = value
        End Set
    End Property
    Private _IntegerTag As Integer
    Public Property IntegerTag As Integer
        Get
            Return _IntegerTag
        End Get
        Set(value As Integer)
            _IntegerTag = value
        End Set
    End Property

    Public IsSearchResults As Boolean = False

    ''' <summary>
    ''' Weak, so a child does not keep its parent alive. GetParentFilterItem returns Nothing when
    ''' the field is unset or the parent has been collected.
    ''' </summary>
    Public ParentFilterItem As WeakReference(Of FilterItemBase)
    Public Function GetParentFilterItem() As FilterItemBase
        If ParentFilterItem Is Nothing Then Return Nothing
        Dim ret As FilterItemBase = Nothing
        ParentFilterItem.TryGetTarget(ret)

        Return ret
    End Function

    Public Sub New()

    End Sub

    Public Sub New(caption As String)
        _Caption = If(caption, "")
    End Sub

    ''' <summary>
    ''' Created once per node and never replaced, so bindings to Items stay valid for the node's
    ''' lifetime.
    ''' </summary>
    Private ReadOnly _Items As New ObservableCollection(Of FilterItemBase)
    Public ReadOnly Property Items As ObservableCollection(Of FilterItemBase)
        Get
            Return _Items
        End Get
    End Property

    ''' <summary>
    ''' Clears depth-first: each child empties its own subtree before this node's collection is
    ''' cleared, which raises a single Reset notification here.
    ''' </summary>
    Public Sub ClearItems()
        If Items IsNot Nothing Then
            For Each item In Items
                item?.ClearItems()
            Next
        End If

        Items?.Clear()
    End Sub

End Class

''' <summary>
''' Plain grouping node that starts expanded. Every constructor chains down to the caption
''' constructor, so the expansion applies whichever overload is used.
''' </summary>
Public Class FilterItemCaption
    Inherits FilterItemBase

    Public Sub New()
        MyBase.New()

        ' Runs inside the constructor, so the notification it raises has no listeners yet.
        IsExpanded = True
    End Sub
    Public Sub New(caption As String)
        MyBase.New(caption)

        IsExpanded = True
    End Sub
    Public Sub New(caption As String, integerTag As Integer)
        Me.New(caption)
        Me.IntegerTag = integerTag
    End Sub
    Public Sub New(caption As String, integerTag As Integer, tag As Object)
        Me.New(caption, integerTag)
        Me.Tag = tag
    End Sub
End Class

''' <summary>
''' Node for a top-level item type that starts expanded. The parameterless constructor leaves
''' ItemType at the enum's default value.
''' </summary>
Public Class FilterItemType
    Inherits FilterItemBase

    Private ReadOnly _ItemType As MyriadItemTypes
    Public ReadOnly Property ItemType As MyriadItemTypes
        Get
            Return _ItemType
        End Get
    End Property

    Public Sub New()
        MyBase.New()

        IsExpanded = True
    End Sub

    Public Sub New(itemType As MyriadItemTypes, caption As String)
        MyBase.New(caption)

        IsExpanded = True

        _ItemType = itemType
    End Sub

End Class

''' <summary>
''' Unlike the caption and type nodes, a year node does not set IsExpanded, so it starts collapsed.
''' </summary>
Public Class FilterYear
    Inherits FilterItemBase

    Private ReadOnly _Year As Short
    Private ReadOnly _ItemType As MyriadItemTypes

    Public ReadOnly Property Year As Short
        Get
            Return _Year
        End Get
    End Property

    Public ReadOnly Property ItemType As MyriadItemTypes
        Get
            Return _ItemType
        End Get
    End Property

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(caption As String, year As Short, itemType As MyriadItemTypes)
        MyBase.New(caption)
        _ItemType = itemType
        _Year = year
    End Sub
End Class

''' <summary>
''' Shows a personal ID range. Both setters also notify Summary, because Summary is computed from
''' them.
''' </summary>
Public Class FilterMyMedia
    Inherits FilterItemBase

    Private _StartId As Integer
    Public Property StartId As Integer
        Get
            Return _StartId
        End Get
        Set(value As Integer)
            If Not _StartId.Equals(value) Then
                _StartId = value
                NotifyPropertyChanged(NameOf(StartId))
                NotifyPropertyChanged(NameOf(Summary))
            End If
        End Set
    End Property
    Private _EndId As Integer
    Public Property EndId As Integer
        Get
            Return _EndId
        End Get
        Set(value As Integer)
            If Not _EndId.Equals(value) Then
                _EndId = value
                NotifyPropertyChanged(NameOf(EndId))
                NotifyPropertyChanged(NameOf(Summary))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Only EndId decides the text. StartId 100 with EndId 0 gives the "No personal Media range"
    ''' message, while StartId 100 with EndId 250 gives "My Personal Range: 100 to 250".
    ''' </summary>
    Public ReadOnly Property Summary As String
        Get
            If EndId <= 0 Then
                Return "No personal Media range set, or logged in user"
            End If

            Return $"My Personal Range: {StartId} to {EndId}"
        End Get
    End Property

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Assigns through the setters, so change notifications fire before any listener can be
    ''' attached.
    ''' </summary>
    Public Sub New(caption As String, startId As Integer, endId As Integer)
        MyBase.New(caption)
        Me.StartId = startId
        Me.StartId = startId
        Me.EndId = endId
    End Sub


End Class

''' <summary>
''' Attribute node whose caption can carry a count. An ItemCount of -1 marks the count as unknown.
''' </summary>
Public Class FilterAttributeType
    Inherits FilterItemBase

    Private _ItemType As MediaItemTypes
    Private ReadOnly _AttributeType As AttributeTypeInfo

    Public Sub New(itemType As MediaItemTypes, attributeType As AttributeTypeInfo)
        ' A Nothing attribute gives an empty caption through the base constructor.
        MyBase.New(attributeType?.Description)

        ItemCount = -1
        Me.ItemType = itemType
        _AttributeType = attributeType
    End Sub
    Public Sub New()
        ' Calls the base parameterless constructor implicitly, so Caption stays Nothing.
        ItemCount = -1
    End Sub

    Public Property ItemType As MediaItemTypes
        Get
            Return _ItemType
        End Get
        Set(value As MediaItemTypes)
            If Not _ItemType.Equals(value) Then
                _ItemType = value
                NotifyPropertyChanged(NameOf(ItemType))
            End If
        End Set
    End Property

    Public ReadOnly Property AttributeType As AttributeTypeInfo
        Get
            Return _AttributeType
        End Get
    End Property

    Private _ItemCount As Integer
    ''' <summary>
    ''' Raises no notification, so a bound Caption does not refresh when the count changes.
    ''' </summary>
    Public Property ItemCount As Integer
        Get
            Return _ItemCount
        End Get
        Set(value As Integer)
            _ItemCount = value
        End Set
    End Property
    Private _ItemsLoaded As Boolean
    ''' <summary>
    ''' A flag the class only stores. Nothing here reads it or loads the children.
    ''' </summary>
    Public Property ItemsLoaded As Boolean
        Get
            Return _ItemsLoaded
        End Get
        Set(value As Boolean)
            _ItemsLoaded = value
        End Set
    End Property


    ''' <summary>
    ''' Appends the count when it is zero or more. For example, "Genre" with ItemCount 12 shows
    ''' "Genre (12)", ItemCount 0 shows "Genre (0)", and -1 shows just "Genre".
    ''' </summary>
    Public Overrides ReadOnly Property Caption As String
        Get
            If ItemCount >= 0 Then Return $"{MyBase.Caption} ({ItemCount.ToString})"

            Return MyBase.Caption
        End Get
    End Property

End Class

''' <summary>
''' Station attribute node with the same count-in-caption behaviour as FilterAttributeType. Its
''' overloads chain down to the attribute constructor.
''' </summary>
Public Class FilterStationAttribute
    Inherits FilterItemBase

    Private ReadOnly _Attribute As StationAttribute

    Public Sub New(attribute As StationAttribute)
        MyBase.New(attribute?.Description)

        ItemCount = -1
        _Attribute = attribute
    End Sub
    Public Sub New()
        ItemCount = -1
    End Sub
    Public Sub New(attribute As StationAttribute, integerTag As Integer)
        Me.New(attribute)
        Me.IntegerTag = integerTag
    End Sub
    Public Sub New(attribute As StationAttribute, integerTag As Integer, tag As Object)
        Me.New(attribute, integerTag)
        Me.Tag = tag
    End Sub
    Public ReadOnly Property Attribute As StationAttribute
        Get
            Return _Attribute
        End Get
    End Property

    Private _ItemCount As Integer
    Public Property ItemCount As Integer
        Get
            Return _ItemCount
        End Get
        Set(value As Integer)
            _ItemCount = value
        End Set
    End Property
    Private _ItemsLoaded As Boolean
    Public Property ItemsLoaded As Boolean
        Get
            Return _ItemsLoaded
        End Get
        Set(value As Boolean)
            _ItemsLoaded = value
        End Set
    End Property


    Public Overrides ReadOnly Property Caption As String
        Get
            If ItemCount >= 0 Then Return $"{MyBase.Caption} ({ItemCount.ToString})"

            Return MyBase.Caption
        End Get
    End Property

    ''' <summary>
    ''' Returns the parent only when it is also a station attribute. A parent of another kind, a
    ''' missing parent or a collected parent all give Nothing, because TypeOf on Nothing is False.
    ''' </summary>
    Public Function GetParentStationAttribute() As FilterStationAttribute
        Dim fa = Me.GetParentFilterItem
        If TypeOf fa Is FilterStationAttribute Then
            Return DirectCast(fa, FilterStationAttribute)
        End If

        Return Nothing
    End Function

End Class

''' <summary>
''' Leaf for a single media item. Its auto-properties raise no change notifications.
''' </summary>
Public Class FilterMediaItem
    Inherits FilterItemBase

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(mediaId As Integer, caption As String, itemType As MediaItemTypes)
        MyBase.New(caption)
        Me.MediaId = mediaId
        Me.ItemType = itemType
    End Sub

    Public Property MediaId As Integer = 0
    Public Property ItemType As MediaItemTypes

End Class

Public Class FilterClockInfo
    Inherits FilterItemBase
    Private ReadOnly _ClockInfo As Schedule.ClockInfo
    Public Sub New(info As Schedule.ClockInfo)
        ' The caption comes from the clock name, and a Nothing info gives an empty caption.
        MyBase.New(info?.ClockName)
        _ClockInfo = info
    End Sub
    Public Sub New()

    End Sub

    Public ReadOnly Property ClockInfo As Schedule.ClockInfo
        Get
            Return _ClockInfo
        End Get
    End Property

    Public Overrides ReadOnly Property Caption As String
        Get
            Return MyBase.Caption
        End Get
    End Property
End Class

Public Class FilterSplitGroup
    Inherits FilterItemBase
    Private ReadOnly _SplitGroup As Splits.SplitGroup
    Public Sub New(info As Splits.SplitGroup)
        ' The caption is "GroupId: GroupTitle", so group 3 titled "North" shows "3: North". With a
        ' Nothing info both parts interpolate as empty, leaving ": ".
        MyBase.New($"{info?.GroupId}: {info?.GroupTitle}")
        _SplitGroup = info
    End Sub
    Public Sub New()

    End Sub

    Public ReadOnly Property SplitGroup As Splits.SplitGroup
        Get
            Return _SplitGroup
        End Get
    End Property

    Public Overrides ReadOnly Property Caption As String
        Get
            Return MyBase.Caption
        End Get
    End Property
End Class
