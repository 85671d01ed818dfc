' Opens scheduled-log reports in WPF windows, one shared function per report type. Each function
' returns Nothing for a missing log; otherwise it builds a report object, gives it the log, a UTC
' date range and a title prefix, and only then wraps it in a ReportWindow. The comment inside each
' function says that constructing the window generates the report, so every report property must
' be set before that line. After construction, each function adjusts the window's grid and
' printing flags, attaches an owner window found from the parent element, centres the window over
' that element and shows it either modally or modelessly.
Imports System.Windows
Imports GaldeLio.Common5
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadDatabaseCore5.Reports

Namespace Reports

    ''' <summary>
    ''' Holds only shared functions and keeps no state, so each call builds its own report and
    ''' window independently.
    ''' </summary>
    Public Class ScheduledLog

        ''' <summary>
        ''' Warnings report: it needs no database reference, only the log and the range, and it uses
        ''' the window's own columns under a renamed first caption.
        ''' </summary>
        Public Shared Function RunScheduleWarningsReport(parentElement As FrameworkElement, scheduledLog As ILog, startDateTimeUtc As DateTime, endDateTimeUtc As DateTime, showAsDialog As Boolean) As ReportWindow

            ' A missing log yields Nothing rather than an empty window, so callers must check the
            ' result before using it.
            If scheduledLog Is Nothing Then
                Return Nothing
            End If

            Dim report As New MyriadDatabaseCore5.Reports.ScheduledLog.ScheduleWarningsReport
            report.Log = scheduledLog
            report.StartDateUtc = startDateTimeUtc
            report.EndDateUtc = endDateTimeUtc

            ' With a StationName of North the prefix becomes "'North' -", giving the title
            ' "Schedule Warnings Report: 'North' -". Without StationInfo the title ends right
            ' after the colon and space.
            Dim stationName As String = ""
            If scheduledLog.StationInfo IsNot Nothing Then
                stationName = String.Format("'{0}' -", scheduledLog.StationInfo.StationName)
            End If
            report.TitlePrefix = String.Format("Schedule Warnings Report: {0}", stationName)

            'this will instantiate the window and call report.GenerateReport...
            Dim reportWindow As New ReportWindow(report)
            With reportWindow
                .FirstColumnCaption = "Scheduled Hour"
                .IsPrintable = True

                ' The parent may itself be a Window; otherwise Window.GetWindow walks up to the
                ' window hosting it. If the parent is Nothing or not inside any window, no owner
                ' is set and the report stands alone.
                Dim win As Window = TryCast(parentElement, Window)
                If win Is Nothing AndAlso parentElement IsNot Nothing Then
                    win = Window.GetWindow(parentElement)
                End If
                If win IsNot Nothing Then
                    .Owner = win
                End If

                ' Centring happens before showing. ShowDialog blocks until the user closes the
                ' report, so in dialog mode the returned window is already closed; Show returns at
                ' once with the window still open.
                HelperWpf.CenterOverElement(reportWindow, parentElement)
                If showAsDialog Then
                    .ShowDialog()
                Else
                    .Show()
                End If
            End With

            Return reportWindow
        End Function

        ''' <summary>
        ''' Discrepancy report: unlike the other three, it takes the database as a
        ''' MyriadDatabaseBase argument instead of a MyriadDatabase or one read from the log.
        ''' </summary>
        Public Shared Function RunScheduledLogDiscrepancyReport(parentElement As FrameworkElement, database As MyriadDatabaseBase, scheduledLog As ILog, startDateTimeUtc As DateTime, endDateTimeUtc As DateTime, showAsDialog As Boolean) As ReportWindow
            If scheduledLog Is Nothing Then
                Return Nothing
            End If

            Dim report As New MyriadDatabaseCore5.Reports.ScheduledLog.ScheduledLogDiscrepancyReport
            report.MyriadDatabase = database
            report.Log = scheduledLog
            report.StartDateUtc = startDateTimeUtc
            report.EndDateUtc = endDateTimeUtc

            Dim stationName As String = ""
            If scheduledLog.StationInfo IsNot Nothing Then
                stationName = String.Format("'{0}' -", scheduledLog.StationInfo.StationName)
            End If
            report.TitlePrefix = String.Format("Scheduled Log Discrepancy Report: {0}", stationName)

            'this will instantiate the window and call report.GenerateReport...
            Dim reportWindow As New ReportWindow(report)
            With reportWindow
                ' Printing is turned off for this report while its columns are custom-built below.
                .IsPrintable = False

                ' The window's default columns are removed and replaced by eight columns. Each
                ' FieldName must match a property on the report's rows, or that column shows
                ' nothing.
                .ResultsGrid.Columns.Clear()
                .ResultsGrid.Columns.Add(New Xceed.Wpf.DataGrid.Column() With
                                         {
                                             .Title = "Scheduled Hour",
                                             .FieldName = "ScheduledHour",
                                             .Width = New Xceed.Wpf.DataGrid.ColumnWidth(180),
                                             .CellVerticalContentAlignment = VerticalAlignment.Top
                                         })
                .ResultsGrid.Columns.Add(New Xceed.Wpf.DataGrid.Column() With
                                         {
                                             .Title = "MediaId",
                                             .FieldName = "MediaId",
                                             .Width = New Xceed.Wpf.DataGrid.ColumnWidth(80)
                                         })
                ' Star widths share what the fixed 180 and 80 pixel columns leave over in the
                ' ratio 3:3:2:2:2:2. Title and Artist therefore each get 3/14 of the remainder,
                ' and each 2-weight column gets 2/14.
                .ResultsGrid.Columns.Add(New Xceed.Wpf.DataGrid.Column() With
                                         {
                                             .Title = "Title",
                                             .FieldName = "Title",
                                             .Width = New Xceed.Wpf.DataGrid.ColumnWidth(3, Xceed.Wpf.DataGrid.ColumnWidthUnitType.Star)
                                         })
                .ResultsGrid.Columns.Add(New Xceed.Wpf.DataGrid.Column() With
                                         {
                                             .Title = "Artist",
                                             .FieldName = "Artist",
                                             .Width = New Xceed.Wpf.DataGrid.ColumnWidth(3, Xceed.Wpf.DataGrid.ColumnWidthUnitType.Star)
                                         })
                .ResultsGrid.Columns.Add(New Xceed.Wpf.DataGrid.Column() With
                                         {
                                             .Title = "Item Type",
                                             .FieldName = "ItemType",
                                             .Width = New Xceed.Wpf.DataGrid.ColumnWidth(2, Xceed.Wpf.DataGrid.ColumnWidthUnitType.Star)
                                         })
                .ResultsGrid.Columns.Add(New Xceed.Wpf.DataGrid.Column() With
                                         {
                                             .Title = "Category",
                                             .FieldName = "Category",
                                             .Width = New Xceed.Wpf.DataGrid.ColumnWidth(2, Xceed.Wpf.DataGrid.ColumnWidthUnitType.Star)
                                         })
                .ResultsGrid.Columns.Add(New Xceed.Wpf.DataGrid.Column() With
                                         {
                                             .Title = "Status",
                                             .FieldName = "Status",
                                             .Width = New Xceed.Wpf.DataGrid.ColumnWidth(2, Xceed.Wpf.DataGrid.ColumnWidthUnitType.Star)
                                         })
                .ResultsGrid.Columns.Add(New Xceed.Wpf.DataGrid.Column() With
                                         {
                                             .Title = "Location",
                                             .FieldName = "LocationName",
                                             .Width = New Xceed.Wpf.DataGrid.ColumnWidth(2, Xceed.Wpf.DataGrid.ColumnWidthUnitType.Star)
                                         })

                Dim win As Window = TryCast(parentElement, Window)
                If win Is Nothing AndAlso parentElement IsNot Nothing Then
                    win = Window.GetWindow(parentElement)
                End If
                If win IsNot Nothing Then
                    .Owner = win
                End If

                HelperWpf.CenterOverElement(reportWindow, parentElement)
                If showAsDialog Then
                    .ShowDialog()
                Else
                    .Show()
                End If
            End With

            Return reportWindow
        End Function

        ''' <summary>
        ''' Hour-information report: the database comes from the log itself. The log must therefore
        ''' be a MyriadLog, since CType on any other ILog throws InvalidCastException.
        ''' </summary>
        Public Shared Function RunScheduledHourInformationReport(parentElement As FrameworkElement, scheduledLog As ILog, startDateTimeUtc As DateTime, endDateTimeUtc As DateTime, showAsDialog As Boolean) As ReportWindow

            If scheduledLog Is Nothing Then
                Return Nothing
            End If

            Dim report As New MyriadDatabaseCore5.Reports.ScheduledLog.ScheduledHourInformationReport
            report.MyriadDatabase = CType(scheduledLog, MyriadLog).MyriadDatabase
            report.Log = scheduledLog
            report.StartDateUtc = startDateTimeUtc
            report.EndDateUtc = endDateTimeUtc

            Dim stationName As String = ""
            If scheduledLog.StationInfo IsNot Nothing Then
                stationName = String.Format("'{0}' -", scheduledLog.StationInfo.StationName)
            End If
            report.TitlePrefix = String.Format("Scheduled Log Hour Information Report: {0}", stationName)

            'this will instantiate the window and call report.GenerateReport...
            Dim reportWindow As New ReportWindow(report)
            With reportWindow
                ' Hour-grid mode with single-cell selection and cell-only navigation makes the
                ' grid act as a day-by-hour matrix, not a list of rows.
                .HourGridMode = True
                .IsPrintable = False
                .ResultsGrid.Columns.Clear()
                .ResultsGrid.SelectionMode = Controls.SelectionMode.Single
                .ResultsGrid.SelectionUnit = Xceed.Wpf.DataGrid.SelectionUnit.Cell
                .ResultsGrid.NavigationBehavior = Xceed.Wpf.DataGrid.NavigationBehavior.CellOnly

                ' FindResource searches the window's resources and then the application's. It
                ' throws if the key is missing, so both template keys must exist before this
                ' report can open.
                Dim estTemplate As Object = reportWindow.FindResource("LogHourInfoRowHeaderTemplate")

                ' The first column binds to each row's Header and draws it through the row-header
                ' template at a fixed 140 pixels.
                .ResultsGrid.Columns.Add(New Xceed.Wpf.DataGrid.Column With
                                         {
                                             .Title = "Scheduled Day",
                                             .FieldName = "Header",
                                             .Width = New Xceed.Wpf.DataGrid.ColumnWidth(140),
                                             .CellVerticalContentAlignment = VerticalAlignment.Center,
                                             .CellHorizontalContentAlignment = HorizontalAlignment.Stretch,
                                             .CellContentTemplate = CType(estTemplate, DataTemplate)
                                         })

                Dim hourTemplate As Object = reportWindow.FindResource("LogHourInfoTemplate")

                ' Adds 24 hour columns titled 00 to 23. Hour 7, for example, gets the title 07 and
                ' binds to HourStatus[7], an indexed path into each row. Equal star weights split
                ' the width left after the 140-pixel column evenly, and a MinWidth of 0 lets them
                ' shrink to fit.
                For hour As Integer = 0 To 23
                    .ResultsGrid.Columns.Add(New Xceed.Wpf.DataGrid.Column With
                                         {
                                             .Title = hour.ToString("00"),
                                             .FieldName = String.Format("HourStatus[{0}]", hour),
                                             .Width = New Xceed.Wpf.DataGrid.ColumnWidth(1, Xceed.Wpf.DataGrid.ColumnWidthUnitType.Star),
                                             .MinWidth = 0,
                                             .CellContentTemplate = CType(hourTemplate, DataTemplate)
                                         })

                Next

                Dim win As Window = TryCast(parentElement, Window)
                If win Is Nothing AndAlso parentElement IsNot Nothing Then
                    win = Window.GetWindow(parentElement)
                End If
                If win IsNot Nothing Then
                    .Owner = win
                End If

                HelperWpf.CenterOverElement(reportWindow, parentElement)
                If showAsDialog Then
                    .ShowDialog()
                Else
                    .Show()
                End If
            End With

            Return reportWindow

        End Function

        ''' <summary>
        ''' Hour-summary report: the caller supplies the database as a MyriadDatabase next to the
        ''' log, and the window keeps its default columns.
        ''' </summary>
        Public Shared Function RunScheduleLogHourSummaryReport(parentElement As FrameworkElement, scheduledLog As ILog, myriadDatabase As MyriadDatabase, startDateTimeUtc As DateTime, endDateTimeUtc As DateTime, showAsDialog As Boolean) As ReportWindow

            If scheduledLog Is Nothing Then
                Return Nothing
            End If

            Dim report As New MyriadDatabaseCore5.Reports.ScheduledLog.ScheduledHourSummaryReport
            report.Log = scheduledLog
            report.MyriadDatabase = myriadDatabase
            report.StartDateUtc = startDateTimeUtc
            report.EndDateUtc = endDateTimeUtc

            Dim stationName As String = ""
            If scheduledLog.StationInfo IsNot Nothing Then
                stationName = String.Format("'{0}' -", scheduledLog.StationInfo.StationName)
            End If
            report.TitlePrefix = String.Format("Schedule Hour Summary Report: {0}", stationName)

            'this will instantiate the window and call report.GenerateReport...
            Dim reportWindow As New ReportWindow(report)
            With reportWindow
                ' Both default column captions are renamed for a two-column description and value
                ' layout, and printing stays on.
                .FirstColumnCaption = "Description"
                .SecondColumnCaption = "Value"
                .IsPrintable = True
                Dim win As Window = TryCast(parentElement, Window)
                If win Is Nothing AndAlso parentElement IsNot Nothing Then
                    win = Window.GetWindow(parentElement)
                End If
                If win IsNot Nothing Then
                    .Owner = win
                End If

                HelperWpf.CenterOverElement(reportWindow, parentElement)
                If showAsDialog Then
                    .ShowDialog()
                Else
                    .Show()
                End If
            End With

            Return reportWindow

        End Function

    End Class

End Namespace
