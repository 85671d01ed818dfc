Imports GaldeLio.Common5
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.MyriadCore5.Splits
Imports GaldeLio.MyriadDatabaseCore5.Stations
Imports GaldeLio.MyriadDatabaseCore5.Ui.Splits
Imports GaldeLio.MyriadMediaEngineCore5
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Markup
Imports Xceed.Wpf.DataGrid
Imports Xceed.Wpf.Toolkit
Imports GongSolutions.Wpf.DragDrop
Imports GaldeLio.MyriadDatabaseCore5.DataMappers

Namespace Splits



''' <summary> Window to edit the split groups and their media assignments for each station </summary>
Public Class EditSplitGroupsWindow : Implements INotifyPropertyChanged
   Implements IDropTarget

   Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
   ''' <summary>
   ''' Property names are passed as literals and must match the property names exactly, or bindings
   ''' won't update.
   ''' </summary>
   Protected Friend Sub NotifyPropertyChanged(propName As String)
      RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
   End Sub

#Region " Properties "
   Private ReadOnly _WindowWatcher As WindowWatcher

   Private _MyriadDatabase As MyriadDatabase
   Public Property MyriadDatabase As MyriadDatabase
      Get
         Return _MyriadDatabase
      End Get
      Set(value As MyriadDatabase)
         ' Raises the change only when the value differs. Setting Nothing while the field is
         ' already Nothing still raises it.
         If _MyriadDatabase Is Nothing OrElse Not _MyriadDatabase.Equals(value) Then
            _MyriadDatabase = value
            Me.NotifyPropertyChanged("MyriadDatabase")
         End If
      End Set
   End Property

   Private _ViewModel As EditSplitGroupsViewModel
   Public Property ViewModel As EditSplitGroupsViewModel
      Get
         Return _ViewModel
      End Get
      Set(value As EditSplitGroupsViewModel)
         If _ViewModel Is Nothing OrElse Not _ViewModel.Equals(value) Then
            _ViewModel = value
            DataContext = value
            Me.NotifyPropertyChanged("ViewModel")
         End If
      End Set
   End Property

#End Region

#Region " Startup "

   ''' <summary> Make new split group editing window </summary>
   ''' <param name="myriadDatabase">
   ''' Reference to the Myriad Database object for the current database.
   ''' </param>
   Public Sub New(myriadDatabase As MyriadDatabase)
      _WindowWatcher = New WindowWatcher(Me)
      InitializeComponent()
      Me.MyriadDatabase = myriadDatabase
   End Sub

   Private Async Sub Me_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
      ' Without this, WPF formats bound numbers and times with its default en-US language, not the
      ' user's culture.
      Me.Language = XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)
      HelperWpf.RemoveWindowControlBoxes(Me)
      Await LoadDetailsAsync()
   End Sub

#End Region

#Region " Window operations "

   Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
      _WindowWatcher.UserClickedCancel()
      Me.Close()
   End Sub

   Private Sub MediaIdUpDown_ValueChanged(sender As Object, e As EventArgs)
      If TypeOf sender Is IntegerUpDown Then
         'Changing a media ID value - update the caption in the rest of the row
         If TypeOf TryCast(sender, IntegerUpDown)?.DataContext() Is SplitGroupSetMediaAssignment Then
            With DirectCast(sender.DataContext(), SplitGroupSetMediaAssignment)
               ' Reloads the item for the new ID so the caption and the rest of the cell follow
               ' the typed number, which the binding passes on only after this event.
               .MediaId = If(DirectCast(sender, IntegerUpDown).Value, 0)
               .SetFromMediaItem(_MyriadDatabase.Media.ReadItem(.MediaId, True))
            End With
         End If
      End If
   End Sub

   ''' <summary> Called if something is dragged over the window </summary>
   ''' <param name="dropInfo"> Information for the drop operation </param>
   Private Sub DragOver(dropInfo As IDropInfo) Implements IDropTarget.DragOver
      'Only accept the dropped items if they are media items
      If DbCoreShared.GetMediaItemFromObject(dropInfo?.Data) IsNot Nothing Then dropInfo.Effects = DragDropEffects.Copy
   End Sub

   ''' <summary> Called if something is dropped onto the split group grid </summary>
   ''' <param name="dropInfo"> Information for the drop operation </param>
   Private Sub Drop(dropInfo As IDropInfo) Implements IDropTarget.Drop
      Dim dropMedia As MediaItem = DbCoreShared.GetMediaItemFromObject(dropInfo?.Data)
      If dropMedia Is Nothing Then

         'Not media, no can do
         dropInfo.Effects = DragDropEffects.None

      Else

         'Add to a group: look for the appropriate place to drop
         If TypeOf dropInfo.VisualTarget Is FrameworkElement Then
            With TryCast(dropInfo.VisualTarget, FrameworkElement)
               ' The drop target is an element inside a cell, whose own DataContext is the
               ' assignment. The group set is taken from the enclosing grid row instead.
               Dim targetRow As Xceed.Wpf.DataGrid.DataRow = HelperWpf.FindParent(Of Xceed.Wpf.DataGrid.DataRow)(dropInfo.VisualTarget)
               Dim targetGroupSet As SplitGroupSet = TryCast(targetRow?.DataContext, SplitGroupSet)

               Dim targetAssignment As SplitGroupSetMediaAssignment = TryCast(.DataContext, SplitGroupSetMediaAssignment)
               If targetAssignment IsNot Nothing Then

                  'Dropping on a media cell: add to this cell
                  targetAssignment.MediaId = dropMedia.MediaId
                  ' Only an empty title is filled from the dropped media, so a title the user
                  ' typed is kept.
                  If String.IsNullOrWhiteSpace(targetGroupSet.SharedGroupTitle) Then targetGroupSet.SharedGroupTitle = dropMedia.SimpleTitle(True)
                  dropInfo.Effects = DragDropEffects.Copy

               ElseIf TypeOf dropInfo.VisualTarget Is System.Windows.Controls.TextBox Then

                  'Dropping on the group title: add to all cells across the row
                  If TryCast(targetRow?.DataContext, SplitGroupSet) IsNot Nothing Then
                     ' Dropping on the title text box puts the same media on every station's cell
                     ' in the row.
                     With DirectCast(targetRow.DataContext, SplitGroupSet)
                        For Each assignment As SplitGroupSetMediaAssignment In .PerStationMediaAssignment
                           assignment.MediaId = dropMedia.MediaId
                        Next
                        If String.IsNullOrWhiteSpace(.SharedGroupTitle) Then .SharedGroupTitle = dropMedia.SimpleTitle(True)
                     End With
                     dropInfo.Effects = DragDropEffects.Copy
                  End If

               End If
            End With
         End If
      End If
   End Sub

   ''' <summary> Called when the user clicks on the edit popup button </summary>
   ''' <param name="sender">
   ''' Control that generated the event
   ''' </param>
   ''' <param name="e">
   ''' Event argument that identifies the event details
   ''' </param>
   Private Sub EditRangeTitle_OnClick(sender As Object, e As System.Windows.RoutedEventArgs)

      If TypeOf sender?.DataContext Is SplitGroupRange Then

         'Get the range from this row
         Dim rangeInDisplay = DirectCast(sender.DataContext, SplitGroupRange)

         'Pop up text editing window so they can change this
         Dim newRangeTitle As String = ""
         ' The title is limited to 250 characters of any kind. On cancel the existing title stays.
         If GoodInputbox.Show(Me, "Group Range Title:", newRangeTitle, rangeInDisplay.RangeTitle, "Information Request",
                               New GoodInputBoxParams(GoodInputBoxParams.ValidCharsEnum.All, 250)) Then

            'OK - set the new title
            rangeInDisplay.RangeTitle = newRangeTitle

         End If
      End If

   End Sub

