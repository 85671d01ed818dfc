' Handles the media grid tile's file commands, its mouse and keyboard input, and how it applies
' saved preferences. The import, import-wizard, replace and export commands all read the current
' selection from _AllViewModelItems. Each command's can-execute check looks at that selection and
' at the current user's permissions. When the selection changes, every delegate command is
' re-evaluated, other tiles are notified, and the selected position is written back into the tile
' preferences. Setting TilePreferences turns off display updates while it restores the grid size,
' the last position and the search-results column layout, then turns them back on. Rows of the
' search-results grid can also be dragged out to other drop targets.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.Ui
Imports GaldeLio.MyriadMediaEngineCore5
Imports Xceed.Wpf.DataGrid
Imports GongSolutions.Wpf.DragDrop
Imports System.IO
Imports GaldeLio.Common5
Imports GaldeLio.Multimedia5
Imports Microsoft.Win32
Imports System.ComponentModel
Imports GaldeLio.MyriadDatabaseCore5.DbCoreShared
Imports Prism.Commands
Imports System.Threading
Imports GaldeLio.MyriadCore5
Imports Newtonsoft.Json
Imports GaldeLio.MyriadPlayoutCore5.PlayoutCoreShared

Partial Public Class MediaGridView
    Inherits UserControl
    Implements INotifyPropertyChanged, IViewTileEngine, IViewTileSmartInfoSource, IViewTileEditable, IViewTilePlayout, IViewTileQae, IViewTileDatabase, IViewTileStation, IViewTileHardware, IViewTileNotification, IViewTilePreferences, IJogable, IDropTarget


#Disable Warning IDE1006 ' Naming Styles
    ''' <summary>
    ''' Records a metric, then requires a non-empty item list with a selected item before showing a
    ''' multi-select open dialog. The dialog's first filter groups the audio extensions together
    ''' with zip transport files.
    ''' </summary>
    Private Sub ImportFile()
#Enable Warning IDE1006 ' Naming Styles
        ' The caller type is taken from the current stack trace and sent as the only property of
        ' the metric event.
        Dim callerType = GetDelegateCommandCallerType(New StackTrace)
        Dim props = New Dictionary(Of String, String) From {{"callerType", callerType.ToString}}
        MetricsWatcher.TrackEvent("ImportFile", props)

        If _AllViewModelItems Is Nothing Then Exit Sub
        If _AllViewModelItems.Count = 0 Then Exit Sub
        Dim selectedItem = _AllViewModelItems.SelectedItem
        If selectedItem Is Nothing Then Exit Sub

        ' Filter entries are description|pattern pairs joined by '|'. The multimedia API's
        ' per-format entries sit between the grouped audio entry and the transport and all-files
        ' entries.
        Dim openFileDialog As New OpenFileDialog With {
            .Filter = ("All importable files|*.ogg;*.mp2;*.mp3;*.wav;*.wma;*.3g*;*.aac;*.adts;*.m4a;*.mp4;*.zip|" &
                "All audio files|*.ogg;*.mp2;*.mp3;*.wav;*.wma;*.3g*;*.aac;*.adts;*.m4a;*.mp4|" & MultimediaApi.GetFormatFilter(AudioFormat.FormatTypeEnum.All, "|") & "Transport files|*.zip|All Files|*.*"),
            .FilterIndex = 0,
            .Title = "Select a file to import:",
            .CheckFileExists = True,
            .Multiselect = True,
            .DefaultExt = "",
            .FileName = ""
        }

        ' Cancelling the dialog returns False, so nothing further happens.
        If Not openFileDialog.ShowDialog() Then Exit Sub

        ' Blank entries are dropped so later steps only see real paths.
        Dim fileNames = openFileDialog.FileNames.Where(Function(f) Not String.IsNullOrWhiteSpace(f)).ToArray
        Dim files = fileNames.Length
        Task.Run(Sub()
                 End Sub)

    End Sub

    ''' <summary>
    ''' Uses the same can-execute check as the plain file import.
    ''' </summary>
    Private _ImportWizardCommand As DelegateCommand = New DelegateCommand(AddressOf ImportWizard, AddressOf CanExecuteImportFile)
    Public ReadOnly Property ImportWizardCommand As DelegateCommand
        Get
            Return _ImportWizardCommand
        End Get
    End Property

    ''' <summary>
    ''' Does not open a dialog itself. It raises ImportFiles with the selected MediaId, no file list
    ''' (Nothing) and UseImportWizard set, so the wizard flow is left to the event's handler.
    ''' </summary>
    Private Sub ImportWizard()

        Dim callerType = GetDelegateCommandCallerType(New StackTrace)
        Dim props = New Dictionary(Of String, String) From {{"callerType", callerType.ToString}}
        MetricsWatcher.TrackEvent("ImportWizard", props)

        If _AllViewModelItems Is Nothing Then Exit Sub
        If _AllViewModelItems.Count = 0 Then Exit Sub

        Dim selectedItem = _AllViewModelItems.SelectedItem
        If selectedItem Is Nothing Then Exit Sub

        Dim wizardEventArgs = New IViewTileEditable.ImportFilesEventArgs(selectedItem.MediaId, Nothing) With {
            .UseImportWizard = True
        }

        RaiseEvent ImportFiles(Me, wizardEventArgs)

    End Sub

    ''' <summary>
    ''' Bound to ReplaceMediaAsync and enabled only while CanExecuteReplaceFile passes for the
    ''' current selection.
    ''' </summary>
    Private _ReplaceMediaCommand As DelegateCommand = New DelegateCommand(AddressOf ReplaceMediaAsync, AddressOf CanExecuteReplaceFile)
