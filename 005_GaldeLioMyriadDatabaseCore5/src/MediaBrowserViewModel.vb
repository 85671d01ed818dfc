' Shows a fixed window of NumberRows media rows and pages it through either an in-memory
' MediaItems list or a MyriadDatabaseBase, whichever the constructor supplied; when both are set,
' the list wins in BrowseToIdAsync. Each scroll command first moves the selection inside the
' window and only at an edge shifts the window by calling ExecuteBrowseToId or BrowseToIdAsync
' with a new base id. BrowseToIdAsync fills rows from the base id, blanks leftover rows and
' selects the requested id. It then refreshes command availability and SelectedMediaId. The
' default constructor must run first so the rows exist before any browse.
Imports GaldeLio.MyriadMediaEngineCore5
Imports System.ComponentModel
Imports Prism.Commands

Public Class MediaBrowserViewModel
    Implements INotifyPropertyChanged


    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged


    ''' <summary>
    ''' Property names are passed as string literals, so each one must match its property's name
    ''' exactly or bindings miss the change.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub


    Private _MyriadDatabaseBasic As MyriadDatabaseBase
    Public Property MyriadDatabaseBasic As MyriadDatabaseBase
        Get
            Return _MyriadDatabaseBasic
        End Get
        Private Set(value As MyriadDatabaseBase)
            ' Only the constructors can set this. While the field is Nothing, any assignment
            ' notifies, even Nothing again.
            If _MyriadDatabaseBasic Is Nothing OrElse Not _MyriadDatabaseBasic.Equals(value) Then
                _MyriadDatabaseBasic = value
                NotifyPropertyChanged("MyriadDatabaseBasic")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Passed, together with AttributesStationId, to DbCoreShared.SetMediaItemViewModelFromDatabase
    ''' for each row read from the database.
    ''' </summary>
    Private _StationId As Integer
    Public Property StationId As Integer
        Get
            Return _StationId
        End Get
        Set(value As Integer)
            If Not _StationId.Equals(value) Then
                _StationId = value
                NotifyPropertyChanged("StationId")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Used for the database range read and the per-row fill; no constructor sets it, so it stays 0
    ''' unless a caller assigns it.
    ''' </summary>
    Private _AttributesStationId As Integer
    Public Property AttributesStationId As Integer
        Get
            Return _AttributesStationId
        End Get
        Set(value As Integer)
            If Not _AttributesStationId.Equals(value) Then
                _AttributesStationId = value
                NotifyPropertyChanged("AttributesStationId")
            End If
        End Set
    End Property


    ''' <summary>
    ''' When not Nothing, browsing and the jump commands work on this list instead of the database;
    ''' assigning it does not refill the rows.
    ''' </summary>
    Private _MediaItems As MediaItems
    Public Property MediaItems As MediaItems
        Get
            Return _MediaItems
        End Get
        Set(value As MediaItems)
            If _MediaItems Is Nothing OrElse Not _MediaItems.Equals(value) Then
                _MediaItems = value
                NotifyPropertyChanged("MediaItems")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Declared WithEvents, so replacing it through the setter moves the Handles subscription to
    ''' the new collection.
    ''' </summary>
    Private WithEvents _AllViewModelItems As New MediaItemsViewModel
    Private Sub _AllViewModelItems_SelectedMediaItemChangedEvent(sender As MediaItemsViewModel, selectedItem As MediaItemViewModel) _
    Handles _AllViewModelItems.SelectedMediaItemChangedEvent
        ' Several CanExecute checks depend on the selected row, so a selection change re-queries
        ' them and tells bindings SelectedMediaId moved.
        HelperWpf.RaiseAllDelegateCommandCanExecutes(Me)
        NotifyPropertyChanged("SelectedMediaId")
    End Sub
    Public Property AllViewModelItems As MediaItemsViewModel
        Get
            ' Recreated lazily so callers never get Nothing after the setter was given Nothing.
            If _AllViewModelItems Is Nothing Then _AllViewModelItems = New MediaItemsViewModel
            Return _AllViewModelItems
        End Get
        Set(ByVal value As MediaItemsViewModel)
            If _AllViewModelItems Is Nothing OrElse Not _AllViewModelItems.Equals(value) Then
                _AllViewModelItems = value
                NotifyPropertyChanged("AllViewModelItems")
            End If
        End Set
    End Property


    Private _NumberRows As Integer
    Public Property NumberRows As Integer
        Get
            Return _NumberRows
        End Get
        Set(value As Integer)
            ' Passed through Max with 2 before the comparison, so the stored count is that result,
            ' not the raw value.
            value = Max(value, 2)
            If Not _NumberRows.Equals(value) Then
                _NumberRows = value
                If _AllViewModelItems Is Nothing Then _AllViewModelItems = New MediaItemsViewModel
                ' Only the row count changes here: going from 2 to 20 appends 18 empty rows, and
                ' going from 20 to 5 removes the last 15; no rows are refilled.
                While _AllViewModelItems.Count < _NumberRows
                    _AllViewModelItems.Add(New MediaItemViewModel)
                End While
                While _AllViewModelItems.Count > _NumberRows
                    _AllViewModelItems.RemoveAt(_AllViewModelItems.Count - 1)
                End While
                NotifyPropertyChanged("NumberRows")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Id shown in the first row; commands derive their targets from it. In database mode it is the
    ''' clamped id, in list mode the id found in the list.
    ''' </summary>
    Private _BaseId As Integer = 1


    'scroll item up command
    Private _ScrollItemUpCommand As New DelegateCommand(AddressOf ExecuteScrollItemUp,
                                                        AddressOf CanExecuteScrollItemUp)
    Public ReadOnly Property ScrollItemUpCommand As DelegateCommand
        Get
            Return _ScrollItemUpCommand
        End Get
    End Property
    ''' <summary>
    ''' Enabled only while a row with a positive id is selected.
    ''' </summary>
    Private Function CanExecuteScrollItemUp() As Boolean
        If _AllViewModelItems Is Nothing Then Return False
        Return (_AllViewModelItems.SelectedMediaId > 0)
    End Function
    ''' <summary>
    ''' At the top row the window shifts one id back, for example base 40 becomes 39.
    ''' </summary>
    Private Sub ExecuteScrollItemUp()
        If _AllViewModelItems.SelectedIndex > 0 Then
            _AllViewModelItems.SelectedIndex -= 1
        Else
            ExecuteBrowseToId(_BaseId - 1)
        End If
    End Sub


    Private _ScrollItemDownCommand As New DelegateCommand(AddressOf ExecuteScrollItemDown,
                                                          AddressOf CanExecuteScrollItemDown)
    Public ReadOnly Property ScrollItemDownCommand As DelegateCommand
        Get
            Return _ScrollItemDownCommand
        End Get
    End Property
    ''' <summary>
    ''' Enabled while the selected id is below the database's MaxMediaId; without a database it
    ''' stays disabled.
    ''' </summary>
    Private Function CanExecuteScrollItemDown() As Boolean
        If _MyriadDatabaseBasic Is Nothing Then Return False
        If _AllViewModelItems Is Nothing Then Return False
        Return (_AllViewModelItems.SelectedMediaId < _MyriadDatabaseBasic.MaxMediaId)
    End Function
    ''' <summary>
    ''' At the last row the window shifts one id forward instead.
    ''' </summary>
    Private Sub ExecuteScrollItemDown()
        If _AllViewModelItems.SelectedIndex < _AllViewModelItems.Count - 1 Then
            _AllViewModelItems.SelectedIndex += 1
        Else
            ExecuteBrowseToId(_BaseId + 1)
        End If
    End Sub


    Private _ScrollPageUpCommand As New DelegateCommand(AddressOf ExecuteScrollPageUp,
                                                         AddressOf CanExecuteScrollPageUp)
    Public ReadOnly Property ScrollPageUpCommand As DelegateCommand
        Get
            Return _ScrollPageUpCommand
        End Get
    End Property
    ''' <summary>
    ''' Enabled unless the window starts at id 1 and the first row is already selected.
    ''' </summary>
    Private Function CanExecuteScrollPageUp() As Boolean
        Return (_BaseId > 1 Or _AllViewModelItems.SelectedIndex > 0)
    End Function
    ''' <summary>
    ''' First press jumps the selection to the top row; a second press moves the window back a page,
    ''' e.g. base 41 with 20 rows becomes 21.
    ''' </summary>
    Private Sub ExecuteScrollPageUp()
        If _AllViewModelItems.SelectedIndex > 0 Then
            _AllViewModelItems.SelectedIndex = 0
        Else
            ExecuteBrowseToId(_BaseId - _NumberRows)
        End If
    End Sub


    Private _ScrollPageDownCommand As New DelegateCommand(AddressOf ExecuteScrollPageDownAsync,
                                                           AddressOf CanExecuteScrollPageDown)
    Public ReadOnly Property ScrollPageDownCommand As DelegateCommand
        Get
            Return _ScrollPageDownCommand
        End Get
    End Property
    ''' <summary>
    ''' With MaxMediaId 100 and 20 rows, paging stays enabled while base is below 81, the window
    ''' that shows 81 to 100.
    ''' </summary>
    Private Function CanExecuteScrollPageDown() As Boolean
        If _MyriadDatabaseBasic Is Nothing Then Return False
        Return (_BaseId < _MyriadDatabaseBasic.MaxMediaId - _NumberRows + 1 Or _AllViewModelItems.SelectedIndex < _AllViewModelItems.Count - 1)
    End Function
    ''' <summary>
    ''' Async Sub, so the command returns before the rows load.
    ''' </summary>
    Private Async Sub ExecuteScrollPageDownAsync()
        If _AllViewModelItems.SelectedIndex < _AllViewModelItems.Count - 1 Then
            _AllViewModelItems.SelectedIndex = _AllViewModelItems.Count - 1
        Else
            'browse to next page and select last item:
            Await BrowseToIdAsync(_BaseId + _NumberRows)
            ' BrowseToIdAsync leaves the base id selected in the first row, so the selection is
            ' moved back to the last row after the page turns.
            If _AllViewModelItems.SelectedIndex < _AllViewModelItems.Count - 1 Then _AllViewModelItems.SelectedIndex = _AllViewModelItems.Count - 1
        End If

    End Sub


    Private _JumpPageUpCommand As New DelegateCommand(AddressOf ExecuteJumpPageUp,
                                                      AddressOf CanExecuteJumpPageUp)
    Public ReadOnly Property JumpPageUpCommand As DelegateCommand
        Get
            Return _JumpPageUpCommand
        End Get
    End Property
    ''' <summary>
    ''' In list mode it is enabled only when the base id sits after the first list position; in
    ''' database mode, when base is above 1.
    ''' </summary>
    Private Function CanExecuteJumpPageUp() As Boolean
        If _MediaItems IsNot Nothing Then
            If _MediaItems.IndexOf(_BaseId) > 0 Then Return True
            Return False
        End If

        Return (_BaseId > 1)
    End Function
    Private Sub ExecuteJumpPageUp()
        If _MediaItems IsNot Nothing Then
            Dim currentIndex = _MediaItems.IndexOf(_BaseId)
            ' Steps back NumberRows list positions, floored at the start: index 5 with 20 rows
            ' browses to the first item's id. If the base id is not in the list, nothing happens.
            If currentIndex >= 0 Then ExecuteBrowseToId(_MediaItems(Math.Max(0, currentIndex - _NumberRows)).MediaId)
        Else
            ' The target can be zero or negative; BrowseToId maps 0 to 1 and BrowseToIdAsync
            ' passes it through ToRange with 1 and MaxMediaId.
            ExecuteBrowseToId(_BaseId - _NumberRows)
        End If
    End Sub


    Private _JumpPageDownCommand As New DelegateCommand(AddressOf ExecuteJumpPageDownAsync,
                                                         AddressOf CanExecuteJumpPageDown)
    Public ReadOnly Property JumpPageDownCommand As DelegateCommand
        Get
            Return _JumpPageDownCommand
        End Get
    End Property
    Private Function CanExecuteJumpPageDown() As Boolean
        If _MediaItems IsNot Nothing Then
            ' Last row that actually holds an item; blank rows at the end are skipped.
            Dim lastAllViewModel = _AllViewModelItems.Where(Function(m) m.MediaItem IsNot Nothing).LastOrDefault
            If lastAllViewModel IsNot Nothing Then 'If lastAll Is not nothing
                ' Compared by reference: disabled when that row already shows the list's last
                ' item.
                If lastAllViewModel?.MediaItem Is _MediaItems.LastOrDefault Then Return False

                Dim lastItemID = lastAllViewModel.MediaId 'Get lastItemID
                ' Requires the id directly after the last shown one, so a gap in ids, e.g. 57
                ' shown but no 58, disables the command.
                Dim nextItem = _MediaItems.ItemById(lastItemID + 1) 'Get next Item

                If nextItem Is Nothing Then 'If next item is nothing 
                    Return False
                End If
                Return True
            End If
            Return False

        End If

        If _MyriadDatabaseBasic Is Nothing Then Return False
        Return (_BaseId < _MyriadDatabaseBasic.MaxMediaId - _NumberRows + 1)
    End Function
    ''' <summary>
    ''' List mode starts the next window right after the last shown id (rows 38 to 57 go to 58);
    ''' database mode adds NumberRows to the base.
    ''' </summary>
    Private Async Sub ExecuteJumpPageDownAsync()
        If _MediaItems IsNot Nothing Then
            Dim lastAllViewModel = _AllViewModelItems.Where(Function(m) m.MediaItem IsNot Nothing).LastOrDefault

            If lastAllViewModel IsNot Nothing Then 'If lastAll Is not nothing 
                Dim lastItemID = lastAllViewModel.MediaId 'Get lastItemID
                Dim nextItemID = lastItemID + 1
                Dim nextItem = _MediaItems.ItemById(nextItemID) 'Get next Item

                If nextItem IsNot Nothing Then 'If next item is not nothing 
                    Await BrowseToIdAsync(nextItemID) 'Jump to next item id
                End If
            End If
        Else
            Await BrowseToIdAsync(_BaseId + _NumberRows)
        End If
    End Sub


    Private _BrowseToIdCommand As New DelegateCommand(Of Integer?)(AddressOf ExecuteBrowseToId,
                                                                    AddressOf CanExecuteBrowseToId)
    Public ReadOnly Property BrowseToIdCommand As DelegateCommand(Of Integer?)
        Get
            Return _BrowseToIdCommand
        End Get
    End Property
    ''' <summary>
    ''' Always True, so the bound command can browse at any time.
    ''' </summary>
    Private Function CanExecuteBrowseToId(id As Integer?) As Boolean
        Return True
    End Function
    Private Sub ExecuteBrowseToId(id As Integer?)
        ' A null parameter browses to id 1.
        If Not id.HasValue Then id = 1
        BrowseToId(id.Value)
    End Sub
    Public Async Sub BrowseToId(id As Integer)
        ' Only 0 is mapped to 1 here; negative ids pass on to BrowseToIdAsync unchanged.
        If id = 0 Then id = 1
        ' This call is awaited, so a failed load is raised rather than lost. Control still returns
        ' before the rows are filled, and the result is dropped.
        Await BrowseToIdAsync(id)
    End Sub
    ''' <summary>
    ''' 0 when no row collection exists.
    ''' </summary>
    Public ReadOnly Property SelectedMediaId As Integer
        Get
            If _AllViewModelItems Is Nothing Then
                Return 0
            Else
                Return _AllViewModelItems.SelectedMediaId
            End If
        End Get
    End Property

    Public Sub New()
        ' _NumberRows starts at 0, so this always runs the setter and builds 20 empty rows.
        NumberRows = 20
    End Sub


    Public Sub New(database As MyriadDatabaseBase, stationId As Integer)
        ' The default constructor runs first so the rows exist before the source is set; neither
        ' constructor browses, so rows stay empty until BrowseToId is called.
        Me.New
        Me.MyriadDatabaseBasic = database
        Me.StationId = stationId
    End Sub
    Public Sub New(mediaItems As MediaItems, stationId As Integer)
        Me.New
        Me.MediaItems = mediaItems
        Me.StationId = stationId
    End Sub

    ''' <summary>
    ''' Returns True once rows are filled. It returns False for an empty list, an id missing from
    ''' the list, no source, or a null database read.
    ''' </summary>
    Public Async Function BrowseToIdAsync(id As Integer) As Task(Of Boolean)
        Dim result As Boolean = False
        If _MediaItems IsNot Nothing Then
            ' An empty list blanks every row; result stays False but the refresh below still runs.
            If _MediaItems.Count = 0 Then
                For Each m In _AllViewModelItems
                    m.MediaItem = Nothing
                Next
            Else
                Dim baseIndex = _MediaItems.IndexOf(id)
                ' IndexOf is given an id and returns a list position; a negative position returns
                ' before the base id, the rows or the command state change.
                If baseIndex < 0 Then Return False
                _BaseId = id
                Dim i = 0
                ' Copies at most NumberRows items from the base position: 25 items, base position
                ' 15 and 20 rows fill rows 0 to 9, and the next loop blanks rows 10 to 19.
                While i < NumberRows
                    If baseIndex + i >= _MediaItems.Count Then Exit While
                    _AllViewModelItems(i).MediaItem = _MediaItems(baseIndex + i)
                    i += 1
                End While
                For i = i To _AllViewModelItems.Count - 1
                    _AllViewModelItems(i).MediaItem = Nothing
                Next
                ' Selects the row holding the requested id; if none matched, SelectedIndex is
                ' negative and the first row is selected instead.
                _AllViewModelItems.SelectedMediaId = id
                If _AllViewModelItems.SelectedIndex < 0 Then _AllViewModelItems.SelectedIndex = 0
                result = True
            End If
        ElseIf _MyriadDatabaseBasic Is Nothing Then
            Return False
        Else
            With _MyriadDatabaseBasic
                ' Bounded with ToRange between 1 and MaxMediaId before reading.
                id = ToRange(id, 1, .MaxMediaId)
                Dim mm = .MediaBasic
                ' Requests ids id to id+NumberRows-1, e.g. 81 to 100 for 20 rows.
                Dim itemsTask = mm.ReadItemsRangeAsync(id, id + _NumberRows - 1, AttributesStationId, True, MediaItem.AdditionalInfoEnum.None, True)
                Dim items = Await itemsTask
                ' The base id moves only once the read has returned, so a read that throws
                ' leaves it and the rows as they were.
                _BaseId = id
                ' A null result blanks all rows and returns False, though the base id has already
                ' moved.
                If items Is Nothing Then
                    For Each m In _AllViewModelItems
                        m.MediaItem = Nothing
                    Next
                Else
                    ' Each returned item fills the row at the same position, then the shared
                    ' helper fills that row's view model using both station ids.
                    For i = 0 To items.Count - 1
                        _AllViewModelItems(i).MediaItem = items(i)
                        Call DbCoreShared.SetMediaItemViewModelFromDatabase(_AllViewModelItems(i), _MyriadDatabaseBasic, _StationId, AttributesStationId)
                    Next
                    ' A short read near the end, say 7 items, blanks rows 7 to 19.
                    For i = items.Count To _AllViewModelItems.Count - 1
                        _AllViewModelItems(i).MediaItem = Nothing
                    Next
                    _AllViewModelItems.SelectedMediaId = id
                    If _AllViewModelItems.SelectedIndex < 0 Then _AllViewModelItems.SelectedIndex = 0
                    result = True
                End If
            End With
        End If
        ' Rows changed under the selection, so commands and SelectedMediaId are refreshed on every
        ' path except the missing-source and missing-id returns.
        HelperWpf.RaiseAllDelegateCommandCanExecutes(Me)
        NotifyPropertyChanged("SelectedMediaId")
        Return result
    End Function

End Class
