' Shows a report whose rows are produced by a caller-supplied async function, and lets the user
' cancel the run, print it, export it to CSV or open a row by double-clicking it. When the window
' loads it sets its language and executes RefreshDisplayCommand. ExecuteRefreshAsync then creates
' a new token source, result collection and progress object, and runs CreateReportDelegate on a
' background task that fills ReportResults, which the grid displays. The IsBusy, IsReportRunning
' and ReportResults setters call RaiseCanExecuteChanged on the Prism commands whose CanExecute
' functions read them, so buttons enable and disable as a run starts and finishes. Closing signals
' cancellation and clears both caller delegates.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Markup
Imports GaldeLio.Common5
Imports GaldeLio.MyriadDatabaseCore5.Reports
Imports Prism.Commands

Namespace Reports

Public Class ReportWindow
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' The report function fills the given collection, can report through the progress object, and
    ''' should watch the token so Cancel can stop it early.
    ''' </summary>
    Delegate Function CreateReportFunctionAsync(ByVal results As ObservableCollection(Of ReportItem), _
                                                ByVal progress As ProgressClass, ByVal ct As System.Threading.CancellationToken) As Task(Of Boolean)
    ''' <summary>
    ''' Called with this window and the double-clicked row's ReportItem.
    ''' </summary>
    Delegate Sub OpenReportItemFunction(sender As ReportWindow, e As ReportWindow.OpenResultItemEventArgs)

    Event PropertyChanged As Global.System.ComponentModel.PropertyChangedEventHandler _
            Implements Global.System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Callers pass literal names, so each must match its property's name exactly or bindings will
    ''' not update.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New Global.System.ComponentModel.PropertyChangedEventArgs(propName))
    End Sub

    Private _IsBusy As Boolean
    Public Property IsBusy As Boolean
        Get
            Return _IsBusy
        End Get
        Set(value As Boolean)
            ' Acting only on a real change avoids needless notifications. RefreshDisplayCommand is
            ' re-queried because CanExecuteRefresh reads IsBusy, which blocks a second run or
            ' refresh while one is in progress.
            If _IsBusy.Equals(value) = False Then
                _IsBusy = value
                RefreshDisplayCommand.RaiseCanExecuteChanged()

                NotifyPropertyChanged("IsBusy")
            End If
        End Set
    End Property

    Private _IsReportRunning As Boolean
    Public Property IsReportRunning As Boolean
        Get
            Return _IsReportRunning
        End Get
        Set(value As Boolean)
            If _IsReportRunning.Equals(value) = False Then
                _IsReportRunning = value
                ' Cancel availability depends directly on this flag. Export and print are
                ' re-queried here because rows added during a run do not re-query them, so their
                ' Count > 0 check is refreshed when the run ends.
                ExportToCSVCommand.RaiseCanExecuteChanged()
                PrintResultsCommand.RaiseCanExecuteChanged()
                CancelReportCommand.RaiseCanExecuteChanged()
                NotifyPropertyChanged("IsReportRunning")
            End If
        End Set
    End Property


    Private _FirstColumnCaption As String = "Item"
    Public Property FirstColumnCaption As String
        Get
            Return _FirstColumnCaption
        End Get
        Set(value As String)
            ' A null current value always passes the guard. The new caption goes straight into
            ' grid column 0, with null shown as an empty title, so this must only be set after the
            ' XAML has built ResultsGrid. The same pattern covers columns 1 to 4 below.
            If _FirstColumnCaption Is Nothing OrElse _FirstColumnCaption.Equals(value) = False Then
                _FirstColumnCaption = value

                ResultsGrid.Columns(0).Title = If(_FirstColumnCaption, "")
                NotifyPropertyChanged("FirstColumnCaption")
            End If
        End Set
    End Property

    Private _SecondColumnCaption As String = "Information"
    Public Property SecondColumnCaption As String
        Get
            Return _SecondColumnCaption
        End Get
        Set(value As String)
            If _SecondColumnCaption Is Nothing OrElse _SecondColumnCaption.Equals(value) = False Then
                _SecondColumnCaption = value

                ResultsGrid.Columns(1).Title = If(_SecondColumnCaption, "")
                NotifyPropertyChanged("SecondColumnCaption")
            End If
        End Set
    End Property

    Private _ThirdColumnCaption As String = "Information"
    Public Property ThirdColumnCaption As String
        Get
            Return _ThirdColumnCaption
        End Get
        Set(value As String)
            If _ThirdColumnCaption Is Nothing OrElse _ThirdColumnCaption.Equals(value) = False Then
                _ThirdColumnCaption = value

                ResultsGrid.Columns(2).Title = If(_ThirdColumnCaption, "")
                NotifyPropertyChanged("ThirdColumnCaption")
            End If
        End Set
    End Property

    Private _FourthColumnCaption As String = "Information"
    Public Property FourthColumnCaption As String
        Get
            Return _FourthColumnCaption
        End Get
        Set(value As String)
            If _FourthColumnCaption Is Nothing OrElse _FourthColumnCaption.Equals(value) = False Then
                _FourthColumnCaption = value

                ResultsGrid.Columns(3).Title = If(_FourthColumnCaption, "")
                NotifyPropertyChanged("FourthColumnCaption")
            End If
        End Set
    End Property

    Private _FifthColumnCaption As String = "Information"
    Public Property FifthColumnCaption As String
        Get
            Return _FifthColumnCaption
        End Get
        Set(value As String)
            If _FifthColumnCaption Is Nothing OrElse _FifthColumnCaption.Equals(value) = False Then
                _FifthColumnCaption = value

                ResultsGrid.Columns(4).Title = If(_FifthColumnCaption, "")
                NotifyPropertyChanged("FifthColumnCaption")
            End If
        End Set
    End Property

    Private _SixthColumnCaption As String = "Information"
    Public Property SixthColumnCaption As String
        Get
            Return _SixthColumnCaption
        End Get
        Set(value As String)
            ' Unlike the other captions, this one only raises a notification and does not write to
            ' ResultsGrid.
            If _SixthColumnCaption Is Nothing OrElse _SixthColumnCaption.Equals(value) = False Then
                _SixthColumnCaption = value

                NotifyPropertyChanged("SixthColumnCaption")
            End If
        End Set
    End Property

    Private _ShowThirdColumn As Boolean
    ''' <summary>
    ''' The Show flags only raise notifications. The CSV export reads each grid column's Visible
    ''' state, so whatever column visibility they drive also decides which columns are exported.
    ''' </summary>
    Public Property ShowThirdColumn As Boolean
        Get
            Return _ShowThirdColumn
        End Get
        Set(value As Boolean)
            If _ShowThirdColumn.Equals(value) = False Then
                _ShowThirdColumn = value
                NotifyPropertyChanged("ShowThirdColumn")
            End If
        End Set
    End Property

    Private _ShowFourthColumn As Boolean
    Public Property ShowFourthColumn As Boolean
        Get
            Return _ShowFourthColumn
        End Get
        Set(value As Boolean)
            If _ShowFourthColumn.Equals(value) = False Then
                _ShowFourthColumn = value
                NotifyPropertyChanged("ShowFourthColumn")
            End If
        End Set
    End Property

    Private _ShowFifthColumn As Boolean
    Public Property ShowFifthColumn As Boolean
        Get
            Return _ShowFifthColumn
        End Get
        Set(value As Boolean)
            If _ShowFifthColumn.Equals(value) = False Then
                _ShowFifthColumn = value
                NotifyPropertyChanged("ShowFifthColumn")
            End If
        End Set
    End Property

    Private _ShowSixthColumn As Boolean
    Public Property ShowSixthColumn As Boolean
        Get
            Return _ShowSixthColumn
        End Get
        Set(value As Boolean)
            If _ShowSixthColumn.Equals(value) = False Then
                _ShowSixthColumn = value
                NotifyPropertyChanged("ShowSixthColumn")
            End If
        End Set
    End Property

    ''' <summary>
    ''' A new source is created for each run. It is read by CanExecuteCancelReport,
    ''' ExecuteCancelReport and the Closing handler.
    ''' </summary>
    Private _CancelReportTokenSource As System.Threading.CancellationTokenSource
    Private _CreateReportDelegate As CreateReportFunctionAsync

    ''' <summary>
    ''' Assigning the delegate does not re-query RefreshDisplayCommand. Its availability is next
    ''' evaluated when IsBusy changes.
    ''' </summary>
    Public Property CreateReportDelegate As CreateReportFunctionAsync
        Get
            Return _CreateReportDelegate
        End Get
        Set(value As CreateReportFunctionAsync)
            _CreateReportDelegate = value
        End Set
    End Property

    Private _Progress As ProgressClass
    Public Property Progress As ProgressClass
        Get
            Return _Progress
        End Get
        Set(value As ProgressClass)
            If _Progress Is Nothing OrElse _Progress.Equals(value) = False Then
                _Progress = value
                NotifyPropertyChanged("Progress")
            End If
        End Set
    End Property

    Private _ReportResults As ObservableCollection(Of ReportItem)
    Public Property ReportResults As ObservableCollection(Of ReportItem)
        Get
            Return _ReportResults
        End Get
        Set(value As ObservableCollection(Of ReportItem))
            ' Replaced with an empty collection at the start of each run. Export and print are
            ' re-queried so they disable while the new collection is empty.
            If _ReportResults Is Nothing OrElse _ReportResults.Equals(value) = False Then
                _ReportResults = value
                ExportToCSVCommand.RaiseCanExecuteChanged()
                PrintResultsCommand.RaiseCanExecuteChanged()
                NotifyPropertyChanged("ReportResults")
            End If
        End Set
    End Property

    Private _RefreshDisplayCommand As New DelegateCommand(AddressOf ExecuteRefreshAsync, AddressOf CanExecuteRefresh)
    Public ReadOnly Property RefreshDisplayCommand As DelegateCommand
        Get
            Return _RefreshDisplayCommand
        End Get
    End Property
    Private Function CanExecuteRefresh() As Boolean
        ' With a delegate set and IsBusy False this gives True. With no delegate it gives False
        ' whatever IsBusy is.
        Return If(CreateReportDelegate Is Nothing, False, Not IsBusy)
    End Function

    Private _CancelReportCommand As New DelegateCommand(AddressOf ExecuteCancelReport, AddressOf CanExecuteCancelReport)
    Public ReadOnly Property CancelReportCommand As DelegateCommand
        Get
            Return _CancelReportCommand
        End Get
    End Property
    Private Function CanExecuteCancelReport() As Boolean
        ' All three conditions must hold: a source exists, it has not already been cancelled, and
        ' a run is in progress. After one click IsCancellationRequested is True, so the button
        ' disables even though the run may still be finishing.
        Return If(_CancelReportTokenSource Is Nothing, _
               False, _
               If(_CancelReportTokenSource.IsCancellationRequested = True, False, IsReportRunning))
    End Function
    Private Sub ExecuteCancelReport()
        ' Re-querying straight after Cancel disables the button at once instead of when the run
        ' ends.
        _CancelReportTokenSource.Cancel()
        CancelReportCommand.RaiseCanExecuteChanged()
    End Sub

    Private _ExportToCSVCommand As New DelegateCommand(AddressOf ExportToCSVAsync, AddressOf CanExportToCSV)
    Public ReadOnly Property ExportToCSVCommand As DelegateCommand
        Get
            Return _ExportToCSVCommand
        End Get
    End Property
    Private Function CanExportToCSV() As Boolean
        Return If(ReportResults Is Nothing, False, ReportResults.Count > 0)
    End Function

    Private _PrintResultsCommand As New DelegateCommand(AddressOf ExecutePrintResults, AddressOf CanExecutePrintResults)
    Public ReadOnly Property PrintResultsCommand As DelegateCommand
        Get
            Return _PrintResultsCommand
        End Get
    End Property
    Private Function CanExecutePrintResults() As Boolean
        Return If(ReportResults Is Nothing, False, ReportResults.Count > 0)
    End Function

  Private Sub ExecutePrintResults()
    Const methodName As String = "ExecutePrintResults"

    EnterMethod2(DebugMode.Normal, "", methodName)
    Try
      ' Repeats the CanExecute check so the method also refuses to print when it is called
      ' directly.
      If ReportResults Is Nothing OrElse ReportResults.Count <= 0 Then MessageBox.Show("There are no results to print.", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning) : Exit Sub


            ' Page selection and custom ranges are turned off, so the whole document is printed.
            Dim PrintDialog As New Controls.PrintDialog With {.MinPage = 1, .MaxPage = 1, .SelectedPagesEnabled = False, .UserPageRangeEnabled = False}
            If PrintDialog.ShowDialog <> True Then Exit Sub

            Dim results = New List(Of List(Of String))
            Dim columns = New List(Of DynamicGridPaginator.ColumnDef)
            ' Only the first two report columns are printed. The second header is the fixed text
            ' "Information", whatever SecondColumnCaption holds.
            columns.Add(New DynamicGridPaginator.ColumnDef(FirstColumnCaption, New GridLength(2, GridUnitType.Star), TextAlignment.Left))
            columns.Add(New DynamicGridPaginator.ColumnDef("Information", New GridLength(2, GridUnitType.Star), TextAlignment.Left))

            For Each item In ReportResults
                results.Add(New List(Of String) From {item.FirstColumn, item.SecondColumn})
            Next

            ' The paginator's layout template must exist under this key in the application
            ' resources.
            Dim template As DataTemplate = Application.Current.Resources("GridPaginatorTemplate")
            ' Pages are sized to the chosen printer's printable area, and the window Title is
            ' passed in with the rows.
            Dim paginator As New DynamicGridPaginator(columns, results, Title, New Size(PrintDialog.PrintableAreaWidth, PrintDialog.PrintableAreaHeight), template)
            ' Pages are built before PrintDocument asks the paginator for them.
            paginator.CreatePages()
            PrintDialog.PrintDocument(paginator, $"{GetApplicationTitle()} - Report Results")
    Catch ex As Exception
      ReportError("printing the Report", ex, False)
    Finally
      ExitMethod2(DebugMode.Normal, "", methodName)
    End Try
    End Sub

  Private Sub ResultsGrid_RowDoubleClick(sender As Object, e As Input.MouseButtonEventArgs)
        ' Nothing happens unless the sender is a grid row bound to a ReportItem and a caller has
        ' set OpenReportItemDelegate.
        Dim selectedRow = TryCast(sender, Xceed.Wpf.DataGrid.DataRow)
        If selectedRow IsNot Nothing Then
            Dim selectedResult = TryCast(selectedRow.DataContext, ReportItem)
            If selectedResult IsNot Nothing Then
                If OpenReportItemDelegate IsNot Nothing Then
                    OpenReportItemDelegate.Invoke(Me, New OpenResultItemEventArgs() With {.Item = selectedResult})
                End If
            End If
        End If
    End Sub

    Private _OpenReportItemDelegate As OpenReportItemFunction
    Public Property OpenReportItemDelegate As OpenReportItemFunction
        Get
            Return _OpenReportItemDelegate
        End Get
        Set(value As OpenReportItemFunction)
            _OpenReportItemDelegate = value
        End Set
    End Property

    Private Sub Column_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
    End Sub

    Private Sub ReportWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Try
            ' Cancellation is only signalled; the window does not wait for the background task to
            ' stop. Clearing the delegates drops this window's references to the caller's code,
            ' and any exception is swallowed so closing is never blocked.
            If IsReportRunning = True AndAlso _CancelReportTokenSource IsNot Nothing Then _CancelReportTokenSource.Cancel()
            OpenReportItemDelegate = Nothing
            CreateReportDelegate = Nothing

        Catch ex As Exception
        End Try
    End Sub

    ' The rows are Reports.ReportItem (ReportItem.vb, which reports fill); this window's own copy of that class is gone.

    Public Class OpenResultItemEventArgs
        Inherits EventArgs
        ''' <summary>
        ''' The ReportItem of the row that was double-clicked.
        ''' </summary>
        Public Item As ReportItem

        Public Sub New()
        End Sub
    End Class

    Private Sub ReportWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
      EnterMethod()
      ' WPF elements default to en-US. Taking the language from the thread's culture makes dates
      ' and numbers in bindings follow the user's settings.
      Language = XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)
      ' The report starts automatically as soon as the window is shown.
      RefreshDisplayCommand.Execute()
      ExitMethod()
    End Sub

    Private Async Sub ExecuteRefreshAsync()
        ' Disposed in Finally, so the cursor is restored whether or not the run fails.
        Dim waitCursor As New WaitCursor
        Try
            ' The order matters. IsBusy goes first to disable refresh, and a fresh, uncancelled
            ' token source exists before IsReportRunning is set, so the re-queried cancel command
            ' reads the new source rather than the previous run's.
            IsBusy = True
            _CancelReportTokenSource = New System.Threading.CancellationTokenSource
            ReportResults = New ObservableCollection(Of ReportItem)
            Me.Progress = New ProgressClass
            IsReportRunning = True
            Try
                ' The report function runs on a thread-pool thread and gets the same token as
                ' Task.Run. A run that ends cancelled surfaces as TaskCanceledException and ends
                ' silently; any other exception is reported without ending the method, so both
                ' flags are reset below.
                Await Task.Run(Function() CreateReportDelegate.Invoke(ReportResults, Progress, (_CancelReportTokenSource.Token)), (_CancelReportTokenSource.Token))
            Catch ex As TaskCanceledException
            Catch ex As Exception
                ReportError("running the report", ex, False)
            End Try
            IsReportRunning = False
            IsBusy = False
        Finally
            waitCursor.Dispose()
        End Try
    End Sub

    Public Async Sub ExportToCSVAsync()
        Dim SaveAsDialog = New Microsoft.Win32.SaveFileDialog
        Dim FilterIndex% = 1
        Dim defaultDirectory As String = ""

        SaveAsDialog.Filter = "CSV File (*.csv)|*.csv"
        ' FilterIndex is 1 here, so the first filter entry, CSV, is selected. A value of -1 would
        ' also map to 1.
        SaveAsDialog.FilterIndex = IIf(FilterIndex = -1, 1, FilterIndex)

        ' InitialDirectory is set only when defaultDirectory is non-empty and
        ' CheckDirectoryIsValid reports it as Valid.
        If defaultDirectory > "" AndAlso CheckDirectoryIsValid(defaultDirectory, True) = CheckDirectoryResultsEnum.Valid Then SaveAsDialog.InitialDirectory = defaultDirectory
        SaveAsDialog.Title = "Which file do you want to export the report to?"
        SaveAsDialog.OverwritePrompt = True
        SaveAsDialog.FileName = "*.csv"
        SaveAsDialog.DefaultExt = "csv"

        Dim fileName As String
        Try
            ' Cancelling the dialog leaves the method before IsBusy is touched.
            If SaveAsDialog.ShowDialog(Me) <> True Then
                Exit Sub
            End If
            fileName = SaveAsDialog.FileName
        Catch ex As Exception
            ReportError($"displaying the 'Save as' dialog window to determine the location to Export the CSV file to ", ex, False)
            Exit Sub
        End Try
        SaveAsDialog = Nothing

        Dim errorLines As New List(Of String)
        ' Marks the window busy so a refresh cannot replace ReportResults while it is being
        ' enumerated below.
        IsBusy = True
        Try
            ' The whole CSV is built in memory first, so the file is written only if every row
            ' succeeds. A single failed row means no file is created.
            Using str = New StringWriter()
                ' The CsvHelper configuration uses the current culture, in line with the
                ' culture-based Language set at load.
                Using Csv As New CsvHelper.CsvWriter(str, New CsvHelper.Configuration.CsvConfiguration(Globalization.CultureInfo.CurrentCulture) With {.HasHeaderRecord = True})
                    ' The header comes from the titles of the grid's shown columns, and each row
                    ' from what those columns show: the value at each column's FieldName.
                    Dim columns = ResultsGrid.Columns.Where(Function(c) c.Visible).ToList
                    For Each column In columns
                        Csv.WriteField(column.Title)
                    Next

                    ' Ends the header record before the data rows begin.
                    Await Csv.NextRecordAsync()
                    For Each reportItem In ReportResults
                        Try
                            For Each column In columns
                                ' A one-time binding on a throwaway ContentControl resolves
                                ' FieldName exactly as WPF does for the grid, including nested
                                ' paths, so each field matches the displayed value. A path that
                                ' does not resolve leaves Content as Nothing rather than throwing.
                                Dim cell As New ContentControl
                                cell.SetBinding(ContentControl.ContentProperty, New Binding(column.FieldName) With {.Source = reportItem, .Mode = BindingMode.OneTime})
                                Csv.WriteField(cell.Content)
                            Next
                            Await Csv.NextRecordAsync()
                        Catch ex As Exception
                            ' A failing item is recorded and the loop moves on, so all failures
                            ' can be counted.
                            errorLines.Add($"Report Item {reportItem.ToString} : {ex.Message}")
                        End Try
                    Next

                End Using

                If errorLines.Count = 0 Then
                    File.WriteAllText(fileName, str.ToString())
                Else

                    ' Only up to five errors are listed. With 8 failures the message reads "8
                    ' items could not be written, the first 5 errors"; with 3 it reads "the
                    ' errors" and lists all three.
                    Dim noOfItems% = If(errorLines.Count > 5, 5, errorLines.Count)
                    Dim errorMessage As String = $"There was an problem exporting Media Items to the file '{fileName}'.  {errorLines.Count} items could not be written, {If(noOfItems = errorLines.Count, "the", $"the first {noOfItems}")} errors are shown below:{Environment.NewLine}{Environment.NewLine}"
                    For count As Integer = 0 To noOfItems - 1
                        errorMessage &= $"• {errorLines.Item(count)}{Environment.NewLine}"
                    Next
                    errorMessage &= $"{Environment.NewLine}{Environment.NewLine}The file was not created."
                    MessageBox.Show(Me, errorMessage, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
                    ' Leaving here still runs Finally, which clears IsBusy, but skips the success
                    ' message.
                    Exit Sub
                End If
            End Using
        Catch ex As Exception
            ' fileName is always assigned at this point, because a failed or cancelled dialog left
            ' the method earlier.
            ReportError($"exporting Media Items to the file '{fileName}'", ex, False)
            Exit Sub
        Finally
            IsBusy = False
        End Try
        ' Reached only when every row was written and no exception occurred.
        MessageBox.Show($"Your CSV file has been written to {fileName}", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

End Class
End Namespace
