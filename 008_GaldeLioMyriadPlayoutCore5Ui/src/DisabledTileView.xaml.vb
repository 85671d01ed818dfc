' A placeholder tile that meets the IViewTile contract but does no work and only shows a caption.
' StartTile, RestartTile, StopTile and ProcessUserLoggingOut are empty. SetXml accepts any layout,
' and GetXml returns Nothing, so the tile keeps no layout settings. The properties that notify
' raise PropertyChanged only when the stored value actually changes, which keeps bindings on the
' host page and in XAML current.
Imports System.ComponentModel
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.MyriadDatabaseCore5

Public Class DisabledTileView
    Implements INotifyPropertyChanged
    Implements IViewTile

#Region "Property Changed"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Callers pass literal names, and each must match its property's name exactly or the binding
    ''' will not refresh.
    ''' </summary>
    Private Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub
#End Region

#Region "Backing Data"
    Private _CurrentUser As MyriadUser
    Private _HasRibbon As Boolean = False
    Private _LayoutEditingActive As Boolean
    Private _TileTitle As String = "Disabled"
    ''' <summary>
    ''' The watcher is built with this instance as soon as the tile is constructed and is the same
    ''' object for the tile's whole lifetime.
    ''' </summary>
    Private _MetricsWatcher As New ViewWatcher(Me)
#End Region

#Region "Properties Observed by Parent Page"
    Public Property CurrentUser As MyriadUser Implements IViewTile.CurrentUser
        Get
            Return _CurrentUser
        End Get
        Set(value As MyriadUser)
            ' Assigning the same user raises nothing. When no user is stored yet, any assignment
            ' notifies, even one of Nothing.
            If Not _CurrentUser Is Nothing Then
                If Not _CurrentUser.Equals(value) Then
                    _CurrentUser = value
                    NotifyPropertyChanged("CurrentUser")
                End If
            Else
                _CurrentUser = value
                NotifyPropertyChanged("CurrentUser")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Always False, because nothing in this class ever changes _HasRibbon.
    ''' </summary>
    Public ReadOnly Property HasRibbon As Boolean Implements IViewTile.HasRibbon
        Get
            Return _HasRibbon
        End Get
    End Property

    ''' <summary>
    ''' An auto-property, so changing it raises no notification.
    ''' </summary>
    Public Property IsRibbonMinimised As Boolean Implements IViewTile.IsRibbonMinimised

    Public Property LayoutEditingActive As Boolean Implements IViewTile.LayoutEditingActive
        Get
            Return _LayoutEditingActive
        End Get
        Set(value As Boolean)
            ' Not applies to the whole comparison, so this branch runs only when the new value
            ' differs.
            If Not _LayoutEditingActive.Equals(value) = True Then
                _LayoutEditingActive = value
                NotifyPropertyChanged("LayoutEditingActive")
            End If
        End Set
    End Property

    Public ReadOnly Property TileTitle As String Implements IViewTile.TileTitle
        Get
            Return _TileTitle
        End Get
    End Property

    Public Property SharedSettings As SharedSettings Implements IViewTile.SharedSettings

    Public ReadOnly Property MetricsWatcher As ViewWatcher Implements IViewTile.MetricsWatcher
        Get
            Return _MetricsWatcher
        End Get
    End Property

#End Region

#Region "Properties exposed to XAML Designer"
    Private _DisabledCaption As String = "This tile is not available"
    Public Property DisabledCaption As String
        Get
            Return _DisabledCaption
        End Get
        Set(value As String)
            ' While the caption is Nothing, any assignment notifies. Otherwise only a different
            ' string does.
            If _DisabledCaption Is Nothing OrElse Not _DisabledCaption.Equals(value) Then
                _DisabledCaption = value
                NotifyPropertyChanged("DisabledCaption")
            End If
        End Set
    End Property
#End Region

    Public Sub ProcessUserLoggingOut() Implements IViewTile.ProcessUserLoggingOut
    End Sub

    Public Sub StartTile() Implements IViewTile.StartTile
    End Sub

    Public Sub RestartTile() Implements IViewTile.RestartTile
    End Sub

    Public Sub StopTile(unloading As Boolean) Implements IViewTile.StopTile
    End Sub

    ''' <summary>
    ''' Both arguments are ignored and success is reported, so loading a layout never fails on this
    ''' tile.
    ''' </summary>
    Public Function SetXml(x As XElement, layoutBasePath As String) As Boolean Implements IViewTile.SetXml
        Return True
    End Function

    ''' <summary>
    ''' Returning Nothing means no settings element is produced for this tile.
    ''' </summary>
    Public Function GetXml() As XElement Implements IViewTile.GetXml
        Return Nothing
    End Function

End Class
