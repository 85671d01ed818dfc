' Edits one advert line's required plays for each day and hour in a grid, chooses an optional tail
' media item, and keeps named presets of those counts in the database. Setting the AdvertLine
' dependency property subscribes to the line's PropertyChanged and refreshes the tail title.
' Changes to the line, grid edits and preset applies are all passed on as Edited. Setting
' MyriadDatabase loads the presets, which selects the first one and updates the preset commands.
' The tail title is looked up through a one-shot 750 ms timer and shows "..." until the lookup
' runs.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports GaldeLio.Common5
Imports GaldeLio.MyriadDatabaseCore5.Adverts
Imports GaldeLio.MyriadMediaEngineCore5
Imports Newtonsoft.Json
Imports Prism.Commands

''' <summary>
''' Acts as its own binding source through INotifyPropertyChanged, and also holds the AdvertLine
''' dependency property that the host sets.
''' </summary>
Public Class AdvertLineControl
    Implements INotifyPropertyChanged

    'property changed interface
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    'edited event
    Public Event Edited(sender As Object, e As EventArgs)

#Region "TitleTimer"
    ''' <summary>
    ''' Because the field is WithEvents, assigning a timer here attaches _timer_Elapsed, and setting
    ''' it to Nothing detaches it.
    ''' </summary>
    Private WithEvents _timer As Timers.Timer
    ''' <summary>
    ''' Because the field is WithEvents, each assignment unhooks the old line's PropertyChanged and
    ''' hooks _advertLine_PropertyChanged to the new one.
    ''' </summary>
    Private WithEvents _advertLine As AdvertLine

    ''' <summary>
    ''' While True, _timer_Elapsed returns at once without looking up the title.
    ''' </summary>
    Private _inhibitTitleTimer As Boolean

    ''' <summary>
    ''' Runs when the AdvertLine dependency property changes. It copies the new line into the
    ''' WithEvents field, so later property changes on it are tracked, and then builds the tail
    ''' title at once, reading it from the database.
    ''' </summary>
    Private Shared Sub AdvertLineChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim control = DirectCast(d, AdvertLineControl)
        control._advertLine = DirectCast(e.NewValue, AdvertLine)

        control.SetTailMediaItemTitle(Nothing)
    End Sub

#End Region

#Region "MyriadDatabase"
    Private _MyriadDatabase As MyriadDatabase
    Public Property MyriadDatabase As MyriadDatabase
        Get
            Return _MyriadDatabase
        End Get
        Set
            ' When the stored value is Nothing, any value is accepted and notified. Each accepted
            ' change reloads the presets from the new database.
            If _MyriadDatabase Is Nothing OrElse Not _MyriadDatabase.Equals(Value) Then
                _MyriadDatabase = Value
                NotifyPropertyChanged("MyriadDatabase")

                'assign current presets
                ReadPresets()
            End If
        End Set
    End Property

#End Region

#Region "AdvertLine"
    ''' <summary>
    ''' Defaults to Nothing. AdvertLineChanged runs on every change, including bindings that don't
    ''' go through the CLR setter.
    ''' </summary>
    Public Shared ReadOnly AdvertLineProperty As DependencyProperty = DependencyProperty.Register("AdvertLine",
                                                                                                   GetType(AdvertLine),
                                                                                                   GetType(AdvertLineControl),
                                                                                                   New PropertyMetadata(Nothing, AddressOf AdvertLineChanged))

    Public Property AdvertLine As AdvertLine
        Get
            Return GetValue(AdvertLineProperty)
        End Get
        Set
            SetValue(AdvertLineProperty, Value)
            ' Raised here as well as through the dependency property, so INotifyPropertyChanged
            ' listeners also see setter changes.
            NotifyPropertyChanged("AdvertLine")
        End Set
    End Property


#End Region


#Region "Timer"

    Private ReadOnly Property Timer As Timers.Timer
        Get
            ' Created on first use with AutoReset False, so each Start gives one Elapsed about 750
            ' ms later. After Unloaded disposes it, the next use creates a new timer.
            If _timer Is Nothing Then _timer = New Timers.Timer(750) With {.AutoReset = False}
            Return _timer
        End Get
    End Property

