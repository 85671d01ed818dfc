' Edits the kick and shuffle hour counts for one station attribute. When the window loads, it
' reads the kick and shuffle CategoryDeckShifts sets at the same time and creates empty ones when
' none are stored. In the shuffles grid, a mouse press on an hour cell records whether that cell
' is set. The mouse release then writes 0 or 1 to every selected cell, which toggles them
' together. OK writes both sets at the same time and sets DialogResult to True only when both
' writes report success.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Markup
Imports System.ComponentModel
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadMediaEngineCore5

Namespace Media
''' <summary>
''' Interaction logic for MediaDeckShiftsWindow.xaml
''' </summary>
Public Class MediaDeckShiftsWindow
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' Loading is left to the Loaded handler, so Kicks and Shuffles are Nothing until then. The
    ''' Title line reads stationInfo.Model and attribute.Description, so both stationInfo and
    ''' attribute must be non-null.
    ''' </summary>
    Public Sub New(database As MyriadDatabase, stationInfo As StationInfoViewModel, attribute As StationAttribute)
        InitializeComponent()
        _Database = database
        Me.Attribute = attribute
        StationInfoViewModel = stationInfo
        Me.Title = $"{If(StationInfoViewModel.Model.StationName, "")}, '{If(attribute.Description, "")}' Category Kicks and Shuffles"
    End Sub

    Private Sub MediaDeckWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
    End Sub
    Private _WindowWatcher As WindowWatcher = New WindowWatcher(Me)

    'Editing the kicks/shuffles is per each item type, say Music, and per each attribute number, such as artist #23, and on each hour of the day.
    'It uses a memory cache of kicks/shuffles that is committed when pushing the Ok button (the Ok button is activated only if there is a change to the kicks/shuffles).
    Public Property Attribute As StationAttribute
        Get
            Return _Attribute
        End Get
        Set(value As StationAttribute)
            ' A change is raised only when the new value differs by Equals; the first assignment
            ' always raises one.
            If _Attribute Is Nothing OrElse Not _Attribute.Equals(value) Then
                _Attribute = value
                NotifyPropertyChanged("Attribute")
            End If
        End Set
    End Property
    Private _Attribute As StationAttribute
    Private _Database As MyriadDatabase

    Public Property StationInfoViewModel As StationInfoViewModel
        Get
            Return _StationInfoViewModel
        End Get
        Set(value As StationInfoViewModel)
            If _StationInfoViewModel Is Nothing OrElse Not _StationInfoViewModel.Equals(value) Then
                _StationInfoViewModel = value
                NotifyPropertyChanged("StationInfoViewModel")
            End If
        End Set
    End Property
    Private _StationInfoViewModel As StationInfoViewModel

    Public Property Shuffles As CategoryDeckShifts
        Get
            Return _Shuffles
        End Get
        Set(value As CategoryDeckShifts)
            If _Shuffles Is Nothing OrElse Not _Shuffles.Equals(value) Then
                _Shuffles = value
                NotifyPropertyChanged("Shuffles")
            End If
        End Set
    End Property
    Private _Shuffles As CategoryDeckShifts
    Public Property Kicks As CategoryDeckShifts
        Get
            Return _Kicks
        End Get
        Set(value As CategoryDeckShifts)
            If _Kicks Is Nothing OrElse Not _Kicks.Equals(value) Then
                _Kicks = value
                NotifyPropertyChanged("Kicks")
            End If
        End Set
    End Property
    Private _Kicks As CategoryDeckShifts
    ''' <summary>
    ''' Stays Nothing until a press lands on an hour cell of a day row. It then holds True when that
    ''' cell's count was nonzero. PreviewMouseUp reads this value and resets it.
    ''' </summary>
    Private _ShufflesCellDownValue As Boolean? = Nothing

    Private Sub ShufflesCell_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs)
        If TypeOf sender Is DataGridCell Then
            Dim cell As DataGridCell = CType(sender, DataGridCell)
            Dim column As DataGridColumn = cell.Column
            If column IsNot Nothing Then
                ' DisplayIndex is used as the hour, so column 0 is hour 0 and column 23 is hour
                ' 23. Reordering the columns on screen would change which hour a column edits.
                Dim idx As Integer = column.DisplayIndex
                If IsInRange(idx, 0, 23) Then
                    Dim ds As DeckShiftPerDaySettings = TryCast(cell.DataContext, DeckShiftPerDaySettings)
                    If ds IsNot Nothing Then
                        ' CBool treats any nonzero count as set, so a cell holding 3 records True.
                        _ShufflesCellDownValue = CBool(ds.ItemCount(idx))
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub ShufflesGrid_PreviewMouseUp(sender As Object, e As MouseButtonEventArgs) Handles ShufflesGrid.PreviewMouseUp
        'Handle column header click to check or uncheck every cell in that column that has 0 or more shuffles.
        Dim col As System.Windows.Controls.Primitives.DataGridColumnHeader = TryCast(e?.OriginalSource, System.Windows.Controls.Primitives.DataGridColumnHeader)
        ' A header click selects that column's cell in every row, so the loop below updates the
        ' whole hour across all days.
        If col IsNot Nothing Then
            ShufflesGrid.SelectedCells.Clear()
            For Each item In ShufflesGrid.Items
                ShufflesGrid.SelectedCells.Add(New DataGridCellInfo(item, col.Column))
            Next
        End If

        Dim newValue As Integer?
        ' The pressed cell's state is inverted and applied to every selected cell. A pressed cell
        ' with 2 sets them all to 0, and one with 0 sets them all to 1.
        If _ShufflesCellDownValue.HasValue Then
            newValue = If(_ShufflesCellDownValue.Value, 0, 1)
        End If
        ' Resetting here means a later release with no new cell press does not reuse this press.
        _ShufflesCellDownValue = Nothing
        For Each cell As DataGridCellInfo In ShufflesGrid.SelectedCells
            Dim idx As Integer = cell.Column.DisplayIndex
            If IsInRange(idx, 0, 23) Then
                Dim ds As DeckShiftPerDaySettings = TryCast(cell.Item, DeckShiftPerDaySettings)
                If ds IsNot Nothing Then
                    ' When no press was recorded, as with a header click, the first eligible cell
                    ' decides. Its inverted value then applies to the rest, so a column whose
                    ' first cell is 0 becomes all 1.
                    If Not newValue.HasValue Then newValue = If(CBool(ds.ItemCount(idx)), 0, 1)
                    ds.ItemCount(idx) = newValue.Value
                End If
            End If
        Next
        ' Clearing the selection keeps the next release from writing to these cells again.
        ShufflesGrid.SelectedCells.Clear()

    End Sub

    Private Async Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        Dim results As Boolean() = Await Task.WhenAll(
            _Database.ScheduleStorage.WriteDeckShiftsAsync(Kicks, False),
            _Database.ScheduleStorage.WriteDeckShiftsAsync(Shuffles, False))
        ' DialogResult becomes True only when every write returns True. If any write fails, the
        ' window stays open and the edits are still held.
        If Not results.Any(Function(r) Not r) Then MyBase.DialogResult = True
    End Sub

    Private Async Function LoadFromDatabaseAsync() As Task
        ' Without a database or attribute nothing is loaded, and Kicks and Shuffles stay Nothing.
        If _Database IsNot Nothing AndAlso Attribute IsNot Nothing Then
            Using cursor As New WaitCursor
                Dim attr = Attribute
                Dim readKicks As Task(Of List(Of CategoryDeckShifts)) = _Database.ScheduleStorage.ReadDeckShiftsAsync(attr.StationId, attr.ItemType, attr.AttributeNumber, ShiftTypeEnum.Kick, False)
                Dim readShuffles As Task(Of List(Of CategoryDeckShifts)) = _Database.ScheduleStorage.ReadDeckShiftsAsync(attr.StationId, attr.ItemType, attr.AttributeNumber, ShiftTypeEnum.Shuffle, False)
                ' Both reads are awaited first, so the Result calls below return at once without
                ' blocking the UI thread.
                Await Task.WhenAll(readKicks, readShuffles)
                Dim newKicks As CategoryDeckShifts = readKicks.Result.FirstOrDefault
                ' Only the first stored record is used. A new default carries the same station,
                ' item type and attribute number, so a later write is stored under this attribute.
                If newKicks Is Nothing Then newKicks = New CategoryDeckShifts With {.StationId = attr.StationId, .ItemType = attr.ItemType, .CategoryNumber = attr.AttributeNumber, .ShiftType = ShiftTypeEnum.Kick}
                Me.Kicks = newKicks
                Dim newShuffles As CategoryDeckShifts = readShuffles.Result.FirstOrDefault
                If newShuffles Is Nothing Then newShuffles = New CategoryDeckShifts With {.StationId = attr.StationId, .ItemType = attr.ItemType, .CategoryNumber = attr.AttributeNumber, .ShiftType = ShiftTypeEnum.Shuffle}
                Me.Shuffles = newShuffles
            End Using
        End If
    End Function

    Private Async Sub MediaDeckWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' The language follows the current culture, so numbers and dates shown through bindings
        ' use that culture's format.
        Language = XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)
        HelperWpf.RemoveWindowControlBoxes(Me)

        Await LoadFromDatabaseAsync()

    End Sub
End Class

End Namespace