#End Region

#Region " Loading & Saving Information "

   ''' <summary> Load the list of options into the main window </summary>
   Public Async Function LoadDetailsAsync() As Task
      ' This one template is shared by every station column added below.
      Dim idTemplate = Me.FindResource("MediaIdTemplate")

      'Load the list of split group ranges (we don't need their sets just yet)
      Dim splitGroupRngs As List(Of SplitGroupRange) = _MyriadDatabase.ReadSplitGroupRanges(False)

      'Create the view model from the ranges
      Dim newViewModel As New EditSplitGroupsViewModel(splitGroupRngs)
      With newViewModel

         'Load all stations
         Dim readStationsAsync = _MyriadDatabase.ReadStationInfosAsync(StationInfo.StationTypeEnum.Playout, True, False)
         Try
            ' Awaiting through WhenAll means the Result read below doesn't block.
            Await Task.WhenAll(readStationsAsync)

            'Get the list of stations
            Dim stationInfos = readStationsAsync.Result.ToList()
            If stationInfos IsNot Nothing Then

               'Only keep the stations that have no parent
               stationInfos = (From s In stationInfos
                               Where Not s.ParentStationId.HasValue
                               Select s).ToList()

               'Create a view model for each station
               Dim stationList As New List(Of StationInfoViewModel)
               ' Used as a set of distinct media IDs, so every caption comes from one batch read
               ' after the loop. The Boolean value is never read.
               Dim mediaIdsToFetch As New Dictionary(Of Integer, Boolean)
               For stationIndex As Integer = 0 To stationInfos.Count - 1

                  'Create a new view model for this station
                  Dim targetStation As StationInfo = stationInfos(stationIndex)
                  Dim stationViewModel As New StationInfoViewModel() With {
                     .Model = targetStation, .StationLogoFilename = Me._MyriadDatabase.GetStationLogoFilename(targetStation.StationId)}

                  'Read the enabler code, set the parent and add the station
                  stationViewModel.EnablerCodeInfo = Await _MyriadDatabase.ReadStationEnablerCodeAsync(targetStation.StationId, False, False, False)
                  ' The parent is looked up only among stations already added, so a parent must
                  ' come before its children in the list.
                  If targetStation.ParentStationId IsNot Nothing Then stationViewModel.ParentStation =
                     (From i As StationInfoViewModel In stationList
                      Where i.Model.StationId = targetStation.ParentStationId).FirstOrDefault()
                  stationList.Add(stationViewModel)

               Next

               'Add to the list of stations in the view model
               .SplitStations = stationList

               'Add each split group station as a column
               For splitIndex As Integer = 0 To stationList.Count - 1

                  'Add the column for this split group
                  Dim targetStation As StationInfo = stationList(splitIndex).Model
                  ' Each station column binds to the assignment at the same index as the station
                  ' in SplitStations, e.g. the third station binds "PerStationMediaAssignment[2]".
                  ' The order of SplitStations, the grid columns and every set's assignment list
                  ' must stay the same.
                  SplitGroupsDataGrid.Columns.Add(New Column() With {
                     .Title = targetStation.StationName, .FieldName = $"PerStationMediaAssignment[{splitIndex}]", .CellHorizontalContentAlignment = HorizontalAlignment.Stretch,
                     .CellContentTemplate = idTemplate, .Width = New ColumnWidth(1, ColumnWidthUnitType.Star), .MinWidth = 120})

                  'Load the split groups for this station and add them
                  Dim targetStationGroups = Await _MyriadDatabase.ReadSplitGroupsAsync(targetStation.StationId, False)

                  'Create a 'Set Media ID Assignment' object for this split, station, and range
                  '(if we don't have one yet)
                  For Each targetSplitGroup In targetStationGroups
                     ' Groups whose ID falls in no loaded range are skipped and never shown.
                     Dim targetGroupRange As SplitGroupRangeViewModel = .GetRangeForGroupId(targetSplitGroup.GroupId)
                     If targetGroupRange IsNot Nothing Then
                        'Find the group set to put this in
                        Dim targetGroupAssignment As SplitGroupSet = (From g As SplitGroupSet In targetGroupRange.Groups
                                                                      Where g.GroupId = targetSplitGroup.GroupId).FirstOrDefault
                        If targetGroupAssignment IsNot Nothing Then

                           'Check if we need to populate this section
                           With targetGroupAssignment
                              ' The first station in list order that has this group creates the
                              ' slot list and supplies the shared title, sweeper flag and time
                              ' stretch. Later stations only fill their own slot.
                              If .PerStationMediaAssignment Is Nothing Then

                                 'Create the media assignments
                                 .PerStationMediaAssignment = New System.Collections.ObjectModel.ObservableCollection(Of SplitGroupSetMediaAssignment)
                                 .SharedGroupTitle = targetSplitGroup.GroupTitle
                                 .SharedIsSweeper = targetSplitGroup.IsSweeper
                                 With .TimeStretch
                                    ' A positive PriorityLength means time stretch is on. Zero or
                                    ' negative means off, and the editor then shows 10 seconds as
                                    ' a starting value.
                                    If targetSplitGroup.PriorityLength > TimeSpan.Zero Then
                                       .UseTimeStretchDuration = True
                                       .TimeStretchDuration = ModGeneral.Max(targetSplitGroup.PriorityLength, TimeSpan.Zero)
                                    Else
                                       .UseTimeStretchDuration = False
                                       .TimeStretchDuration = TimeSpan.FromSeconds(10)
                                    End If
                                 End With
                                 ' One slot per station is created up front, so indexing by
                                 ' splitIndex stays in range for every later station.
                                 For targetStationIndex = 0 To newViewModel.SplitStations.Count - 1
                                    .PerStationMediaAssignment.Add(New SplitGroupSetMediaAssignment())
                                 Next

                              End If

                              'Update the media assignment for this station
                              .PerStationMediaAssignment(splitIndex).MediaId = targetSplitGroup.MediaId
                              ' The caption is cleared here and only filled after the batch read.
                              ' An ID that the read doesn't return keeps an empty caption.
                              .PerStationMediaAssignment(splitIndex).MediaCaption = ""
                              ' IDs of zero or below mean no media and are never fetched.
                              If targetSplitGroup.MediaId > 0 AndAlso Not mediaIdsToFetch.ContainsKey(targetSplitGroup.MediaId) Then
                                 mediaIdsToFetch.Add(targetSplitGroup.MediaId, False)
                              End If

                           End With

                        End If

                     End If

                  Next

               Next

               'Fetch the required media items
               Dim mediaItemResults As ObjectResult(Of MediaItems) =
                  Await _MyriadDatabase.Media.ReadItemsAsync(mediaIdsToFetch.Keys.ToList(), 0, False, MediaItem.AdditionalInfoEnum.None)

               'For each item with a media ID of non-zero, set the caption from the media item
               For Each targetGroupSet In .AllGroupSets

                  'Get the media items for this split group set
                  If targetGroupSet.PerStationMediaAssignment Is Nothing Then

                     'Create the media assignments
                     targetGroupSet.PerStationMediaAssignment = New System.Collections.ObjectModel.ObservableCollection(Of SplitGroupSetMediaAssignment)
                     ' Sets that no station has a record for get empty slots for every station and
                     ' no title.
                     targetGroupSet.SharedGroupTitle = ""
                     For targetStationIndex = 0 To newViewModel.SplitStations.Count - 1
                        targetGroupSet.PerStationMediaAssignment.Add(New SplitGroupSetMediaAssignment())
                     Next

                  End If
                  For Each targetMediaAssignment In targetGroupSet.PerStationMediaAssignment
                     If targetMediaAssignment.MediaId > 0 Then

                        'Check if we have this in the list
                        Dim foundMedia As MediaItem = (From m In mediaItemResults.Result
                                                       Where m.MediaId = targetMediaAssignment.MediaId).FirstOrDefault()

                        'If found, set the caption
                        If foundMedia IsNot Nothing Then
                           targetMediaAssignment.SetFromMediaItem(foundMedia)
                        End If

                     End If

                  Next

               Next

            End If

         Catch exAgg As AggregateException
            ReportError("reading the information from the database", exAgg, False)
         Catch ex As Exception
            ReportError("reading the information from the database", ex, False)
         End Try

      End With
      ' Assigned once at the end so bindings see the complete model. If loading failed, whatever
      ' was filled before the error is still shown.
      ViewModel = newViewModel
   End Function

   Private Async Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
      ' Recorded before saving starts, so it still counts as OK when the save stops partway.
      _WindowWatcher.UserClickedOk()
      With ViewModel
         Using busyCursor As New WaitCursor()

            'Save all our split group ranges
            _MyriadDatabase.WriteSplitGroupRanges(.AllGroupRanges.Select(Function(r) r.RangeInformation).ToList)

            'Update all "shared GroupTitle" values with any captions
            For Each targetSet In .AllGroupSets
               ' A set with no title takes the first non-empty media caption. If there is none, it
               ' falls back to "Group" plus its ID, e.g. GroupId 12 becomes "Group 12".
               If String.IsNullOrWhiteSpace(targetSet.SharedGroupTitle) And targetSet.HasAssignments() Then
                  targetSet.SharedGroupTitle = targetSet.PerStationMediaAssignment.
                     Where(Function(s) s.MediaCaption > "").Select(Function(s) s.MediaCaption).FirstOrDefault()
                  If String.IsNullOrWhiteSpace(targetSet.SharedGroupTitle) Then
                     targetSet.SharedGroupTitle = $"Group {targetSet.GroupId}"
                  End If
               End If
            Next

            'Update all per-split group data for this split (they should appear in the default split group for the FM stations)
            For splitStationIndex = 0 To .SplitStations.Count - 1

               'Update this station's assignments
               Dim targetStation As StationInfoViewModel = .SplitStations(splitStationIndex)
               Dim targetStationGroups As New List(Of SplitGroup)

               'Fetch all groups for this station if we have a match anywhere (including an empty group title,
               'to erase the entire row)
               For Each targetGroupSet In .AllGroupSets
                  With targetGroupSet
                     ' Sets with neither a title nor any assignment are left out of this station's
                     ' list.
                     If Not String.IsNullOrWhiteSpace(.SharedGroupTitle) OrElse .HasAssignments() Then
                        Dim targetStationGroup As SplitGroupSetMediaAssignment = .PerStationMediaAssignment(splitStationIndex)
                        targetStationGroups.Add(
                           New SplitGroup(.GroupId) With {
                              .GroupTitle = targetGroupSet.SharedGroupTitle, .IsSweeper = targetGroupSet.SharedIsSweeper,
                              .PriorityLength = If(targetGroupSet.TimeStretch.UseTimeStretchDuration,
                                                   targetGroupSet.TimeStretch.TimeStretchDuration, TimeSpan.FromSeconds(-1)),
                              .MediaId = targetStationGroup.MediaId,
                              .ShortestLength = targetStationGroup.Duration, .LongestLength = targetStationGroup.Duration
                           })
                     End If
                  End With
               Next

               'Write to the database
               If Await _MyriadDatabase.WriteSplitGroupsAsync(targetStation.Model.StationId, targetStationGroups, True, False) = False Then Exit Sub

            Next

         End Using
      End With

      Try
         ' Any exception raised while closing is discarded, because the data is already written.
         Me.Close()
      Catch ex As Exception
      End Try

   End Sub

#End Region

End Class
End Namespace
