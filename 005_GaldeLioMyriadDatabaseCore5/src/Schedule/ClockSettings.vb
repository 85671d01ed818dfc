Imports System.ComponentModel
Imports GaldeLio.MyriadMediaEngineCore5
Imports Newtonsoft.Json

Namespace Schedule

    ''' <summary>
    ''' A clock's settings, kept as JSON in Clocks.Settings: the length to fill, the items a simple
    ''' clock starts and finishes with, how often it adds links, and the weighting of each song and
    ''' link category.
    ''' </summary>
    Public Class ClockSettings
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

        Public Property MinimumDuration As TimeSpan = TimeSpan.FromHours(1)

        Public Property UseStartWithMediaId As Boolean
        Public Property StartWithMediaId As Integer
        Public Property UseFinishWithMediaId As Boolean
        Public Property FinishWithMediaId As Integer
        Public Property UseStartAutoHook As Boolean
        Public Property StartAutoHook As AutoHookParams = New AutoHookParams
        ''' <summary>Songs between two links added by a simple clock.</summary>
        Public Property UseAutoAddLinkInterval As Boolean
        Public Property AutoAddLinkInterval As Integer = 3
        ''' <summary>True when the clock's category weightings and rules replace the station rules.</summary>
        Public Property OverrideStationRules As Boolean

        Public Property CategoryWeightings As New List(Of AttributeWeighting)

        <JsonIgnore>
        Public ReadOnly Property SongCategoryWeightings As List(Of AttributeWeighting)
            Get
                Return CategoryWeightings.Where(Function(w) w.ItemType = MediaItemTypes.Song).ToList
            End Get
        End Property

        <JsonIgnore>
        Public ReadOnly Property LinkCategoryWeightings As List(Of AttributeWeighting)
            Get
                Return CategoryWeightings.Where(Function(w) w.ItemType = MediaItemTypes.Link).ToList
            End Get
        End Property

        ''' <summary>The weighting of one category, or Nothing.</summary>
        Public Function GetCategoryWeighting(itemType As MediaItemTypes, category As Integer) As AttributeWeighting
            Return CategoryWeightings.FirstOrDefault(Function(w) w.ItemType = itemType AndAlso w.ItemCategory = category)
        End Function

    End Class

End Namespace
