Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports GaldeLio.MyriadCore5.Splits
Imports GaldeLio.MyriadMediaEngineCore5

Namespace Splits

''' <summary>
''' One range of 20 split groups in the split group editor, with its stored title.
''' </summary>
Public Class SplitGroupRangeViewModel
    Public Property StartGroupId As Integer
    Public Property EndGroupId As Integer
    Public Property RangeInformation As SplitGroupRange
    Public Property Groups As ObservableCollection(Of SplitGroupSet)

    Public ReadOnly Property RangeTitle As String
        Get
            Return RangeInformation?.RangeTitle
        End Get
    End Property
End Class

''' <summary>
''' One split group across every split station: a shared title, sweeper flag and time stretch, and
''' each station's media for the group (in the order of the editor's stations).
''' </summary>
Public Class SplitGroupSet
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Public Property GroupId As Integer
    Public Property SharedGroupRange As SplitGroupRange

    ''' <summary>
    ''' The title of the range the group belongs to, shared by all its groups.
    ''' </summary>
    Public ReadOnly Property RangeTitle As String
        Get
            Return SharedGroupRange?.RangeTitle
        End Get
    End Property

    Private _SharedGroupTitle As String
    Public Property SharedGroupTitle As String
        Get
            Return _SharedGroupTitle
        End Get
        Set(value As String)
            If _SharedGroupTitle <> value OrElse (_SharedGroupTitle Is Nothing) <> (value Is Nothing) Then
                _SharedGroupTitle = value
                NotifyPropertyChanged("SharedGroupTitle")
            End If
        End Set
    End Property

    Public Property SharedIsSweeper As Boolean
    Public Property TimeStretch As New SplitGroupTimeStretch
    Public Property PerStationMediaAssignment As ObservableCollection(Of SplitGroupSetMediaAssignment)

    ''' <summary>
    ''' True when any station has media for this group.
    ''' </summary>
    Public Function HasAssignments() As Boolean
        Return PerStationMediaAssignment IsNot Nothing AndAlso PerStationMediaAssignment.Any(Function(a) a.MediaId > 0)
    End Function
End Class

''' <summary>
''' Whether a split group's items are stretched to a fixed duration, and to what.
''' </summary>
Public Class SplitGroupTimeStretch
    Public Property UseTimeStretchDuration As Boolean
    Public Property TimeStretchDuration As TimeSpan
End Class

''' <summary>
''' One station's media for a split group: the media id, and the caption and length read from it.
''' </summary>
Public Class SplitGroupSetMediaAssignment
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Private _MediaId As Integer
    Public Property MediaId As Integer
        Get
            Return _MediaId
        End Get
        Set(value As Integer)
            If _MediaId <> value Then
                _MediaId = value
                NotifyPropertyChanged("MediaId")
            End If
        End Set
    End Property

    Private _MediaCaption As String = ""
    Public Property MediaCaption As String
        Get
            Return _MediaCaption
        End Get
        Set(value As String)
            If _MediaCaption <> value Then
                _MediaCaption = value
                NotifyPropertyChanged("MediaCaption")
            End If
        End Set
    End Property

    Public Property Duration As TimeSpan

    ''' <summary>
    ''' Takes the caption and length of the media; Nothing (no such media) clears them.
    ''' </summary>
    Public Sub SetFromMediaItem(item As MediaItem)
        MediaCaption = If(item Is Nothing, "", item.SimpleTitle(True))
        Duration = If(item Is Nothing, TimeSpan.Zero, item.TotalLength)
    End Sub

    Public Overrides Function ToString() As String
        Return If(MediaId > 0, $"{MediaId} {MediaCaption}", "")
    End Function
End Class

End Namespace
