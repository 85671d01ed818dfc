Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Threading
Imports GaldeLio.Common5
Imports GaldeLio.MyriadDatabaseCore5.Reports

Namespace Reports

''' <summary>
''' A ReportWindow that runs a report (ReportBase): the report's rows fill the results as it
''' makes them, the launcher sets the grid's columns. Ctrl+P prints when the report is printable,
''' Ctrl+S exports to CSV, F5 runs the report again and Esc cancels a run.
''' </summary>
Partial Public Class ReportWindow

    Public ReadOnly Property Report As ReportBase

    Public Sub New(report As ReportBase)
        InitializeComponent()
        Me.Report = report
        Title = report.DisplayTitle
        ' Reports add rows from the thread pool; the rows reach the bound results on this
        ' window's thread.
        CreateReportDelegate = Function(results, progress, ct) report.CreateReportWorkAsync(New DispatcherCollection(results, Dispatcher), progress, ct)

        CommandBindings.Add(New CommandBinding(ApplicationCommands.Print, Sub(s, e) PrintResultsCommand.Execute(), Sub(s, e) e.CanExecute = IsPrintable AndAlso PrintResultsCommand.CanExecute()))
        CommandBindings.Add(New CommandBinding(ApplicationCommands.Save, Sub(s, e) ExportToCSVCommand.Execute(), Sub(s, e) e.CanExecute = ExportToCSVCommand.CanExecute()))
        CommandBindings.Add(New CommandBinding(NavigationCommands.Refresh, Sub(s, e) RefreshDisplayCommand.Execute(), Sub(s, e) e.CanExecute = RefreshDisplayCommand.CanExecute()))
        CommandBindings.Add(New CommandBinding(ApplicationCommands.Stop, Sub(s, e) CancelReportCommand.Execute(), Sub(s, e) e.CanExecute = CancelReportCommand.CanExecute()))
        InputBindings.Add(New KeyBinding(ApplicationCommands.Stop, Key.Escape, ModifierKeys.None))
    End Sub

    Private _IsPrintable As Boolean = True
    ''' <summary>
    ''' Printing lays out the first two columns only, so launchers whose grid shows other fields
    ''' turn it off.
    ''' </summary>
    Public Property IsPrintable As Boolean
        Get
            Return _IsPrintable
        End Get
        Set(value As Boolean)
            If Not _IsPrintable.Equals(value) Then
                _IsPrintable = value
                CommandManager.InvalidateRequerySuggested()
                NotifyPropertyChanged("IsPrintable")
            End If
        End Set
    End Property

    Private _HourGridMode As Boolean
    ''' <summary>
    ''' The rows are days and the cells hours: double-clicking a cell opens that hour's item (a
    ''' ReportItem held in the cell) rather than the day.
    ''' </summary>
    Public Property HourGridMode As Boolean
        Get
            Return _HourGridMode
        End Get
        Set(value As Boolean)
            If Not _HourGridMode.Equals(value) Then
                _HourGridMode = value
                If value Then
                    AddHandler ResultsGrid.MouseDoubleClick, AddressOf ResultsGrid_HourCellDoubleClick
                Else
                    RemoveHandler ResultsGrid.MouseDoubleClick, AddressOf ResultsGrid_HourCellDoubleClick
                End If
                NotifyPropertyChanged("HourGridMode")
            End If
        End Set
    End Property

    Private Sub ResultsGrid_HourCellDoubleClick(sender As Object, e As MouseButtonEventArgs)
        Dim cell = ResultsGrid.CurrentCell
        If cell.Item Is Nothing OrElse cell.Column Is Nothing OrElse OpenReportItemDelegate Is Nothing Then Return
        Dim hourItem = TryCast(TryCast(cell.Column.GetCellContent(cell.Item), Controls.ContentPresenter)?.Content, ReportItem)
        If hourItem IsNot Nothing Then OpenReportItemDelegate.Invoke(Me, New OpenResultItemEventArgs With {.Item = hourItem})
    End Sub

    ''' <summary>
    ''' A list that puts every change into the target collection on the dispatcher's thread.
    ''' </summary>
    Private Class DispatcherCollection
        Inherits Collection(Of ReportItem)

        Private ReadOnly _Target As IList(Of ReportItem)
        Private ReadOnly _Dispatcher As Dispatcher

        Public Sub New(target As IList(Of ReportItem), dispatcher As Dispatcher)
            MyBase.New(target)
            _Target = target
            _Dispatcher = dispatcher
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As ReportItem)
            _Dispatcher.Invoke(Sub() _Target.Insert(index, item))
        End Sub

        Protected Overrides Sub SetItem(index As Integer, item As ReportItem)
            _Dispatcher.Invoke(Sub() _Target(index) = item)
        End Sub

        Protected Overrides Sub RemoveItem(index As Integer)
            _Dispatcher.Invoke(Sub() _Target.RemoveAt(index))
        End Sub

        Protected Overrides Sub ClearItems()
            _Dispatcher.Invoke(Sub() _Target.Clear())
        End Sub
    End Class

End Class
End Namespace
