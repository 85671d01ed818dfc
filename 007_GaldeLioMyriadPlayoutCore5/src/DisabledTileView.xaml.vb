' A placeholder tile that fulfils IViewTile without showing content: start, restart, stop and
' logout do nothing, loading layout XML reports success and saving yields no element. Its only
' live state is the current user and the layout-editing flag, each raising PropertyChanged only on
' a change, plus a metrics watcher built with the tile.
Imports System.ComponentModel
Imports GaldeLio.MyriadDatabaseCore5

Public Class DisabledTileView
    Implements INotifyPropertyChanged, IViewTile

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Private _CurrentUser As MyriadUser
    Public Property CurrentUser As MyriadUser Implements IViewTile.CurrentUser
        Get
            Return _CurrentUser
        End Get
        Set(ByVal Value As MyriadUser)
            ' When no user is held yet, the first assignment always stores and notifies, even if
            ' Value is Nothing; after that Equals decides, so assigning an equal user raises no
            ' event.
            If _CurrentUser Is Nothing OrElse Not _CurrentUser.Equals(Value) Then
                _CurrentUser = Value
                NotifyPropertyChanged("CurrentUser")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Nothing in this class sets this to True, so the tile always reports no ribbon.
    ''' </summary>
    Private _HasRibbon As Boolean = False
    Public ReadOnly Property HasRibbon As Boolean Implements IViewTile.HasRibbon
        Get
            Return _HasRibbon
        End Get
    End Property
    Public Property IsRibbonMinimised As Boolean Implements IViewTile.IsRibbonMinimised

    Public Sub ProcessUserLoggingOut() Implements IViewTile.ProcessUserLoggingOut
        'nothing needed
    End Sub

    Private _LayoutEditingActive As Boolean
    Public Property LayoutEditingActive As Boolean Implements IViewTile.LayoutEditingActive
        Get
            Return _LayoutEditingActive
        End Get
        Set(value As Boolean)
            If Not _LayoutEditingActive.Equals(value) Then
                _LayoutEditingActive = value
                NotifyPropertyChanged("LayoutEditingActive")
            End If
        End Set
    End Property
    Private _TileTitle As String = "Disabled"
    Public ReadOnly Property TileTitle As String Implements IViewTile.TileTitle
        Get
            Return _TileTitle
        End Get
    End Property

    Public Property SharedSettings As SharedSettings Implements IViewTile.SharedSettings

    ''' <summary>
    ''' Built during construction with this tile as its argument, so it exists before any lifecycle
    ''' call.
    ''' </summary>
    Private _MetricsWatcher As New Common5.Metrics.ViewWatcher(Me)
    Public ReadOnly Property MetricsWatcher As Common5.Metrics.ViewWatcher Implements IViewTile.MetricsWatcher
        Get
            Return _MetricsWatcher
        End Get
    End Property

    Public Sub StartTile() Implements IViewTile.StartTile
        'nothing needed
    End Sub

    Public Sub RestartTile() Implements IViewTile.RestartTile
        'nothing needed
    End Sub

    Public Sub StopTile(unloading As Boolean) Implements IViewTile.StopTile
        'nothing needed
    End Sub

    ''' <summary>
    ''' Ignores the element and path and reports success, so a layout containing this tile loads
    ''' without error.
    ''' </summary>
    Public Function SetXml(x As XElement, layoutBasePath As String) As Boolean Implements IViewTile.SetXml
        'nothing needed
        Return True
    End Function

    ''' <summary>
    ''' Returns Nothing, so a saved layout gets no XML for this tile.
    ''' </summary>
    Public Function GetXml() As XElement Implements IViewTile.GetXml
        Return Nothing
    End Function
End Class