#End Region

#Region "Presets"

    ''' <summary>
    ''' Always builds a new collection. If reading or adding throws, the list stays empty, but it is
    ''' still assigned.
    ''' </summary>
    Private Sub ReadPresets()
        Dim _list As New ObservableCollection(Of PresetItem)
        Try
            Dim TheResult = Presets.ReadPresets(MyriadDatabase, Presets.PresetTypeEnum.AdvertRequiredPlays)
            _list.AddRange(TheResult?.Result)
        Catch ex As Exception
            'ignore
        End Try

        ' Assigning the list selects its first preset, or Nothing when it is empty.
        HourRestrictionsPresets = _list
    End Sub


    Private _HourRestrictionsPresets As New ObservableCollection(Of PresetItem)
    Public Property HourRestrictionsPresets As ObservableCollection(Of PresetItem)
        Get
            Return _HourRestrictionsPresets
        End Get
        Set
            If _HourRestrictionsPresets Is Nothing OrElse Not _HourRestrictionsPresets.Equals(Value) Then
                _HourRestrictionsPresets = Value
                NotifyPropertyChanged("HourRestrictionsPresets")

                ' Every new list resets the selection to its first item.
                SelectedHourRestrictionPreset = _HourRestrictionsPresets?.FirstOrDefault
            End If
        End Set
    End Property