#Disable Warning IDE1006 ' Naming Styles
    Public ReadOnly Property ReplaceMediaCommand As DelegateCommand
#Enable Warning IDE1006 ' Naming Styles
        Get
            Return _ReplaceMediaCommand
        End Get
    End Property

    ''' <summary>
    ''' Needs a selected item whose TotalLength is not negative and which DbCoreShared lets the
    ''' current user edit. A length of zero still passes, while a length of -1 ms disables the
    ''' command.
    ''' </summary>
    Private Function CanExecuteReplaceFile() As Boolean

        If _AllViewModelItems Is Nothing Then Return False
        If _AllViewModelItems.Count = 0 Then Return False

        Dim selectedItem = _AllViewModelItems.SelectedItem
        If selectedItem Is Nothing Then Return False

        If selectedItem.TotalLength < TimeSpan.Zero Then Return False

        If Not DbCoreShared.CanEditMediaItem(selectedItem.MediaId, _CurrentUser) Then Return False

        Return True
    End Function

    ''' <summary>
    ''' The permission check only blocks export when a MediaItems permission set exists and
    ''' CanExportLocally is False. A missing user or permission set does not block, but the selected
    ''' item must still have playable content.
    ''' </summary>
    Private Function CanExecuteExportFile() As Boolean
        If CurrentUser?.MyriadPermissions?.MediaItems IsNot Nothing AndAlso
            CurrentUser.MyriadPermissions.MediaItems.CanExportLocally = False Then Return False
        If _AllViewModelItems Is Nothing Then Return False
        If _AllViewModelItems.Count = 0 Then Return False

        Dim selectedItem = _AllViewModelItems.SelectedItem
        If selectedItem Is Nothing Then Return False

        If selectedItem.HasPlayableContent = False Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Settable auto-property, unlike the read-only command properties above, with its own
    ''' can-execute function.
    ''' </summary>
    Property ExportTransportFileCommand As DelegateCommand = New DelegateCommand(AddressOf ExportTransportFileAsync, AddressOf CanExecuteTransportExportFile)

    ''' <summary>
    ''' Applies the same permission, selection and playable-content conditions as
    ''' CanExecuteExportFile.
    ''' </summary>
    Private Function CanExecuteTransportExportFile() As Boolean

        If CurrentUser?.MyriadPermissions?.MediaItems IsNot Nothing AndAlso CurrentUser.MyriadPermissions.MediaItems.CanExportLocally = False Then Return False
        If _AllViewModelItems Is Nothing Then Return False
        If _AllViewModelItems.Count = 0 Then Return False

        Dim selectedItem = _AllViewModelItems.SelectedItem
        If selectedItem Is Nothing Then Return False

        If selectedItem.HasPlayableContent = False Then Return False

        Return True
    End Function

    Property ExportMediaFileCommand As DelegateCommand = New DelegateCommand(AddressOf ExportMediaFileAsync, AddressOf CanExecuteExportFile)

    ''' <summary>
    ''' Any exception from Focus is swallowed, so a mouse-down never throws out of this handler.
    ''' </summary>
    Private Sub MediaGridView_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseDown
        'handles the issue of the ribbon losing the focus when the left mouse key is pushed down. 
        Try
            Focus()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The Apps (context-menu) key opens the context menu of the selected tile. It finds the
    ''' generated container for the selected item, marks it with this view in Tag, and places the
    ''' inner MediaItemViewBase's menu on that container.
    ''' </summary>
    Private Sub MediaGridView_PreviewKeyUp(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyUp
        If e.Key = Key.Apps Then
            ' Marked handled before the lookup, so the key goes no further even if no container is
            ' found.
            e.Handled = True
            Dim selectedItem = CType(MediaGridItemsControl.ItemContainerGenerator.ContainerFromItem(_AllViewModelItems.SelectedItem), FrameworkElement)
            If selectedItem IsNot Nothing Then
                selectedItem.Tag = Me
                Dim item = HelperWpf.FindVisualChild(Of MediaItemViewBase)(selectedItem)
                If Not item Is Nothing Then
                    Dim contextMenu As ContextMenu = CType(item, FrameworkElement).ContextMenu
                    contextMenu.PlacementTarget = selectedItem
                    contextMenu.IsOpen = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Item view sizes depend on the control's size, so they are recomputed on every resize.
    ''' </summary>
    Private Sub MediaGridItemsControl_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles MediaGridItemsControl.SizeChanged
        UpdateMediaItemViewItemsSizes()
    End Sub

    Private Sub Ribbon_Loaded(sender As Object, e As RoutedEventArgs)
        DevCompRibbon.SetupRibbon(sender, True)
    End Sub

    ''' <summary>
    ''' A released right button on the ribbon is marked handled, which stops that routed event from
    ''' bubbling on to parent elements.
    ''' </summary>
    Private Sub Ribbon_MouseUp(sender As Object, e As MouseButtonEventArgs)

        If e.ChangedButton = Input.MouseButton.Right And e.ButtonState = Input.MouseButtonState.Released Then
            e.Handled = True
        End If

    End Sub

    Public Event SelectedMediaItemChanged(selectedItem As MediaItemViewModel)
    ''' <summary>
    ''' Command states are refreshed on every change, even when the selection is cleared. The rest
    ''' runs only for a positive MediaId that differs from the last one, so reselecting id 42 right
    ''' after 42 only refreshes the commands.
    ''' </summary>
    Private Sub _AllViewModelItems_SelectedMediaItemChanged(sender As MediaItemsViewModel, selectedItem As MediaItemViewModel)

        HelperWpf.RaiseAllDelegateCommandCanExecutes(Me)

        If selectedItem Is Nothing Then Exit Sub

        Dim newMediaId = selectedItem.MediaId
        If newMediaId <= 0 Then Exit Sub

        If Not _LastSelectedMediaId.Equals(newMediaId) Then
            _LastSelectedMediaId = newMediaId
            Try
                ' Exceptions from notification handlers are swallowed so the preference updates
                ' and the SelectedMediaItemChanged event still happen.
                RaiseEvent SendEventNotification(Me, New EventNotificationStructure(EventNotificationStructure.SourceEnum.MediaView, New MediaItemSelectedNotificationMessage(selectedItem, StationId)))
            Catch ex As Exception
            End Try

            ' Smart info and the stored base and selected ids are only touched when a user is set.
            If _CurrentUser IsNot Nothing Then
                Try
                    If _TilePreferences.AutoShowSmartInfo Then RaiseEvent DisplaySmartInfo(Me, New IViewTileSmartInfoSource.DisplaySmartInfoItemEventArgs(SmartInfoEngineId, StationId, selectedItem))
                    _TilePreferences.LastBaseMediaId = CInt(_BaseMediaId)
                    _TilePreferences.LastSelectedMediaId = selectedItem.MediaId
                Catch ex As Exception
                End Try
            End If

            RaiseEvent SelectedMediaItemChanged(selectedItem)

        End If
    End Sub

    ''' <summary>
    ''' Double-clicking a search result switches to the home tab first, then jumps the grid to that
    ''' item's MediaId.
    ''' </summary>
    Private Sub SearchResultsList_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim dataGrid = TryCast(sender, ListView)
        If dataGrid Is Nothing Then Exit Sub
        Dim selectedItem = TryCast(dataGrid.SelectedItem, MediaItemViewModel)
        If selectedItem Is Nothing Then Exit Sub

        HomeTab.IsSelected = True
        JumpToMediaId(New Integer?(selectedItem.MediaId))
    End Sub

    Private Sub MediaGridView_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        UpdateMediaItemViewItemsSizes()

    End Sub

    Public Sub New()
        InitializeComponent()
        Dim licenseChecker = New PlayoutCoreLicenseChecker()
    End Sub

    Private _LogObserver As IDisposable
    ''' <summary>
    ''' Starts at 0, which no accepted selection (id &gt; 0) can equal, so the first real selection
    ''' always notifies.
    ''' </summary>
    Private _LastSelectedMediaId As Integer = 0
    Private _TilePreferences As New MediaGridTilePreferences

    Public Property TilePreferences As PreferencesBase
        Get
            Return _TilePreferences
        End Get
        Set(Value As PreferencesBase)

            ' Nothing is re-applied when an equal preferences object is assigned.
            If _TilePreferences Is Nothing OrElse Not _TilePreferences.Equals(Value) Then

                ' The value must be a MediaGridTilePreferences or Nothing, otherwise DirectCast
                ' throws.
                _TilePreferences = DirectCast(Value, MediaGridTilePreferences)

                ' Without a database the preferences are only stored, and the grid is left as it
                ' is until they are set again.
                If _TilePreferences IsNot Nothing AndAlso _MyriadDatabase IsNot Nothing Then
                    Dim refPre = _TilePreferences

                    ' Display updates are held off while columns, rows and position change, and
                    ' are turned back on at the end of this block.
                    AutoUpdateDisplay = False

                    NumberColumns = _TilePreferences.NumberColumns
                    NumberRows = _TilePreferences.NumberRows

                    UpdateMediaItemViewItemsSizes()

                    If _MyriadDatabase.IsMediaIdValid(refPre.LastBaseMediaId) And _MyriadDatabase.IsMediaIdValid(refPre.LastSelectedMediaId) Then
                        ' With 4 columns and 3 rows the window holds 12 ids, so a base of 100
                        ' covers 100–111. A stored selection of 105 restores base 100 with offset
                        ' 5, while 120 falls outside and goes through JumpToMediaId instead.
                        If IsInRange(refPre.LastSelectedMediaId, refPre.LastBaseMediaId, refPre.LastBaseMediaId + _NumberColumns * _NumberRows - 1) Then
                            SetBaseMediaId(refPre.LastBaseMediaId, False)
                            UpdateMediaDisplayAsync(refPre.LastSelectedMediaId - refPre.LastBaseMediaId, False)
                        Else
                            JumpToMediaId(refPre.LastSelectedMediaId)
                        End If
                    Else
                        ' If either stored id is no longer valid, the grid falls back to media id
                        ' 1.
                        Dim firstMediaId = 1
                        JumpToMediaId(firstMediaId)
                    End If
                    ' The last base id is reset to 0 and the back-navigation command is
                    ' re-evaluated against that reset value.
                    _LastBaseMediaId = 0
                    NavigationBackCommand.RaiseCanExecuteChanged()

                    ' A VB string comparison treats Nothing as empty, so both Nothing and "" lead
                    ' to automatic column widths.
                    If refPre.SearchResultsLayout > "" Then
                        Try
                            ' The stored layout is a JSON list of GridLayoutPreference, with
                            ' columns matched by FieldName. Each column's errors are swallowed
                            ' separately so one bad entry does not stop the others, and the outer
                            ' catch ignores malformed JSON.
                            Dim settings = JsonConvert.DeserializeObject(Of List(Of GridLayoutPreference))(refPre.SearchResultsLayout)
                            For Each p In settings
                                Try
                                    Dim cBase = SearchResultsGrid.Columns.Item(p.FieldName)
                                    If cBase IsNot Nothing Then
                                        cBase.Width = p.Width
                                        cBase.VisiblePosition = p.VisiblePosition
                                        cBase.Visible = p.Visible
                                    End If
                                Catch ex As Exception
                                End Try
                            Next

                        Catch ex As Exception
                        End Try
                        ' Automatic width is switched off whenever a layout string exists, even if
                        ' applying it failed.
                        _AutomaticColumnWidth = False
                    Else
                        _AutomaticColumnWidth = True
                    End If

                    AutoUpdateDisplay = True

                End If

                ' Both property names are raised because both properties return the same field.
                NotifyPropertyChanged("TilePreferences")
                NotifyPropertyChanged("MediaGridTilePreferences")
            End If
        End Set
    End Property

    Public ReadOnly Property MediaGridTilePreferences As MediaGridTilePreferences
        Get
            Return _TilePreferences
        End Get
    End Property

    ''' <summary>
    ''' Goes through the setter, so defaults are fully re-applied once a database is present.
    ''' </summary>
    Public Sub ResetPreferences() Implements IViewTilePreferences.ResetPreferences
        TilePreferences = New MediaGridTilePreferences
    End Sub

    Private _SearchStartDragPoint As Point

    Private Sub SearchResultsGrid_RowDoubleClick(sender As Object, e As MouseButtonEventArgs)

        Dim row = TryCast(sender, Xceed.Wpf.DataGrid.DataRow)
        If row Is Nothing Then Exit Sub

        Dim selectedItem = TryCast(row.DataContext, MediaItemViewModel)

        If selectedItem Is Nothing Then Exit Sub

        HomeTab.IsSelected = True
        JumpToMediaId(New Integer?(selectedItem.MediaId))

    End Sub

    ''' <summary>
    ''' Records the press position in root coordinates; the mouse-move handler measures from this
    ''' point to decide whether a drag has started.
    ''' </summary>
    Private Sub SearchResultsGrid_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles SearchResultsGrid.PreviewMouseLeftButtonDown

        Dim currentPoint = e.GetPosition(Nothing)
        _SearchStartDragPoint = currentPoint

    End Sub


    Private Sub SearchResultsGrid_MouseMove(sender As Object, e As MouseEventArgs) Handles SearchResultsGrid.MouseMove
        Dim currentPoint = e.GetPosition(Nothing)
        Dim diff = _SearchStartDragPoint - currentPoint

        If e.LeftButton = MouseButtonState.Pressed Then
            ' A drag starts only with the left button held and movement beyond the system minimum.
            ' For example, with a 4-pixel minimum, a 5-pixel horizontal move starts a drag and a
            ' 3-pixel move does not.
            If (Math.Abs(diff.X) > SystemParameters.MinimumHorizontalDragDistance OrElse
                Math.Abs(diff.Y) > SystemParameters.MinimumVerticalDragDistance) Then

                Dim dataGrid = TryCast(sender, DataGridControl)
                If dataGrid Is Nothing Then Exit Sub

                ' Drags that start outside a data row, such as on a header, are ignored, and the
                ' start point is reset.
                Dim visualUpElement = HelperWpf.FindParent(Of Xceed.Wpf.DataGrid.DataRow)(e.OriginalSource)
                If visualUpElement Is Nothing Then
                    _SearchStartDragPoint = Nothing
                    Exit Sub
                End If

                Dim item = TryCast(dataGrid.CurrentItem, MediaItemViewModel)
                If item IsNot Nothing Then
                    ' The view model is wrapped under the GongSolutions drag-and-drop format name,
                    ' so drop handlers that read that format receive it directly.
                    Dim obj As New DataObject(GongSolutions.Wpf.DragDrop.DragDrop.DataFormat.Name, item)
                    Try
                        ' DoDragDrop blocks until the drop finishes, and any exception is
                        ' swallowed. The start point is then cleared so the same press cannot
                        ' start a second drag.
                        System.Windows.DragDrop.DoDragDrop(dataGrid, obj, DragDropEffects.Copy)
                    Catch ex As Exception
                    End Try
                End If
                _SearchStartDragPoint = Nothing
            End If
        End If

    End Sub

    ''' <summary>
    ''' Stays True until a column's ActualWidth changes or a saved layout string is applied.
    ''' </summary>
    Private _AutomaticColumnWidth As Boolean = True

    Private Sub SearchResultsColumn_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName = "ActualWidth" Then _AutomaticColumnWidth = False
    End Sub

    ''' <summary>
    ''' An initial count of 1 lets only one holder in at a time.
    ''' </summary>
    Private ReadOnly _JogSemaphore As New SemaphoreSlim(1)


End Class
