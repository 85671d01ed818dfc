Imports System.ComponentModel
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.MyriadCore5.PlayHistory
Imports GaldeLio.MyriadDatabaseCore5.PlayHistory
Imports GaldeLio.MyriadMediaEngineCore5.PlayHistory
Imports CsvHelper
Imports CsvHelper.Configuration
Imports Itenso.Windows.Controls.ListViewLayout
Imports Microsoft.Win32
Imports Prism.Commands
Imports System.Globalization
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

Namespace Reports

Public Class CopyrightReportWindow
  Implements INotifyPropertyChanged

#Region "INotifyPropertyChanged interface"

  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
  ''' <summary>
  ''' Every property setter below calls this only after its value has changed, so bindings are
  ''' refreshed once per real change.
  ''' </summary>
  Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
  End Sub

#End Region

#Region "Instrumentation..."
  ''' <summary>
  ''' Metrics tracker tied to this window; the export uses it to record an "ExportToCSV" event.
  ''' </summary>
  Private _Metrics As WindowWatcher = New WindowWatcher(Me)
#End Region

#Region "Commands"

#Region "ExportToCsvCommand Property"

  Private _ExportToCsvCommand As New DelegateCommand(AddressOf ExportToCsvAsync, AddressOf CanExportToCsv)
  Public ReadOnly Property ExportToCsvCommand As DelegateCommand
    Get
      Return _ExportToCsvCommand
    End Get
  End Property

#Region "Conditions for use of ExportToCsvCommand"
  ''' <summary>
  ''' When the list is Nothing, the null-conditional gives Nothing, and "= True" turns that into
  ''' False. So export is disabled both before a run and when a run returned no rows.
  ''' </summary>
  Private Function CanExportToCsv() As Boolean
    Return CopyrightReportItems?.Any = True
  End Function
#End Region

#Region "Execution of ExportToCsvCommand"
  ''' <summary>
  ''' Asks for a target file, writes a header row and then one record per result item, records
  ''' metrics, and offers to open the folder. Any failure after the dialog deletes the partly
  ''' written file.
  ''' </summary>
  Private Async Sub ExportToCsvAsync()
    Dim strFileName As String

    With New SaveFileDialog
      Dim intFilterIndex As Integer = 1
      Dim strInitialFolder As String = ""

      .Filter = "CSV File (*.csv)|*.csv"
      .FilterIndex = CInt(IIf(intFilterIndex = -1, 1, intFilterIndex))
      If strInitialFolder > "" AndAlso ___BRGeneral.CheckDirectoryIsValid(strInitialFolder, True) = 0 Then
        .InitialDirectory = strInitialFolder
      End If
      .Title = "Which file do you want to export the results to?"
      .OverwritePrompt = True
      .FileName = "*.csv"
      .DefaultExt = "csv"

      Try
        ' Cancelling the dialog returns here before IsBusy is set, so there is no busy state to
        ' undo.
        If Not .ShowDialog(Me) Then
          Exit Sub
        End If
      Catch ex As Exception
        ___BRDebug.ReportError("displaying the 'Save as' dialog window to determine the location to Export the csv file to ", ex, False)
        Exit Sub
      End Try

      strFileName = .FileName
    End With

    IsBusy = True

    Try
      Try
        Using New WaitCursor
          Using writer As TextWriter = File.CreateText(strFileName)
            ' The header record is turned off because the header row is written by hand from the
            ' format's column titles, not from a class map.
            Dim config As New CsvConfiguration(CultureInfo.CurrentCulture) With {.HasHeaderRecord = False}
            ' The separator comes from the selected report format, after it is passed through
            ' ModGeneral.RestoreTypographics2.
            config.Delimiter = ModGeneral.RestoreTypographics2(CopyrightReport.CsvExportSeparator)
            ' With a comma separator, a field is quoted only if it contains a comma, and blank
            ' fields are never quoted. For example, "Smith, J" is written quoted and "Smith" is
            ' not. Other separators keep CsvHelper's default quoting.
            If config.Delimiter = "," Then
              config.ShouldQuote = Function(args As ShouldQuoteArgs)
                                     If String.IsNullOrWhiteSpace(args.Field) Then
                                       Return False
                                     Else
                                       Return args.Field.Contains(",")
                                     End If
                                   End Function
            End If
            ' Fields are formatted in the user's current culture, so dates and numbers match what
            ' the grid shows.
            Using csv As New CsvWriter(writer, config)
              ' The titles are written in Columns order, which is the same index order that each
              ' row's Values uses in the grid bindings.
              For intColumn As Integer = 0 To CopyrightReport.Columns.Count - 1
                csv.WriteField(CopyrightReport.Columns(intColumn).Title)
              Next
              Await csv.NextRecordAsync()

              For intRow As Integer = 0 To CopyrightReportItems.Count - 1
                ' Each row writes all of its Values, so the CSV columns line up with the header
                ' only when each item has one value per format column.
                For intValue As Integer = 0 To CopyrightReportItems(intRow).Values.Count - 1
                  csv.WriteField(CopyrightReportItems(intRow).Values(intValue))
                Next
                Await csv.NextRecordAsync()
              Next
            End Using
          End Using

          Dim properties As New Dictionary(Of String, String)
          Dim metrics As New Dictionary(Of String, Double)
          Try
            If CopyrightReportItems.Any Then
              With CopyrightReportItems
                ' hourCount is the time from the first item's play start to the last item's. For
                ' example, 08:00 to 14:30 gives 6.5.
                metrics("hourCount") = (.LastOrDefault.PlayLog.StartDateLocal - .FirstOrDefault.PlayLog.StartDateLocal).TotalHours
                metrics("resultsCount") = .Count
              End With
            End If
            properties("format") = CopyrightReport?.Name
          Catch ex As Exception
          End Try
          _Metrics.TrackEvent("ExportToCSV", properties, metrics)
        End Using

        If MessageBox.Show(String.Format("Your Copyright Report has been saved to {0}.{1}{2}Do you want to open this location in Explorer ?", strFileName, Environment.NewLine, Environment.NewLine), ___BRGeneral.GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
          Try
            ' /select opens Explorer with the new file highlighted. The file name is quoted so
            ' paths with spaces work, and a failure to launch is ignored.
            Process.Start("explorer.exe", "/select,""" & strFileName & """")
          Catch ex As Exception
          End Try
        End If

      Catch ex As Exception
        ___BRDebug.ReportError(String.Format("writing the Copyright Report to the file '{0}')", strFileName), ex, False)
        Try
          ' Removes the incomplete file. If the delete itself fails, that is ignored, because the
          ' error has already been reported.
          File.Delete(strFileName)
        Catch ex2 As Exception
        End Try
      End Try
    Finally
      ' Clears the busy state on success and on failure alike.
      IsBusy = False
    End Try
  End Sub
#End Region

#End Region

#Region "RunReportCommand Property"

  Private _RunReportCommand As New DelegateCommand(AddressOf ExecuteRunReportAsync, AddressOf CanExecuteRunReport)
  Public ReadOnly Property RunReportCommand As DelegateCommand
    Get
      Return _RunReportCommand
    End Get
  End Property

#Region "Conditions for use of RunReportCommand"
  Private Function CanExecuteRunReport() As Boolean
    Return CopyrightReport IsNot Nothing
  End Function
#End Region

#Region "Execution of RunReportCommand"
  ''' <summary>
  ''' Shows a progress window owned by this window, rebuilds the grid columns from the selected
  ''' format, and runs the report on the play logs. On success it stores the rows; otherwise it
  ''' shows the failure message.
  ''' </summary>
  Private Async Sub ExecuteRunReportAsync()
    IsBusy = True

    Dim progressWindow As New ProgressBarWindow With {.Owner = Me}
    progressWindow.Progress.CurrentActionCaption = "Reading Copyright Report results"
    progressWindow.Show()

    Try
      Try
        ' Removes the previous columns and rows, so running again does not add a second set of
        ' columns. It also disables export until new rows arrive.
        ClearReport()

        Dim result As ObjectResult(Of List(Of CopyrightReportResultItem))

        For intColumn As Integer = 0 To CopyrightReport.Columns.Count - 1
          Dim reportColumn As CopyrightReportColumn = CopyrightReport.Columns(intColumn)
          Dim gridColumn As New GridViewColumn
          ' The indexer path makes column i show Values(i) of each result item.
          gridColumn.DisplayMemberBinding = New Binding(String.Format("Values[{0}]", intColumn))
          gridColumn.Header = reportColumn.Title
          ' Sets the ListViewLayout fixed width as well as the normal width, so the layout keeps
          ' the width the format defines.
          FixedColumn.SetWidth(gridColumn, reportColumn.Width)
          gridColumn.Width = reportColumn.Width
          ReportsGridView.Columns.Add(gridColumn)
        Next

        result = Await PlayHistoryShared.RunCopyrightReportAsync(New PlayHistoryShared.RunCopyrightParams With {
                                                                   .MyriadDatabase = MyriadDatabase,
                                                                   .Format = CopyrightReport,
                                                                   .PlayLogs = PlayLogs,
                                                                   .Progress = progressWindow.Progress.Actions.FirstOrDefault})

        If result IsNot Nothing Then
          If result.Result IsNot Nothing Then
            CopyrightReportItems = result.Result
          ElseIf result.FailOrExceptionMessage > "" Then
            IsBusy = False
            MessageBox.Show(String.Format("{0}", result.ToString), ___BRGeneral.GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
          End If
        End If

      Catch ex As Exception
        ' An exception leaves the grid with no rows, which also keeps export disabled.
        CopyrightReportItems = Nothing
        ___BRDebug.ReportError(String.Format("displaying the Copyright Report '{0}'", CopyrightReport.Name), ex, False)
      End Try
    Finally
      ' The progress window is closed on every path, including after an exception.
      progressWindow.Close()
      progressWindow = Nothing
      IsBusy = False
    End Try
  End Sub
#End Region

#End Region

#End Region

#Region "Properties..."


  Private _AvailableCopyrightReports As List(Of CopyrightReportFormat)
  Public Property AvailableCopyrightReports As List(Of CopyrightReportFormat)
    Get
      Return _AvailableCopyrightReports
    End Get
    Set(value As List(Of CopyrightReportFormat))
      ' Lists compare by reference here, so assigning the same instance again raises no
      ' notification. Assigning a new list always notifies.
      If _AvailableCopyrightReports Is Nothing OrElse _AvailableCopyrightReports.Equals(value) = False Then
        _AvailableCopyrightReports = value
        NotifyPropertyChanged("AvailableCopyrightReports")
      End If
    End Set
  End Property

#Region "CopyrightReport Property"

  ''' <summary>
  ''' Declared WithEvents so that the format's own PropertyChanged events reach the handler at the
  ''' end of this class.
  ''' </summary>
  Private WithEvents _CopyrightReport As CopyrightReportFormat
  Public Property CopyrightReport As CopyrightReportFormat
    Get
      Return _CopyrightReport
    End Get
    Set(value As CopyrightReportFormat)
      If _CopyrightReport Is Nothing OrElse _CopyrightReport.Equals(value) = False Then
        _CopyrightReport = value
        NotifyPropertyChanged("CopyrightReport")
        ' Re-evaluates CanExecuteRunReport so the Run button follows the selection.
        RunReportCommand.RaiseCanExecuteChanged()
      End If
    End Set
  End Property

#End Region

#Region "CopyrightReportItems Property"

  Private _CopyrightReportItems As List(Of CopyrightReportResultItem)
  Public Property CopyrightReportItems As List(Of CopyrightReportResultItem)
    Get
      Return _CopyrightReportItems
    End Get
    Set(value As List(Of CopyrightReportResultItem))
      If _CopyrightReportItems Is Nothing OrElse _CopyrightReportItems.Equals(value) = False Then
        _CopyrightReportItems = value
        NotifyPropertyChanged("CopyrightReportItems")
        ' Re-evaluates CanExportToCsv whenever the result rows are replaced or cleared.
        ExportToCsvCommand.RaiseCanExecuteChanged()
      End If
    End Set
  End Property

#End Region

#Region "PlayLogs Property"

  Private _PlayLogs As List(Of PlayLogItemViewModel)
  Public Property PlayLogs As List(Of PlayLogItemViewModel)
    Get
      Return _PlayLogs
    End Get
    Set(value As List(Of PlayLogItemViewModel))
      If _PlayLogs Is Nothing OrElse _PlayLogs.Equals(value) = False Then
        _PlayLogs = value
        NotifyPropertyChanged("PlayLogs")
      End If
    End Set
  End Property

#End Region

#Region "MyriadDatabase Property"

  Private _MyriadDatabase As MyriadDatabase
  Public Property MyriadDatabase As MyriadDatabase
    Get
      Return _MyriadDatabase
    End Get
    Set(value As MyriadDatabase)
      If _MyriadDatabase Is Nothing OrElse _MyriadDatabase.Equals(value) = False Then
        _MyriadDatabase = value
        NotifyPropertyChanged("MyriadDatabase")
      End If
    End Set
  End Property

#End Region

#Region "IsBusy Property"

  Private _IsBusy As Boolean
  Public Property IsBusy As Boolean
    Get
      Return _IsBusy
    End Get
    Set(value As Boolean)
      If _IsBusy.Equals(value) = False Then
        _IsBusy = value
        NotifyPropertyChanged("IsBusy")
      End If
    End Set
  End Property

#End Region

#End Region

#Region "Methods..."

  Sub ClearReport()
    ' Removes the generated columns as well as the rows, because each run builds the columns from
    ' the chosen format.
    ReportsGridView.Columns.Clear()
    CopyrightReportItems = Nothing
  End Sub

  Private Sub CopyrightReportWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
    ' Uses the current thread culture for binding formats, so grid dates and numbers match the
    ' culture the CSV export uses.
    Me.Language = Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)
    HelperWpf.RemoveWindowControlBoxes(Me)

    AvailableCopyrightReports = ReadReports()

    ' When the list is empty, a message is shown and no format is selected, so Run stays disabled.
    If AvailableCopyrightReports?.Any = False Then
      MessageBox.Show("There are no available Copyright Reports to be run.", ___BRGeneral.GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
      Return
    End If

    CopyrightReport = AvailableCopyrightReports.FirstOrDefault
  End Sub

  Private Function ReadReports() As List(Of CopyrightReportFormat)
    ' The read is synchronous on the UI thread; IsBusy is set only for the length of the call.
    IsBusy = True
    ReadReports = PlayHistoryShared.ReadAvailableCopyrightReportFormats(Me.MyriadDatabase)
    IsBusy = False
  End Function

  Private Sub _CopyrightReport_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _CopyrightReport.PropertyChanged
  End Sub

#End Region

End Class

End Namespace
