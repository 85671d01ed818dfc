' Opens scheduling reports in a ReportWindow. Each of the three shared functions builds a report
' object from the caller's database, scheduled log and filter, and sets its TitlePrefix. It then
' replaces the window's grid columns with ones matching that report's rows, and parents, centers
' and shows the window. The per-item reports use ItemTestedItemsReport in LogItem or MediaItem
' mode, while the per-hour rule-fail summary uses TopItemTestedItemsReport. No state is kept
' between calls: each call makes a new window, and a missing log returns Nothing without showing
' anything.
Imports System.Windows
Imports Xceed.Wpf.Toolkit.Core.Converters
Imports Xceed.Wpf.DataGrid
Imports GaldeLio.Common5.Logging
Imports GaldeLio.MyriadDatabaseCore5.Reports.SchedulingReports
Imports Xceed.Wpf.DataGrid.Converters
Imports GaldeLio.MyriadDatabaseCore5.Reports

Namespace Reports
    Public Class SchedulingReports

#Region "ItemTestedItemsReport"
        ''' <summary>
        ''' Reports the items considered and tested for one log item, one row per media item, rule
        ''' and pass. item must not be Nothing, because ToString is called on it to build the title.
        ''' </summary>
        Public Shared Function RunTestedLogItemsReport(parentElement As FrameworkElement, database As MyriadDatabaseBase, scheduledLog As ILog, item As LogItem, showAsDialog As Boolean) As ReportWindow
            ' Without a scheduled log no report or window is created, so callers must handle a
            ' Nothing result.
            If scheduledLog Is Nothing Then Return Nothing
            Dim itemsTestedResult As New ItemTestedItemsReport(ItemTestedItemsReport.ReportTypeEnum.LogItem) With {
                .MyriadDatabase = database,
                .Log = scheduledLog,
                .LogItem = item
            }
            Dim title As String = If(scheduledLog.StationInfo IsNot Nothing, String.Format("'{0}' -", scheduledLog.StationInfo.StationName), Nothing)
            itemsTestedResult.TitlePrefix = String.Format("Considered/Tested Items Report for: {0}", item.ToString())

            Dim itemsTestedResultsWindow As New ReportWindow(itemsTestedResult)
            With itemsTestedResultsWindow
                .IsPrintable = False

                'Set up grid columns for reports etc
                .ResultsGrid.Columns.Clear()
                ' Clearing first means only these columns show. Each FieldName names the property
                ' of a displayed row that the column reads. Fixed widths are in pixels; star
                ' widths split what is left in proportion. With 300 fixed pixels (80+180+40) in a
                ' 1000-pixel grid, 700 remain, giving Title 200, Artist 200 and Details 300.
                .ResultsGrid.Columns.Add(New Column() With {
                     .Title = "Media Id",
                     .FieldName = "MediaId",
                     .Width = New ColumnWidth(80D)
                 })
                .ResultsGrid.Columns.Add(New Column() With {
                     .Title = "Title",
                     .FieldName = "Title",
                     .Width = New ColumnWidth(2, ColumnWidthUnitType.Star)
                 })
                .ResultsGrid.Columns.Add(New Column() With {
                     .Title = "Artist",
                     .FieldName = "Artist",
                     .Width = New ColumnWidth(2, ColumnWidthUnitType.Star)
                 })
                ' Top alignment keeps these short values at the top of the row when a longer cell,
                ' such as Details, makes the row taller.
                .ResultsGrid.Columns.Add(New Column() With {
                     .Title = "Rule",
                     .FieldName = "RuleName",
                     .Width = New ColumnWidth(180),
                     .CellVerticalContentAlignment = VerticalAlignment.Top
                 })
                .ResultsGrid.Columns.Add(New Column() With {
                     .Title = "Pass",
                     .FieldName = "PassNumber",
                     .Width = New ColumnWidth(40),
                     .CellVerticalContentAlignment = VerticalAlignment.Top
                 })
                .ResultsGrid.Columns.Add(New Column() With {
                     .Title = "Details",
                     .FieldName = "Details",
                     .Width = New ColumnWidth(3, ColumnWidthUnitType.Star),
                     .CellVerticalContentAlignment = VerticalAlignment.Top
                 })

                ' parentElement may be a Window itself or a control inside one; for a control,
                ' GetWindow finds its containing window. A Nothing parent leaves the report
                ' unowned.
                Dim ownerWindow As Window = TryCast(parentElement, Window)
                If ownerWindow Is Nothing AndAlso parentElement IsNot Nothing Then
                    ownerWindow = Window.GetWindow(parentElement)
                End If
                If ownerWindow IsNot Nothing Then
                    ' An owned window stays above its owner and is closed when the owner closes.
                    .Owner = ownerWindow
                End If
                ' The window is positioned before it is shown, so it first appears already
                ' centered over the parent.
                HelperWpf.CenterOverElement(itemsTestedResultsWindow, parentElement)

                ' ShowDialog blocks until the report closes, so in dialog mode the window returned
                ' below is already closed; Show returns at once and leaves it open.
                If showAsDialog Then
                    .ShowDialog()
                Else
                    .Show()
                End If
            End With
            Return itemsTestedResultsWindow
        End Function

        ''' <summary>
        ''' Reports how one media item was considered across scheduled hours within a date range. It
        ''' uses the same window setup as the log-item report, but keys rows by scheduled hour
        ''' instead of media id.
        ''' </summary>
        Public Shared Function RunMediaItemTestedReport(parentElement As FrameworkElement, database As MyriadDatabaseBase, scheduledLog As ILog, item As MyriadMediaEngineCore5.MediaItem, startDateLocal As Date, endDateLocal As Date, showAsDialog As Boolean) As ReportWindow
            If scheduledLog Is Nothing Then Return Nothing
            ' ToUniversalTime treats Unspecified dates as local and leaves Utc dates unchanged.
            ' For example, 10:00 local at UTC+2 becomes 08:00 UTC.
            Dim itemsTestedResult As New ItemTestedItemsReport(ItemTestedItemsReport.ReportTypeEnum.MediaItem) With {
                .MyriadDatabase = database,
                .Log = scheduledLog,
                .MediaItem = item,
                .StartDateUtc = startDateLocal.ToUniversalTime(),
                .EndDateUtc = endDateLocal.ToUniversalTime()
            }
            Dim title As String = If(scheduledLog.StationInfo IsNot Nothing, String.Format("'{0}' in '{1}' -", item.ToString(), scheduledLog.StationInfo.StationName), Nothing)
            itemsTestedResult.TitlePrefix = String.Format("Considered/Tested Items Report for: {0}", item.ToString())

            Dim itemsTestedResultsWindow As New ReportWindow(itemsTestedResult)
            With itemsTestedResultsWindow
                .IsPrintable = False

                'Set up grid columns for reports etc
                .ResultsGrid.Columns.Clear()
                ' Because every row concerns the same media item, the first column shows the hour
                ' it was tested in instead of a media id.
                .ResultsGrid.Columns.Add(New Column() With {
                     .Title = "Scheduled Hour",
                     .FieldName = "ScheduledHour",
                     .Width = New ColumnWidth(180)
                 })
                .ResultsGrid.Columns.Add(New Column() With {
                     .Title = "Title",
                     .FieldName = "Title",
                     .Width = New ColumnWidth(2, ColumnWidthUnitType.Star)
                 })
                .ResultsGrid.Columns.Add(New Column() With {
                     .Title = "Artist",
                     .FieldName = "Artist",
                     .Width = New ColumnWidth(2, ColumnWidthUnitType.Star)
                 })
                .ResultsGrid.Columns.Add(New Column() With {
                     .Title = "Rule",
                     .FieldName = "RuleName",
                     .Width = New ColumnWidth(180),
                     .CellVerticalContentAlignment = VerticalAlignment.Top
                 })
                .ResultsGrid.Columns.Add(New Column() With {
                     .Title = "Pass",
                     .FieldName = "PassNumber",
                     .Width = New ColumnWidth(40),
                     .CellVerticalContentAlignment = VerticalAlignment.Top
                 })
                .ResultsGrid.Columns.Add(New Column() With {
                     .Title = "Details",
                     .FieldName = "Details",
                     .Width = New ColumnWidth(3, ColumnWidthUnitType.Star),
                     .CellVerticalContentAlignment = VerticalAlignment.Top
                 })

                Dim ownerWindow As Window = TryCast(parentElement, Window)
                If ownerWindow Is Nothing AndAlso parentElement IsNot Nothing Then
                    ownerWindow = Window.GetWindow(parentElement)
                End If
                If ownerWindow IsNot Nothing Then
                    .Owner = ownerWindow
                End If
                HelperWpf.CenterOverElement(itemsTestedResultsWindow, parentElement)

                If showAsDialog Then
                    .ShowDialog()
                Else
                    .Show()
                End If
            End With
            Return itemsTestedResultsWindow
        End Function

        ''' <summary>
        ''' Summarises rule rejections per scheduled hour for one item type over a date range.
        ''' </summary>
        Public Shared Function RunTopRuleFailsPerHourReport(parentElement As FrameworkElement, database As MyriadDatabaseBase, scheduledLog As ILog, itemType As MyriadMediaEngineCore5.MyriadItemTypes, startDateLocal As Date, endDateLocal As Date, showAsDialog As Boolean) As ReportWindow
            If scheduledLog Is Nothing Then Return Nothing
            Dim topItemsTestedResult As New TopItemTestedItemsReport() With {
                .MyriadDatabase = database,
                .Log = scheduledLog,
                .ItemType = itemType,
                .StartDateUtc = startDateLocal.ToUniversalTime(),
                .EndDateUtc = endDateLocal.ToUniversalTime()
            }
            ' The station name defaults to an empty string, so a log without StationInfo still
            ' gets a title, ending in "for " with nothing after it.
            Dim title As String = ""
            If scheduledLog.StationInfo IsNot Nothing Then
                title = String.Format("'{0}'", scheduledLog.StationInfo.StationName)
            End If
            ' itemType is formatted by its enum name, for example "Top <type name> rule fails per
            ' hour for '<station>'".
            topItemsTestedResult.TitlePrefix = String.Format("Top {0} rule fails per hour for {1}", itemType, title)

            Dim itemsTestedResultsWindow As New ReportWindow(topItemsTestedResult)
            With itemsTestedResultsWindow
                .IsPrintable = False

                'Set up grid columns for reports etc
                .ResultsGrid.Columns.Clear()
                ' All three widths are fixed (180+400+40 = 620 pixels), so no column stretches to
                ' fill a wider grid.
                .ResultsGrid.Columns.Add(New Column() With {
                     .Title = "Scheduled Hour",
                     .FieldName = "ScheduledHour",
                     .Width = New ColumnWidth(180)
                 })
                .ResultsGrid.Columns.Add(New Column() With {
                     .Title = "Rule",
                     .FieldName = "RuleName",
                     .Width = New ColumnWidth(400),
                     .CellVerticalContentAlignment = VerticalAlignment.Top
                 })
                ' RejectedCount holds the number of rejections for that rule in that hour.
                .ResultsGrid.Columns.Add(New Column() With {
                     .Title = "Count",
                     .FieldName = "RejectedCount",
                     .Width = New ColumnWidth(40),
                     .CellVerticalContentAlignment = VerticalAlignment.Top
                 })

                Dim ownerWindow As Window = TryCast(parentElement, Window)
                If ownerWindow Is Nothing AndAlso parentElement IsNot Nothing Then
                    ownerWindow = Window.GetWindow(parentElement)
                End If
                If ownerWindow IsNot Nothing Then
                    .Owner = ownerWindow
                End If
                HelperWpf.CenterOverElement(itemsTestedResultsWindow, parentElement)

                If showAsDialog Then
                    .ShowDialog()
                Else
                    .Show()
                End If
            End With
            Return itemsTestedResultsWindow
        End Function

#End Region

    End Class
End Namespace
