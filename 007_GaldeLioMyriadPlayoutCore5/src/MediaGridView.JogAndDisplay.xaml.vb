' Handles resizing, jog input and page refresh for a media grid view. On resize, the three text
' columns share whatever width the other columns leave free. Jog input passes through a
' non-blocking semaphore and becomes a one-item scroll up or down, while the shuttle and play
' hooks do nothing. UpdateMediaDisplayAsync reads the block of media IDs that starts at
' _BaseMediaId and fills the grid. It copies that block into the existing view-model slots,
' restores the selection, cancels any pending display refresh and points the database change
' notification at the same ID range.
Imports System.ComponentModel
Imports System.IO
Imports System.Threading
Imports System.Windows.Media.Animation
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports Xceed.Wpf.DataGrid
Imports System.Threading.Tasks
Imports GaldeLio.MyriadMediaEngineCore5.MediaItem
Imports FluentFTP
Imports System.Net.Http
Imports System.Web
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadMediaEngineCore5.Utils
Imports GaldeLio.MyriadDatabaseCore5.DbCoreShared


Partial Public Class MediaGridView
    Inherits System.Windows.Controls.UserControl

    ' commands for media player

    Private Sub SearchResultsGrid_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs) Handles SearchResultsGrid.SizeChanged

        ' This runs only while automatic column width is enabled, and the flag stays set
        ' afterwards.
        If _AutomaticColumnWidth Then
            Dim gridControl As DataGridControl = Me.SearchResultsGrid

            ' The scroll content presenter gives the visible width inside the grid's template. If
            ' no presenter exists yet, the resize is ignored.
            Dim presenters = HelperWpf.FindVisualChildren(Of System.Windows.Controls.ScrollContentPresenter)(Me.SearchResultsGrid)
            If presenters Is Nothing OrElse presenters.Count = 0 Then
                gridControl = Nothing
                Exit Sub
            End If

            Dim scrollContentPresenter = presenters.FirstOrDefault(Function(p) p.Name = "PART_ScrollContentPresenter")

            If Not IsNothing(scrollContentPresenter) Then
                Dim maxWidth = scrollContentPresenter.ActualWidth

                ' A zero width means the control has not been laid out yet, and dividing that
                ' width would give useless column widths.
                If maxWidth <= 0 Then
                    Exit Sub
                End If

                Dim reservedWidth As Double = 0

                ' These three columns are resized below, so their current widths are left out of
                ' the reserved total.
                Dim ignoreColumns As New List(Of String)({"ItemTitle", "ItemSubTitle", "ItemDescription"})

                For Each column As Xceed.Wpf.DataGrid.ColumnBase In gridControl.Columns
                    ' Every other column with a positive width keeps that width, and it is
                    ' subtracted from the free space.
                    If column.Width.Value > 0 And ignoreColumns.IndexOf(column.FieldName) < 0 Then
                        reservedWidth += column.Width.Value
                    End If
                Next

                Dim availableWidth As Double = maxWidth - reservedWidth
                ' The free space is split into eight parts: three each for title and subtitle and
                ' two for description. For example, a width of 1000 with 200 reserved gives 800 /
                ' 8 = 100, so the columns get 300, 300 and 200.
                Dim widthPerAutoColumn = availableWidth / 8

                ' When the other columns fill or exceed the view, the text columns keep their old
                ' widths rather than getting zero or negative ones.
                If widthPerAutoColumn <= 0 Then
                    Exit Sub
                End If

                gridControl.Columns("ItemTitle").Width = widthPerAutoColumn * 3
                gridControl.Columns("ItemSubTitle").Width = widthPerAutoColumn * 3
                gridControl.Columns("ItemDescription").Width = widthPerAutoColumn * 2
            End If

            gridControl = Nothing
            _AutomaticColumnWidth = True
        End If
    End Sub

    ''' <summary>
    ''' Jog control
    ''' </summary>
    ''' <param name="jog"></param>
    ''' <remarks></remarks>
    Public Sub DoJog(jog As IJogable.JogDirection) Implements IJogable.DoJog
        ' Wait(0) tests the semaphore without blocking, so a jog that arrives while another holds
        ' it is dropped rather than queued.
        If _JogSemaphore.Wait(0) Then
            Try
                ' Backwards moves the selection up one item and Forwards moves it down one; any
                ' other direction is ignored.
                Select Case jog
                    Case IJogable.JogDirection.Backwards
                        ScrollItemUpAsync()
                    Case IJogable.JogDirection.Forwards
                        ScrollItemDownAsync()
                End Select
            Catch ex As Exception

            Finally
                ' The release is in Finally so that a failing scroll cannot leave jogging locked.
                _JogSemaphore.Release()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Shuttle control
    ''' </summary>
    ''' <param name="shuttleAmount"></param>
    ''' <remarks></remarks>
    Public Sub DoShuttleStart(shuttleAmount As Integer) Implements IJogable.DoShuttleStart

    End Sub

    Public Sub DoShuttleFinish() Implements IJogable.DoShuttleFinish

    End Sub

    ''' <summary>
    ''' Play/Pause control
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub DoPlayPause() Implements IMediaView.DoPlayPause

    End Sub


    Public Sub DoPlayHook() Implements IMediaView.DoPlayHook

    End Sub

    ''' <summary>
    ''' Carries the kind of media edit requested along with the item view model that the base edit
    ''' arguments hold.
    ''' </summary>
    Public Class EditMediaItemEventArgs
        Inherits IViewTileEditable.EditItemEventArgs
        Public EditType As EditMediaTypeEnum
        Public Sub New(itemView As MediaItemViewModel, editType As EditMediaTypeEnum)
            MyBase.New(itemView)
            Me.EditType = editType
        End Sub
    End Class

    ''' <summary>
    ''' Returns False when there is no database or the read returns nothing, leaving the view
    ''' unchanged, and True once the slots, selection and notification have been updated. silentMode
    ''' is passed straight to the database read.
    ''' </summary>
    Private Async Function UpdateMediaDisplayAsync(itemSelection As MediaItemSelection, silentMode As Boolean) As Task(Of Boolean)

        If _MyriadDatabase Is Nothing Then
            Return False
        End If

        Dim oldSelectedMediaId As Integer = 0
        Dim oldSelectedItemIndex As Integer = 0

        If Not _AllViewModelItems Is Nothing Then
            oldSelectedItemIndex = _AllViewModelItems.SelectedIndex
            ' The selection has to be captured before the slots are overwritten. Depending on the
            ' mode, either the index or the selected media ID is kept, and the ID falls back to
            ' the page's first ID when the selected ID is not positive.
            If itemSelection = MediaItemSelection.PreserveIndex Then
                oldSelectedItemIndex = _AllViewModelItems.SelectedIndex
            ElseIf itemSelection = MediaItemSelection.PreserveMediaId Then
                oldSelectedMediaId = _AllViewModelItems.SelectedMediaId
                If oldSelectedMediaId <= 0 Then
                    oldSelectedMediaId = _BaseMediaId
                End If
            End If
            ' A negative index, meaning nothing is selected, is clamped to the first slot.
            If oldSelectedItemIndex < 0 Then
                oldSelectedItemIndex = 0
            End If
        End If

        ' read from database

        Dim databaseAdditionalInfo As MediaItem.AdditionalInfoEnum = MediaItem.AdditionalInfoEnum.FullAttributes
        ' All images are requested only when the tile preferences ask to show images.
        If Not (_TilePreferences Is Nothing) AndAlso _TilePreferences.ShowImages Then
            databaseAdditionalInfo = databaseAdditionalInfo Or MediaItem.AdditionalInfoEnum.AllImages
        End If

        Dim newStartId As Long = _BaseMediaId
        ' The page covers one ID per grid cell. For example, base 100 with 4 columns and 3 rows
        ' reads IDs 100 to 111.
        Dim newEndId As Long = newStartId + NumberColumns * NumberRows - 1

        Dim items As MediaItems = Await _MyriadDatabase?.Media?.ReadItemsRangeAsync(newStartId,
                                                                                    newEndId,
                                                                                    _AttributesStationId,
                                                                                    True,
                                                                                   databaseAdditionalInfo,
                                                                                   silentMode)


        If items Is Nothing Then
            Return False
        End If

        ' The page-scroll commands re-check whether they can run, since the base ID and the read
        ' result may have changed that.
        ScrollPageLeftCommand.RaiseCanExecuteChanged()
        ScrollPageRightCommand.RaiseCanExecuteChanged()


        ' Transfer items retrieved from database to view model
        Dim newViewModel = _AllViewModelItems
        ' we don't need to clear old view models because we'll only keep the required

        Dim numberItems As Integer = items.Count
        For i As Integer = 0 To numberItems - 1

            Dim item As MediaItem = items.Item(i)
            Dim hasOrphanedMedia = False
            With item
                ' Some items have no stored location, an unknown content state and no length. For
                ' these, a file name is taken from the database for the new audio format, and if
                ' that file exists the location is stored and the item is flagged as orphaned
                ' media.
                If (Not .SavedInDatabase) And (.ContentExists = ContentExistsEnum.Unknown) And (Not .HasLength) Then
                    ' SavedInDatabase = False => mediaLocation field is not populated
                    Dim mediaFilename = .MediaLocation
                    If String.IsNullOrEmpty(mediaFilename) Then
                        mediaFilename = _MyriadDatabase?.Media?.GetItemFilename(.MediaId, _MyriadDatabase.DatabaseSettings.Media.NewAudioFormat.FormatType)
                    End If
                    If Not String.IsNullOrEmpty(mediaFilename) Then
                        ' if media file exists we store the new location
                        If CheckFileExists(mediaFilename) Then
                            .MediaLocation = mediaFilename
                            hasOrphanedMedia = True
                        End If
                    End If
                End If
            End With


            ' Slots are reused in place. Only as many items as there are view models are
            ' transferred, and any extra items are dropped.
            If i < newViewModel.Count Then
                newViewModel.Item(i).MediaItem = item
                newViewModel.Item(i).HasOrphanedMedia = hasOrphanedMedia

                SetMediaItemViewModelFromDatabase(newViewModel.Item(i),
                                                  _MyriadDatabase,
                                                  StationId,
                                                  _AttributesStationId)
            End If
        Next

        Dim numberItemsRead As Integer = items.Count
        ' Slots past the last item read, such as on a partly filled page, are blanked along with
        ' every attribute reference, so values from the previous page do not remain.
        For i As Integer = numberItemsRead To newViewModel.Count - 1
            With newViewModel.Item(i)
                .MediaItem = Nothing
                .HasOrphanedMedia = False
                .CategoryAttribute = Nothing
                .SecondCategoryAttribute = Nothing
                .TypeAttribute = Nothing
                .GenderAttribute = Nothing
                .EraAttribute = Nothing
                .TagAttributes = Nothing
                .ItemTypeInfo = Nothing
            End With
        Next


        If newViewModel.Count > 0 Then
            ' Any value other than the named modes is used as a slot index, and a negative one
            ' selects the first slot.
            Select Case itemSelection
                Case MediaItemSelection.PreserveIndex
                    newViewModel.SelectedIndex = oldSelectedItemIndex
                Case MediaItemSelection.PreserveMediaId
                    newViewModel.SelectedMediaId = oldSelectedMediaId
                Case MediaItemSelection.ResetToFirst
                    newViewModel.SelectedIndex = 0
                Case MediaItemSelection.DontSelect
                Case Else
                    ' >= 0
                    If itemSelection >= 0 Then
                        newViewModel.SelectedIndex = itemSelection
                    Else
                        newViewModel.SelectedIndex = 0
                    End If
            End Select
        End If

        ' A refresh that is still running is cancelled and discarded, because it was started for
        ' the previous contents.
        If Not _RefreshDisplayTask Is Nothing Then
            If Not _RefreshDisplayTask.IsCompleted Then
                If Not _RefreshDisplayCancelSource Is Nothing Then
                    _RefreshDisplayCancelSource.Cancel()
                    _RefreshDisplayCancelSource = Nothing
                End If
            End If
            _RefreshDisplayTask = Nothing
        End If


        ' The change notification is pointed at the same start and end IDs as the read, so changes
        ' to these rows' modification time can be detected. It is then started with a delay of
        ' 1250.
        If Not _DatabaseNotification Is Nothing Then
            With _DatabaseNotification
                .SetupNotification(New SqlNotification.NotificationParams("SELECT [Media].[LastModifiedDateUtc] " &
                                        "FROM dbo.Media " &
                                        "WHERE [MediaId]>=" & "@StartId AND [MediaId]<=" & "@EndId " &
                                        "ORDER BY MediaId ASC;", 'DB-LAST-MODIFIED
                                    New List(Of SqlNotification.NotificationParameter)(
                                        New SqlNotification.NotificationParameter() {
                                    New SqlNotification.NotificationParameter("@StartId", newStartId),
                                    New SqlNotification.NotificationParameter("@EndId", newEndId)})),
                False)
                .StartNotificationDelayed(1250)
            End With
        Else
            ' new database notification is created and started by PageLoad event
        End If

        Return True
    End Function

End Class
