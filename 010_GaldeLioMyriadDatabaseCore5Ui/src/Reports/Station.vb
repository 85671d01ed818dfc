' Opens a station information report for a database in a ReportWindow. The report object is filled
' from the database, and the grid columns are set to read each row's StationInfo fields and
' summary captions. The window is then parented and centered like the scheduling reports, and
' shown either modally or modeless.
Imports System.Windows
Imports GaldeLio.MyriadDatabaseCore5.Reports
Imports GaldeLio.MyriadDatabaseCore5.Ui.Reports
Imports Xceed.Wpf.DataGrid

Namespace Reports
    Public Class Station

#Region "StationInformation"

        ''' <summary>
        ''' Returns Nothing without a window when no database is given. database.DatabaseDescription
        ''' must be set, because its Description is read for the title.
        ''' </summary>
        Public Shared Function RunStationInformationReport(parentElement As FrameworkElement, database As MyriadDatabaseBase, showAsDialog As Boolean) As ReportWindow
            If database Is Nothing Then Return Nothing

            ' The global-qualified name selects the report class from the non-UI Reports namespace
            ' rather than this Ui Reports.Station class.
            Dim stationInformationResult As New Global.GaldeLio.MyriadDatabaseCore5.Reports.Station.StationInformationReport With {
                .MyriadDatabase = database
            }
            stationInformationResult.TitlePrefix = String.Format("Station Information Report for: {0}", database.DatabaseDescription.Description)

            Dim stationInformationWindow As New ReportWindow(stationInformationResult)
            With stationInformationWindow
                .IsPrintable = False

                'Set up grid columns for reports etc
                .ResultsGrid.Columns.Clear()
                ' Dotted field names read sub-properties of each row's StationInfo, while
                ' EnabledCaption, Information and FeaturesInformation are read from the row
                ' itself.
                .ResultsGrid.Columns.Add(New Column() With {
                     .Title = "Id",
                     .FieldName = "StationInfo.StationId",
                     .Width = New ColumnWidth(60)
                 })
                .ResultsGrid.Columns.Add(New Column() With {
                     .Title = "Station Name",
                     .FieldName = "StationInfo.StationName",
                     .Width = New ColumnWidth(1, ColumnWidthUnitType.Star)
                 })
                .ResultsGrid.Columns.Add(New Column() With {
                     .Title = "Enabled",
                     .FieldName = "EnabledCaption",
                     .Width = New ColumnWidth(70)
                 })
                .ResultsGrid.Columns.Add(New Column() With {
                     .Title = "Type",
                     .FieldName = "StationInfo.StationType",
                     .Width = New ColumnWidth(80)
                 })
                .ResultsGrid.Columns.Add(New Column() With {
                     .Title = "Info",
                     .FieldName = "Information",
                     .Width = New ColumnWidth(1, ColumnWidthUnitType.Star)
                 })
                ' Features takes 4 of the 6 star shares. With 210 fixed pixels (60+70+80) in an
                ' 810-pixel grid, 600 remain: Station Name and Info get 100 each and Features gets
                ' 400.
                .ResultsGrid.Columns.Add(New Column() With {
                     .Title = "Enabled Features",
                     .FieldName = "FeaturesInformation",
                     .Width = New ColumnWidth(4, ColumnWidthUnitType.Star),
                     .CellVerticalContentAlignment = VerticalAlignment.Top
                 })

                ' Resolves the owner from a Window or from the window containing a control; with
                ' no owner the report stands alone.
                Dim ownerWindow As Window = TryCast(parentElement, Window)
                If ownerWindow Is Nothing AndAlso parentElement IsNot Nothing Then
                    ownerWindow = Window.GetWindow(parentElement)
                End If
                If ownerWindow IsNot Nothing Then
                    .Owner = ownerWindow
                End If
                HelperWpf.CenterOverElement(stationInformationWindow, parentElement)

                ' In dialog mode this call returns only after the report closes.
                If showAsDialog Then
                    .ShowDialog()
                Else
                    .Show()
                End If
            End With
            Return stationInformationWindow
        End Function

#End Region

    End Class
End Namespace
