' Opens three database reports in a WPF results window, one shared function per report. Each
' function returns Nothing when its data source is Nothing. Otherwise it creates the report
' object, passes it its source and wraps it in a ReportWindow. It then replaces that window's grid
' columns with its own set, bound by field name to the report's row properties, attaches the
' window to the caller's window, centers it and shows it. The showAsDialog flag chooses a modal
' ShowDialog or a modeless Show, and the same window object is returned in both cases.
Imports System.Windows
Imports GaldeLio.Common5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.Reports
Imports Xceed.Wpf.DataGrid

Namespace Reports
    Public Class Database

#Region " Private Consts "
        Private Const REPORT_PAGE_FRAGMENTATION_PERCENTAGE As Double = 30
        Private Const REPORT_PAGE_COUNT As Integer = 200
#End Region

        Public Shared Function RunDatabaseFileStatsReport(ByVal parentElement As FrameworkElement, ByVal stationDatabase As MyriadDatabase, ByVal showAsDialog As Boolean) As ReportWindow
            ' A missing database yields Nothing and opens no window, so callers must check the
            ' result before using it.
            If stationDatabase Is Nothing Then
                Return Nothing
            End If

            ' The report type is written with its full namespace because a bare Database prefix
            ' inside this class, which is also named Database, would resolve to this class
            ' instead.
            Dim report As New GaldeLio.MyriadDatabaseCore5.Reports.Database.DatabaseFileStatsReport
            report.StationDatabase = stationDatabase

            Dim resultsWindow As New ReportWindow(report)
            With resultsWindow
                .IsPrintable = False
                ' The existing columns are cleared first so only the ones added below appear. Each
                ' FieldName has to match a property on the report's row objects for its cells to
                ' show data.
                .ResultsGrid.Columns.Clear()

                With .ResultsGrid.Columns
                    ' Star widths split the space left after the two 100-pixel columns by weight.
                    ' Table Name gets 2 of 7 parts, Index Name 4 and Recommendation 1, so with 700
                    ' spare pixels they are 200, 400 and 100 wide.
                    .Add(New Column() With {.Title = "Table Name", .FieldName = "TableName", .Width = New ColumnWidth(2, ColumnWidthUnitType.Star), .CellVerticalContentAlignment = VerticalAlignment.Top})
                    .Add(New Column() With {.Title = "Index Name", .FieldName = "IndexName", .Width = New ColumnWidth(4, ColumnWidthUnitType.Star), .CellVerticalContentAlignment = VerticalAlignment.Top})

                    .Add(New Column() With {.Title = "Fragmentation", .FieldName = "FragmentationPercentage", .Width = New ColumnWidth(100), .CellVerticalContentAlignment = VerticalAlignment.Top})
                    .Add(New Column() With {.Title = "# Data Pages", .FieldName = "PageCount", .Width = New ColumnWidth(100), .CellVerticalContentAlignment = VerticalAlignment.Top})
                    .Add(New Column() With {.Title = "Recommendation", .FieldName = "Recommendation", .Width = New ColumnWidth(1, ColumnWidthUnitType.Star), .CellVerticalContentAlignment = VerticalAlignment.Top})
                End With

                ' The owner is the parent itself when the parent is a Window, otherwise the window
                ' that hosts it. With no parent, or a parent not yet placed in a window, the
                ' report opens without an owner.
                Dim ownerWindow As Window = TryCast(parentElement, Window)
                If ownerWindow Is Nothing AndAlso parentElement IsNot Nothing Then
                    ownerWindow = Window.GetWindow(parentElement)
                End If
                If ownerWindow IsNot Nothing Then
                    .Owner = ownerWindow
                End If

                ' Placement is set before Show or ShowDialog, so the window first appears in its
                ' centered position.
                HelperWpf.CenterOverElement(resultsWindow, parentElement)

                ' ShowDialog blocks until the user closes the window, so in modal mode the
                ' returned window is already closed. Show returns at once with the window still
                ' open.
                If showAsDialog Then
                    .ShowDialog()
                Else
                    .Show()
                End If
            End With

            Return resultsWindow
        End Function

        Public Shared Function RunDatabaseFilesInformationReport(ByVal parentElement As FrameworkElement, connectionSettings As SqlConnectionSettings, ByVal showAsDialog As Boolean) As ReportWindow
            ' This is the same guard as the first report, applied here to the connection settings
            ' that this report reads from instead of a database object.
            If connectionSettings Is Nothing Then
                Return Nothing
            End If

            Dim report As New GaldeLio.MyriadDatabaseCore5.Reports.Database.DatabaseFilesInformationReport
            report.ConnectionSettings = connectionSettings

            Dim resultsWindow As New ReportWindow(report)
            With resultsWindow
                .IsPrintable = False
                .ResultsGrid.Columns.Clear()

                With .ResultsGrid.Columns
                    .Add(New Column() With {.Title = "Database Name", .FieldName = "DatabaseName", .Width = New ColumnWidth(300), .CellVerticalContentAlignment = VerticalAlignment.Top})
                    .Add(New Column() With {.Title = "File Type", .FieldName = "DatabaseFileTypeCaption", .Width = New ColumnWidth(120), .CellVerticalContentAlignment = VerticalAlignment.Top})
                    ' Size is right-aligned so the figures line up. All three columns have fixed
                    ' widths that total 520 pixels.
                    .Add(New Column() With {.Title = "Size", .FieldName = "SizeCaption", .Width = New ColumnWidth(100), .CellVerticalContentAlignment = VerticalAlignment.Top, .CellHorizontalContentAlignment = HorizontalAlignment.Right})
                End With

                Dim ownerWindow As Window = TryCast(parentElement, Window)
                If ownerWindow Is Nothing AndAlso parentElement IsNot Nothing Then
                    ownerWindow = Window.GetWindow(parentElement)
                End If
                If ownerWindow IsNot Nothing Then
                    .Owner = ownerWindow
                End If

                HelperWpf.CenterOverElement(resultsWindow, parentElement)

                If showAsDialog Then
                    .ShowDialog()
                Else
                    .Show()
                End If
            End With

            Return resultsWindow
        End Function


        Public Shared Function RunSoftwareVersionSummaryReport(ByVal parentElement As FrameworkElement, ByVal database As MyriadDatabaseBase, ByVal showAsDialog As Boolean) As ReportWindow
            If database Is Nothing Then
                Return Nothing
            End If

            Dim report As New GaldeLio.MyriadDatabaseCore5.Reports.Database.SoftwareVersionSummaryReport
            report.MyriadDatabase = database
            ' Unlike the other two reports, this one also gets a title and a notes line.
            ' DatabaseDescription is read without a check, so it must be set on the database or
            ' this line throws.
            report.TitlePrefix = String.Format("Software version summary report for: {0}", database.DatabaseDescription.Description)
            report.NotesText = "This report only shows software that has been run in the last 30 days. For more detailed information, see the Locations tab in Database Settings"

            Dim resultsWindow As New ReportWindow(report)
            With resultsWindow
                .IsPrintable = False
                .ResultsGrid.Columns.Clear()

                With .ResultsGrid.Columns
                    ' All four columns have fixed pixel widths totalling 580, so none of them
                    ' shares leftover space the way the star-width columns in the first report do.
                    .Add(New Column() With {.Title = "Location Name", .FieldName = "LocationName", .Width = New ColumnWidth(150, ColumnWidthUnitType.Pixel), .CellVerticalContentAlignment = VerticalAlignment.Top})
                    .Add(New Column() With {.Title = "Network Name", .FieldName = "NetworkName", .Width = New ColumnWidth(150, ColumnWidthUnitType.Pixel), .CellVerticalContentAlignment = VerticalAlignment.Top})
                    .Add(New Column() With {.Title = "Software", .FieldName = "SoftwareSummary", .Width = New ColumnWidth(200, ColumnWidthUnitType.Pixel), .CellVerticalContentAlignment = VerticalAlignment.Top})
                    .Add(New Column() With {.Title = "Version", .FieldName = "VersionSummary", .Width = New ColumnWidth(80, ColumnWidthUnitType.Pixel), .CellVerticalContentAlignment = VerticalAlignment.Top})
                End With

                Dim ownerWindow As Window = TryCast(parentElement, Window)
                If ownerWindow Is Nothing AndAlso parentElement IsNot Nothing Then
                    ownerWindow = Window.GetWindow(parentElement)
                End If
                If ownerWindow IsNot Nothing Then
                    .Owner = ownerWindow
                End If

                HelperWpf.CenterOverElement(resultsWindow, parentElement)

                If showAsDialog Then
                    .ShowDialog()
                Else
                    .Show()
                End If
            End With

            Return resultsWindow
        End Function

    End Class
End Namespace