#Region "Selected Preset"

    Private _SelectedHourRestrictionPreset As PresetItem
    Public Property SelectedHourRestrictionPreset As PresetItem
        Get
            Return _SelectedHourRestrictionPreset
        End Get
        Set
            ' When the current selection is Nothing, assigning Nothing still notifies and
            ' refreshes the three commands.
            If _SelectedHourRestrictionPreset Is Nothing OrElse Not _SelectedHourRestrictionPreset.Equals(Value) Then
                _SelectedHourRestrictionPreset = Value
                NotifyPropertyChanged("SelectedHourRestrictionPreset")

                ' Apply and Delete are enabled only while a preset is selected. Save has no
                ' CanExecute, so it stays enabled.
                ApplyHourRestrictionsPresetCommand.RaiseCanExecuteChanged()
                DeleteHourRestrictionsPresetCommand.RaiseCanExecuteChanged()
                SaveHourRestrictionsPresetCommand.RaiseCanExecuteChanged()
            End If
        End Set
    End Property

    Private _ApplyHourRestrictionsPresetCommand As DelegateCommand
    Public ReadOnly Property ApplyHourRestrictionsPresetCommand As DelegateCommand
        Get
            ' Created on first use, so the same command instance is bound each time.
            If _ApplyHourRestrictionsPresetCommand Is Nothing Then _ApplyHourRestrictionsPresetCommand = New DelegateCommand(AddressOf ApplyHourRestrictionsPreset, AddressOf CanApplyHourRestrictionsPreset)
            Return _ApplyHourRestrictionsPresetCommand
        End Get
    End Property

    Private Function CanApplyHourRestrictionsPreset() As Boolean
        Return SelectedHourRestrictionPreset IsNot Nothing
    End Function

    ''' <summary>
    ''' Copies the preset's four range counts and its 24 hour counts into the current line's
    ''' matching days, matching each day by DayOfWeek. Any exception stops the copy where it is, and
    ''' Edited is not raised.
    ''' </summary>
    Private Sub ApplyHourRestrictionsPreset()
        If SelectedHourRestrictionPreset Is Nothing Then Exit Sub

        Try
            ' PresetSettings holds the JSON that SaveHourRestrictionsPreset produces from a week
            ' assignment.
            Dim _dayAssignment As AdvertLineWeekAssignment = JsonConvert.DeserializeObject(Of AdvertLineWeekAssignment)(SelectedHourRestrictionPreset.PresetSettings)

            If _dayAssignment Is Nothing Then Exit Sub

            _dayAssignment.CheckDaysAllExist()

            Dim ThisWeekAssignment = AdvertLine.Settings.WeekAssignment
            With _dayAssignment
                For Each Day As AdvertLineDayAssignment In ThisWeekAssignment.Days
                    ' First throws when the preset has no day for this DayOfWeek. The Catch below
                    ' then ends the apply and leaves earlier days already copied.
                    Dim SrcDay = .Days.Where(Function(sd) sd.DayOfWeek = Day.DayOfWeek).First

                    Day.ARangeRequiredPlays = SrcDay.ARangeRequiredPlays
                    Day.BRangeRequiredPlays = SrcDay.BRangeRequiredPlays
                    Day.CRangeRequiredPlays = SrcDay.CRangeRequiredPlays
                    Day.DRangeRequiredPlays = SrcDay.DRangeRequiredPlays
                    ' Copies hours 0 to 23, so both days need at least 24 hour entries.
                    For i As Integer = 0 To 23
                        Day.Hours(i).RequiredPlays = SrcDay.Hours(i).RequiredPlays
                    Next
                Next
            End With


            ' Raised only after every day has been copied.
            RaiseEvent Edited(Me, EventArgs.Empty)
        Catch ex As Exception

        End Try
    End Sub

    Private _SaveHourRestrictionsPresetCommand As DelegateCommand
    Public ReadOnly Property SaveHourRestrictionsPresetCommand As DelegateCommand
        Get
            If _SaveHourRestrictionsPresetCommand Is Nothing Then _SaveHourRestrictionsPresetCommand = New DelegateCommand(AddressOf SaveHourRestrictionsPreset)
            Return _SaveHourRestrictionsPresetCommand
        End Get
    End Property

    ''' <summary>
    ''' Asks for a name, stores the current week assignment as JSON under that name, and then
    ''' updates the local list. A name that matches an existing preset, ignoring case, replaces it
    ''' after the user confirms.
    ''' </summary>
    Private Sub SaveHourRestrictionsPreset()
        Dim name As String = ""
        If GoodInputbox.Show(Me, "What do you want to call this Preset?", name, "", "Save Preset",
                             New GoodInputBoxParams(GoodInputBoxParams.ValidCharsEnum.All, 250)) Then
            name = name.Trim
            If String.IsNullOrWhiteSpace(name) Then
                MessageBox.Show("You must enter a valid name for the new Preset", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
                Exit Sub
            End If

            ' The whole WeekAssignment is serialized, so the preset also carries any day fields
            ' beyond the counts that Apply copies.
            Dim x As New PresetItem With {.PresetName = name, .PresetSettings = JsonConvert.SerializeObject(AdvertLine.Settings.WeekAssignment)}

            Dim ThisPreset = HourRestrictionsPresets.Where(Function(h) h.PresetName.Equals(name, StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault

            If ThisPreset IsNot Nothing Then
                ' The default button is No, so dismissing the box does not overwrite.
                Select Case MessageBox.Show($"There is already a Preset called '{name}', do you want to replace it?", GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No)
                    Case MessageBoxResult.No
                        Exit Sub
                End Select

            End If

            ' When the database save reports False, the local list is left unchanged.
            Dim TheResult = Presets.SavePreset(MyriadDatabase, Presets.PresetTypeEnum.AdvertRequiredPlays, x)
            If TheResult?.Result = False Then Exit Sub

            ' The old entry is removed first, so the list never holds two presets with the same
            ' name.
            If ThisPreset IsNot Nothing Then HourRestrictionsPresets.Remove(ThisPreset)
            HourRestrictionsPresets.Add(x)
            SelectedHourRestrictionPreset = x
        End If
    End Sub

    Private _DeleteHourRestrictionsPresetCommand As DelegateCommand
    Public ReadOnly Property DeleteHourRestrictionsPresetCommand As DelegateCommand
        Get
            If _DeleteHourRestrictionsPresetCommand Is Nothing Then _DeleteHourRestrictionsPresetCommand = New DelegateCommand(AddressOf DeleteHourRestrictionsPreset, AddressOf CanDeleteHourRestrictionsPreset)
            Return _DeleteHourRestrictionsPresetCommand
        End Get
    End Property

    Private Function CanDeleteHourRestrictionsPreset() As Boolean
        Return SelectedHourRestrictionPreset IsNot Nothing
    End Function

    Private Sub DeleteHourRestrictionsPreset()
        If SelectedHourRestrictionPreset Is Nothing Then Exit Sub
        ' The default is No. Every other answer falls through to the delete.
        Select Case MessageBox.Show($"Are you sure you want to delete the Preset '{SelectedHourRestrictionPreset.PresetName}'?", GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No)
            Case MessageBoxResult.No
                Exit Sub
            Case Else

        End Select

        ' Presets are deleted by name, matching how Save finds existing ones.
        Dim TheResult = Presets.DeletePreset(MyriadDatabase, Presets.PresetTypeEnum.AdvertRequiredPlays, SelectedHourRestrictionPreset.PresetName)
        If TheResult?.Result = False Then Exit Sub

        ' The selection moves to the preset that takes the deleted one's place. After deleting the
        ' last entry, the new last entry is selected, or Nothing when the list is empty.
        Dim ind = HourRestrictionsPresets.IndexOf(SelectedHourRestrictionPreset)
        HourRestrictionsPresets.Remove(SelectedHourRestrictionPreset)
        Try
            SelectedHourRestrictionPreset = If(ind >= 0 AndAlso ind < HourRestrictionsPresets.Count, HourRestrictionsPresets.Item(ind), HourRestrictionsPresets.LastOrDefault)
        Catch ex As Exception
            'ignore
        End Try
    End Sub


#End Region

#End Region

#Region "Browse CommandMediaId"

    Private Property _BrowseForMediaIdCommand As DelegateCommand
    Public ReadOnly Property BrowseForMediaIdCommand As DelegateCommand
        Get
            If _BrowseForMediaIdCommand Is Nothing Then _BrowseForMediaIdCommand = New DelegateCommand(AddressOf BrowseForMediaId)
            Return _BrowseForMediaIdCommand
        End Get
    End Property

    Private Sub BrowseForMediaId()
        ' Opens a media browser for audio files, starting from the current tail id.
        Dim TheMedia = DbCoreShared.BrowseForMediaItem(MyriadDatabase, -1, MyriadDatabase.CurrentUser, Me, Me._advertLine.TailMediaId, MediaItem.ContentTypesEnum.AudioFile)

        If TheMedia IsNot Nothing Then
            ' The title is set directly from the chosen item, while the flag keeps the timer
            ' handler from doing its own lookup during the id change.
            _inhibitTitleTimer = True
            Me._advertLine.TailMediaId = TheMedia.MediaId
            SetTailMediaItemTitle(TheMedia)
            _inhibitTitleTimer = False
        End If
    End Sub

    ''' <summary>
    ''' Sets TailMediaItemTitle to Nothing unless there is a line, a database, an enabled tail and a
    ''' positive TailMediaId. When no item is passed in, it reads the item from the database, and an
    ''' item that can't be found also clears the title.
    ''' </summary>
    Private Sub SetTailMediaItemTitle(theMediaItem As MediaItem)
        If Me._advertLine Is Nothing Or Me.MyriadDatabase Is Nothing Then
            TailMediaItemTitle = Nothing
            Exit Sub
        End If
        If Not Me._advertLine.UseTailMediaItem OrElse Me._advertLine.TailMediaId <= 0 Then
            TailMediaItemTitle = Nothing
            Exit Sub
        End If


        If theMediaItem Is Nothing Then theMediaItem = MyriadDatabase.Media.ReadItem(Me._advertLine.TailMediaId, -1, MediaItem.AdditionalInfoEnum.None, False, True)
        If theMediaItem Is Nothing Then
            TailMediaItemTitle = Nothing
            Exit Sub
        End If


        ' Gives text such as "Title (type description) (length)", with the length passed through
        ' RoundUpToSecond.
        TailMediaItemTitle = $"{theMediaItem.ToString} ({EnumFunctions.EnumDescription(theMediaItem.ItemType)}) ({ModGeneral.RoundUpToSecond(theMediaItem.TotalLength)})"
    End Sub

    Private _TailMediaItemTitle As String
    Public Property TailMediaItemTitle As String
        Get
            Return _TailMediaItemTitle
        End Get
        Private Set
            ' A Nothing current value always accepts the new value, so Nothing to Nothing still
            ' raises the notification.
            If _TailMediaItemTitle Is Nothing OrElse Not _TailMediaItemTitle.Equals(Value) Then
                _TailMediaItemTitle = Value
                NotifyPropertyChanged("TailMediaItemTitle")
            End If
        End Set
    End Property

#End Region

#Region "DataGrid"

    ''' <summary>
    ''' A left click on a column header selects that column in every row. Any left click then starts
    ''' editing the leftmost selected cell.
    ''' </summary>
    Private Sub AssignmentsGrid_PreviewMouseUp(sender As Object, e As Windows.Input.MouseButtonEventArgs) Handles AssignmentsGrid.PreviewMouseUp
        If e.ChangedButton <> Windows.Input.MouseButton.Left Then Exit Sub

        ' Ends any edit in progress without committing it, before the selection changes.
        AssignmentsGrid.CancelEdit()

        Dim _col As DataGridColumnHeader = TryCast(e.OriginalSource, DataGridColumnHeader)
        If _col IsNot Nothing Then
            AssignmentsGrid.UnselectAllCells()

            For i As Integer = 0 To AssignmentsGrid.Items.Count - 1
                Dim s As New DataGridCellInfo(AssignmentsGrid.Items(i), _col.Column)
                AssignmentsGrid.SelectedCells.Add(s)
            Next
        End If

        ' When nothing is selected, this gives an empty DataGridCellInfo.
        AssignmentsGrid.CurrentCell = AssignmentsGrid.SelectedCells.OrderBy(Function(a) a.Column.DisplayIndex).FirstOrDefault
        AssignmentsGrid.BeginEdit()

    End Sub
    ''' <summary>
    ''' Compares the uppercased text as strings. Escape, backspace, space, the digits and A to D
    ''' (either case) pass, and every other character is blocked.
    ''' </summary>
    Private Sub AssignmentsGrid_PreviewTextInput(sender As Object, e As Windows.Input.TextCompositionEventArgs) Handles AssignmentsGrid.PreviewTextInput
        'only digits

        Select Case e.Text.ToUpper
            Case = ChrW(27)
                'Escape key
            Case = ChrW(8)
                'Backspace
            Case = " "
                'Spacebar
            Case < "0", > "9"
                'not a number
                If Not ("A" <= e.Text.ToUpper AndAlso e.Text.ToUpper <= "D") Then
                    'not a periods range either.
                    e.Handled = True
                End If
        End Select

    End Sub

    ''' <summary>
    ''' Applies the committed text to every selected cell, not just the edited one. Hour columns
    ''' (display index 0 to 23) receive the raw text. Range columns (24 to 27) receive Val of the
    ''' text, or 0 when the text is a letter from A to D. For example, typing "3" with Monday and
    ''' Tuesday selected at hour 6 sets both of those hour cells.
    ''' </summary>
    Private Sub AssignmentsGrid_CellEditEnding(sender As Object, e As DataGridCellEditEndingEventArgs) Handles AssignmentsGrid.CellEditEnding
        'check for escape
        If e.EditAction = DataGridEditAction.Cancel Then
            'unselect as well
            AssignmentsGrid.SelectedCells.Clear()
            Exit Sub
        End If

        ' Only TextBox editors are handled. With any other editor, nothing is copied and Edited is
        ' not raised.
        Dim _tb = TryCast(e.EditingElement, TextBox)
        If _tb IsNot Nothing Then
            Dim newValue As String = _tb.Text
            For Each newInfo In AssignmentsGrid.SelectedCells
                Dim draDes = TryCast(newInfo.Item, AdvertLineDayAssignment)
                Select Case newValue
                    ' This is a string range, so "12" also matches, because it sorts between "0"
                    ' and "9". "95" and "" fall through to Case Else.
                    Case "0" To "9"
                        '0-9
                        Select Case newInfo.Column.DisplayIndex
                            ' Uses the row item's default indexer with the column's display
                            ' position.
                            Case 0 To 23
                                'this hour
                                draDes(newInfo.Column.DisplayIndex).RequiredPlays = newValue

                            Case 24
                                'This is the A range
                                draDes.ARangeRequiredPlays = CInt(Val(newValue))
                            Case 25
                                'this is the B range
                                draDes.BRangeRequiredPlays = CInt(Val(newValue))
                            Case 26
                                'this is the C range
                                draDes.CRangeRequiredPlays = CInt(Val(newValue))
                            Case 27
                                'this is the D range
                                draDes.DRangeRequiredPlays = CInt(Val(newValue))
                        End Select


                    ' Also a string range: "B" matches, and so does "AB".
                    Case "A" To "D"
                        Select Case newInfo.Column.DisplayIndex
                            Case 0 To 23
                                'this hour
                                draDes(newInfo.Column.DisplayIndex).RequiredPlays = newValue

                            Case 24
                                'This is the A range
                                draDes.ARangeRequiredPlays = 0
                            Case 25
                                'this is the B range
                                draDes.BRangeRequiredPlays = 0
                            Case 26
                                'this is the C range
                                draDes.CRangeRequiredPlays = 0
                            Case 27
                                'this is the D range
                                draDes.DRangeRequiredPlays = 0
                        End Select

                    ' Sets the same values as the digit branch, so Val("") gives 0 in the range
                    ' columns.
                    Case Else
                        Select Case newInfo.Column.DisplayIndex
                            Case 0 To 23
                                'this hour
                                draDes(newInfo.Column.DisplayIndex).RequiredPlays = newValue

                            Case 24
                                'This is the A range
                                draDes.ARangeRequiredPlays = CInt(Val(newValue))
                            Case 25
                                'this is the B range
                                draDes.BRangeRequiredPlays = CInt(Val(newValue))
                            Case 26
                                'this is the C range
                                draDes.CRangeRequiredPlays = CInt(Val(newValue))
                            Case 27
                                'this is the D range
                                draDes.DRangeRequiredPlays = CInt(Val(newValue))
                        End Select

                End Select
            Next

            ' Raised once per commit, however many cells were updated.
            RaiseEvent Edited(Me, EventArgs.Empty)
        End If
    End Sub


    ''' <summary>
    ''' Does the opposite of the grid filter: it blocks only A to D (either case) and lets every
    ''' other character through.
    ''' </summary>
    Private Sub RangeTextBox_PreviewTextInput(sender As Object, e As Windows.Input.TextCompositionEventArgs)
        Select Case e.Text.ToUpper
            Case < "0", > "9"
                'not a number
                If "A" <= e.Text.ToUpper AndAlso e.Text.ToUpper <= "D" Then
                    'periods range.
                    e.Handled = True
                End If
        End Select
    End Sub


#Region "Timer"

    ''' <summary>
    ''' Any change on the line raises Edited. Changes to the tail id or the tail flag also reset the
    ''' title, showing "..." and starting the lookup timer, or clearing the title when the tail is
    ''' off or the id is not positive.
    ''' </summary>
    Private Sub _advertLine_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _advertLine.PropertyChanged
        RaiseEvent Edited(Me, EventArgs.Empty)
        Select Case e.PropertyName
            Case "TailMediaId", "UseTailMediaItem"
                If Not Me._advertLine.UseTailMediaItem OrElse Me._advertLine.TailMediaId <= 0 Then
                    Timer.Stop()
                    TailMediaItemTitle = Nothing
                Else
                    ' Without a database no lookup is started, and the old title stays.
                    If Me.MyriadDatabase IsNot Nothing Then
                        TailMediaItemTitle = "..."
                        Timer.Start()
                    End If
                End If
        End Select
        ' Re-notifies AdvertLine, so bindings that go through the whole line refresh after any
        ' nested change.
        NotifyPropertyChanged("AdvertLine")
    End Sub

    ''' <summary>
    ''' Runs once per Start, because AutoReset is False.
    ''' </summary>
    Private Sub _timer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles _timer.Elapsed
        If _inhibitTitleTimer Then Exit Sub
        SetTailMediaItemTitle(Nothing)
    End Sub

    ''' <summary>
    ''' Disposing the timer and clearing the WithEvents field also detaches the Elapsed handler.
    ''' </summary>
    Private Sub AdvertLineControl_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        _timer?.Dispose()
        _timer = Nothing
    End Sub

#End Region

#End Region

    ''' <summary>
    ''' Set while this handler rewrites the selection, because changing SelectedCells raises
    ''' SelectedCellsChanged again.
    ''' </summary>
    Private _inCodeSelectedCellsChanged As Boolean
    ''' <summary>
    ''' Removes range columns (display index 24 and up) from any selection that also holds hour
    ''' cells. A selection made only of range cells is left as it is, so a single range cell can
    ''' still be edited.
    ''' </summary>
    Private Sub AssignmentsGrid_SelectedCellsChanged(sender As Object, e As SelectedCellsChangedEventArgs) Handles AssignmentsGrid.SelectedCellsChanged
        If _inCodeSelectedCellsChanged Then Exit Sub
        If AssignmentsGrid.SelectedCells.Count <= 0 Then Exit Sub

        _inCodeSelectedCellsChanged = True

        'remove any on the totals
        Dim newSelection As New List(Of DataGridCellInfo)
        For Each thecell In AssignmentsGrid.SelectedCells
            If thecell.Column.DisplayIndex >= 24 Then Continue For
            newSelection.Add(thecell)
        Next

        If newSelection.Count > 0 Then
            AssignmentsGrid.UnselectAllCells()

            For Each selectedCel In newSelection
                AssignmentsGrid.SelectedCells.Add(selectedCel)
            Next
        End If

        _inCodeSelectedCellsChanged = False
    End Sub

#Region "New Select All"
    ''' <summary>
    ''' Finds the first Button in the grid's visual tree and hooks its click, if that button runs
    ''' DataGrid.SelectAllCommand. Removing the handler first stops repeated Loaded events from
    ''' adding a duplicate.
    ''' </summary>
    Private Sub AssignmentsGrid_Loaded(sender As Object, e As RoutedEventArgs) Handles AssignmentsGrid.Loaded
        Dim selectAllButton = HelperWpf.FindVisualChild(Of Button)(TryCast(sender, DataGrid))
        If selectAllButton?.Command Is DataGrid.SelectAllCommand Then
            RemoveHandler selectAllButton.Click, AddressOf selectAllButtonClick
            AddHandler selectAllButton.Click, AddressOf selectAllButtonClick
        End If
    End Sub

    ''' <summary>
    ''' Selects all cells, after which SelectedCellsChanged drops the range columns, and then starts
    ''' editing the first row's cell, so a typed value goes to every hour.
    ''' </summary>
    Private Sub selectAllButtonClick(ByVal sender As Object, ByVal e As RoutedEventArgs)

        AssignmentsGrid.CancelEdit()

        AssignmentsGrid.SelectAll()
        ' Edit the first data cell.
        Dim rowObject As AdvertLineDayAssignment = DirectCast(AssignmentsGrid.ItemsSource, ReadOnlyCollection(Of AdvertLineDayAssignment)).FirstOrDefault()
        AssignmentsGrid.CurrentColumn = AssignmentsGrid.Columns.FirstOrDefault()
        ' Picks the first selected cell that belongs to the first row object, compared by
        ' reference.
        For Each thecell In AssignmentsGrid.SelectedCells
            If Object.ReferenceEquals(thecell.Item, rowObject) Then
                AssignmentsGrid.CurrentCell = thecell
                Exit For
            End If
        Next
        AssignmentsGrid.BeginEdit()
    End Sub

#End Region

End Class
