' Provides a dialog for editing an AutoHookParams object against a MyriadDatabaseBase. The
' constructor stores both, and four browse buttons let the user pick audio media items whose ids
' are written straight into the same params object the caller passed. As a result, changes land on
' the caller's instance as soon as an item is chosen, not only when OK is pressed. The OK command
' reports metrics to the window watcher and sets DialogResult to True, while Cancel only notifies
' the watcher.
Imports System.ComponentModel
Imports System.Windows
Imports Prism.Commands
Imports GaldeLio.MyriadMediaEngineCore5

Partial Public Class EditAutoHookWindow
    Implements INotifyPropertyChanged

    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub New()
        InitializeComponent()
    End Sub

    Public Sub New(database As MyriadDatabaseBase, [params] As AutoHookParams)
        InitializeComponent()
        Me.MyriadDatabase = database
        ' A null argument is replaced with a default AutoHookParams, so Params is non-null after
        ' construction and the browse handlers can dereference it.
        If [params] Is Nothing Then
            [params] = New AutoHookParams()
        End If
        Me.Params = [params]
    End Sub

    Public Property MyriadDatabase As MyriadDatabaseBase
        Get
            Return _MyriadDatabase
        End Get
        Set(value As MyriadDatabaseBase)
            ' When the backing field is still Nothing, the value is assigned and the change raised
            ' even if the incoming value is also Nothing. Otherwise, passing an equal value raises
            ' no PropertyChanged.
            If _MyriadDatabase Is Nothing OrElse Not _MyriadDatabase.Equals(value) Then
                _MyriadDatabase = value
                Me.NotifyPropertyChanged("MyriadDatabase")
            End If
        End Set
    End Property

    Private _MyriadDatabase As MyriadDatabaseBase

    Public Property Params As AutoHookParams
        Get
            Return _Params
        End Get
        Set(value As AutoHookParams)
            ' Same rule as MyriadDatabase: only a non-equal value, or any first assignment,
            ' replaces the field and notifies bindings.
            If _Params Is Nothing OrElse Not _Params.Equals(value) Then
                _Params = value
                Me.NotifyPropertyChanged("Params")
            End If
        End Set
    End Property

    Private _Params As AutoHookParams

    Private Sub Show()
        MyBase.Show()
    End Sub

    Private Sub ProcessOk()
        Dim currentParams = Me.Params
        Dim properties As New Dictionary(Of String, String)
        Dim metrics As New Dictionary(Of String, Double)
        _WindowWatcher.TrackEvent("ProcessOk", properties, metrics)
        _WindowWatcher.UserClickedOk()
        ' Setting DialogResult to True closes the window when it was shown modally with
        ' ShowDialog.
        Me.DialogResult = True
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
        _WindowWatcher.UserClickedCancel()
    End Sub

    Private Sub Me_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        ' WPF bindings format numbers and dates using the element's Language, which otherwise
        ' defaults to en-US, so this applies the thread's current culture.
        Me.Language = System.Windows.Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)
    End Sub

    Private Sub ChooseStartMediaItemButton_Click(sender As Object, e As RoutedEventArgs) Handles ChooseStartMediaItemButton.Click
        ' The current id is passed to the browser. A negative result is treated as no selection,
        ' and the existing id is then kept.
        Dim mediaId As Integer = DbCoreShared.BrowseForMediaId(Me.MyriadDatabase, 0, Nothing, Me, Me.Params.StartMediaId, MediaItem.ContentTypesEnum.AudioFile)
        If mediaId >= 0 Then Me.Params.StartMediaId = mediaId
    End Sub

    Private Sub ChooseSeparatorMediaItemButton_Click(sender As Object, e As RoutedEventArgs) Handles ChooseSeparatorMediaItemButton.Click
        Dim mediaId As Integer = DbCoreShared.BrowseForMediaId(Me.MyriadDatabase, 0, Nothing, Me, Me.Params.SeparatorMediaId, MediaItem.ContentTypesEnum.AudioFile)
        If mediaId >= 0 Then Me.Params.SeparatorMediaId = mediaId
    End Sub

    Private Sub ChooseEndMediaItemButton_Click(sender As Object, e As RoutedEventArgs) Handles ChooseEndMediaItemButton.Click
        Dim mediaId As Integer = DbCoreShared.BrowseForMediaId(Me.MyriadDatabase, 0, Nothing, Me, Me.Params.EndMediaId, MediaItem.ContentTypesEnum.AudioFile)
        If mediaId >= 0 Then Me.Params.EndMediaId = mediaId
    End Sub

    Private Sub ChooseAlternateMediaItemButton_Click(sAlternateer As Object, e As RoutedEventArgs) Handles ChooseAlternateMediaItemButton.Click
        Dim mediaId As Integer = DbCoreShared.BrowseForMediaId(Me.MyriadDatabase, 0, Nothing, Me, Me.Params.AlternateMediaId, MediaItem.ContentTypesEnum.AudioFile)
        If mediaId >= 0 Then Me.Params.AlternateMediaId = mediaId
    End Sub

    Private ReadOnly _WindowWatcher As New GaldeLio.Common5.Metrics.WindowWatcher(Me)

    ''' <summary>
    ''' The command's typed parameter is ignored, since ProcessOk takes no arguments.
    ''' </summary>
    Private ReadOnly _OkCommand As New DelegateCommand(Of MediaItemViewModel)(AddressOf ProcessOk)

    Public ReadOnly Property OkCommand As DelegateCommand(Of MediaItemViewModel)
        Get
            Return _OkCommand
        End Get
    End Property

End Class '  EditAutoHookWindow
