Imports System.ComponentModel
Imports System.Runtime.Serialization

''' <summary>
''' One entry of a MediaList: a media item, how it is played in the list (in full, as its hook, as
''' a pause) and where it came from.
''' </summary>
<DataContract()>
Public Class MediaListItem
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' Full and Hook say which part plays; Separator, LiveBroadcast, EngineGenerated and Imported
    ''' are added to them.
    ''' </summary>
    <Flags>
    Public Enum ListItemTypeEnum
        Full = 1
        Hook = 2
        Separator = 4
        Pause = 8
        LiveBroadcast = 16
        EngineGenerated = 32
        Imported = 64
    End Enum

    Public Sub New()
    End Sub

    Public Sub New(listItemType As ListItemTypeEnum, mediaItem As MediaItem)
        Me.ListItemType = listItemType
        Me.MediaItem = mediaItem
    End Sub

    Public Sub New(listItemType As ListItemTypeEnum, mediaItem As MediaItem, logReference As Integer)
        Me.New(listItemType, mediaItem)
        Me.LogReference = logReference
    End Sub

    Private _ListItemType As ListItemTypeEnum
    <DataMember()>
    Public Property ListItemType As ListItemTypeEnum
        Get
            Return _ListItemType
        End Get
        Set(value As ListItemTypeEnum)
            If Not _ListItemType.Equals(value) Then
                _ListItemType = value
                NotifyPropertyChanged("ListItemType")
                NotifyPropertyChanged("ImpactLength")
            End If
        End Set
    End Property

    Private WithEvents _MediaItem As MediaItem
    <DataMember()>
    Public Property MediaItem As MediaItem
        Get
            Return _MediaItem
        End Get
        Set(value As MediaItem)
            If _MediaItem Is Nothing OrElse Not _MediaItem.Equals(value) Then
                _MediaItem = value
                NotifyPropertyChanged("MediaItem")
                NotifyPropertyChanged("ImpactLength")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The log item this entry came from, 0 when none.
    ''' </summary>
    <DataMember(EmitDefaultValue:=False)>
    Public Property LogReference As Integer

    ''' <summary>
    ''' How much this entry moves the list on before the next one starts: nothing for a pause,
    ''' the hook's length in hook mode, else the item from its start to its extro.
    ''' </summary>
    Public ReadOnly Property ImpactLength As TimeSpan
        Get
            If _MediaItem Is Nothing OrElse _ListItemType.HasFlag(ListItemTypeEnum.Pause) Then Return TimeSpan.Zero
            If _ListItemType.HasFlag(ListItemTypeEnum.Hook) Then Return _MediaItem.Hook.Length
            Return _MediaItem.Extro.Start - _MediaItem.MediaLength.Start
        End Get
    End Property

    Private Sub _MediaItem_MediaTimingPropertyChangedEvent(sender As MediaTiming, e As PropertyChangedEventArgs) Handles _MediaItem.MediaTimingPropertyChangedEvent
        NotifyPropertyChanged("ImpactLength")
    End Sub

    Public Overrides Function ToString() As String
        Return $"{_ListItemType}: {_MediaItem}"
    End Function

End Class
