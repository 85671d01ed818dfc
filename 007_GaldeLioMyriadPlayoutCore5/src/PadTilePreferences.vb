' Holds the display preferences of a pad tile: a view style plus toggles for images, item-type
' colours and category colours. Each setter stores its value and calls the inherited
' NotifyPropertyChanged only on a real change. GetPreferenceMetrics copies the toggles and the
' view style into the caller's dictionaries.
Imports GaldeLio.MyriadDatabaseCore5.DbCoreShared
Public Class PadTilePreferences
    Inherits TilePreferencesBase

    ''' <summary>
    ''' The view style starts at Tile and all three toggles start on.
    ''' </summary>
    Private _ViewStyle As ViewStyle = ViewStyle.Tile
    Private _ShowImages As Boolean = True
    Private _ShowItemTypeColors As Boolean = True
    Private _ShowCategoryColors As Boolean = True
    Public Property ViewStyle As ViewStyle
        Get
            Return _ViewStyle
        End Get
        Set(value As ViewStyle)
            If Not _ViewStyle.Equals(value) Then
                _ViewStyle = value
                Me.NotifyPropertyChanged("ViewStyle")
            End If
        End Set
    End Property
    Public Property ShowImages As Boolean
        Get
            Return _ShowImages
        End Get
        Set(value As Boolean)
            ' This uses <> where the others call Equals; for Boolean the outcome is the same.
            If _ShowImages <> value Then
                _ShowImages = value
                Me.NotifyPropertyChanged("ShowImages")
            End If
        End Set
    End Property
    Public Property ShowItemTypeColors As Boolean
        Get
            Return _ShowItemTypeColors
        End Get
        Set(value As Boolean)
            If Not _ShowItemTypeColors.Equals(value) Then
                _ShowItemTypeColors = value
                Me.NotifyPropertyChanged("ShowItemTypeColors")
            End If
        End Set
    End Property
    Public Property ShowCategoryColors As Boolean
        Get
            Return _ShowCategoryColors
        End Get
        Set(value As Boolean)
            If Not _ShowCategoryColors.Equals(value) Then
                _ShowCategoryColors = value
                Me.NotifyPropertyChanged("ShowCategoryColors")
            End If
        End Set
    End Property
    ''' <summary>
    ''' The three flags go in through Add, so their keys must be absent from metrics, and CDbl maps
    ''' True to -1. The view style overwrites any existing props entry under padViewStyle, so it
    ''' stays apart from the grid tile's viewStyle entry when both fill one dictionary.
    ''' </summary>
    Public Overrides Sub GetPreferenceMetrics(props As Dictionary(Of String, String), metrics As Dictionary(Of String, Double))
        metrics.Add("showCategoryColors", CDbl(Me.ShowCategoryColors))
        metrics.Add("showItemTypeColors", CDbl(Me.ShowItemTypeColors))
        metrics.Add("showImages", CDbl(Me.ShowImages))
        props.Item("padViewStyle") = Me.ViewStyle.ToString()
    End Sub
End Class
