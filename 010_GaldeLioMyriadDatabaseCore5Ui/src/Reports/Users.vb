' Opens a window that lists directory users. It builds a UsersSummaryReport over the given
' DirectoryDatabase and wraps it in a ReportWindow. The window's grid columns are replaced with a
' fixed set bound to user fields. The window is then attached to the caller's window, centred over
' it and shown either modal or modeless. It returns Nothing when no database is given, otherwise
' the window.
Imports System.Windows
Imports GaldeLio.Directory5
Imports GaldeLio.MyriadDatabaseCore5.Reports
Imports Xceed.Wpf.DataGrid

Namespace Reports
Public Class Users
    ''' <summary>
    ''' When showAsDialog is True the call blocks until the window closes, so the returned window is
    ''' already closed.
    ''' </summary>
    Public Shared Function RunUsersSummaryReport(ByVal parentElement As FrameworkElement, dirDatabase As DirectoryDatabase, ByVal showAsDialog As Boolean) As ReportWindow
        If dirDatabase Is Nothing Then
            Return Nothing
        End If

        ' Fully qualified, because inside this namespace the short name Users would resolve to
        ' this class instead.
        Dim report As New Global.GaldeLio.MyriadDatabaseCore5.Reports.Users.UsersSummaryReport With {
                .DirectoryDatabase = dirDatabase
        }

        Dim reportWin As New ReportWindow(report)
        With reportWin
            .IsPrintable = False

            ' Clearing first leaves exactly these ten columns; each FieldName names the row field
            ' whose value the column shows.
            .ResultsGrid.Columns.Clear()
            .ResultsGrid.Columns.Add(New Column() With {.Title = "Login Name", .FieldName = "LoginName", .Width = 150, .CellVerticalContentAlignment = VerticalAlignment.Top})
            .ResultsGrid.Columns.Add(New Column() With {.Title = "Full Name", .FieldName = "FullName", .Width = 200, .CellVerticalContentAlignment = VerticalAlignment.Top})
            .ResultsGrid.Columns.Add(New Column() With {.Title = "Last Login", .FieldName = "LastLoginDate", .Width = 200, .CellVerticalContentAlignment = VerticalAlignment.Top})
            .ResultsGrid.Columns.Add(New Column() With {.Title = "Category", .FieldName = "CategoryDescription", .Width = 150, .CellVerticalContentAlignment = VerticalAlignment.Top})
            .ResultsGrid.Columns.Add(New Column() With {.Title = "Security Group", .FieldName = "SecurityGroupDescription", .Width = 150, .CellVerticalContentAlignment = VerticalAlignment.Top})
            .ResultsGrid.Columns.Add(New Column() With {.Title = "Media Start", .FieldName = "PersonalMediaStartId", .Width = New ColumnWidth(60, ColumnWidthUnitType.Pixel)})
            .ResultsGrid.Columns.Add(New Column() With {.Title = "Media End", .FieldName = "PersonalMediaEndId", .Width = New ColumnWidth(60, ColumnWidthUnitType.Pixel)})
            ' The two status columns each take 2 stars and so split the leftover width equally.
            .ResultsGrid.Columns.Add(New Column() With {.Title = "Local Login Status", .FieldName = "LocalLoginStatus", .Width = New ColumnWidth(2, ColumnWidthUnitType.Star)})
            .ResultsGrid.Columns.Add(New Column() With {.Title = "Remote Login Status", .FieldName = "RemoteLoginStatus", .Width = New ColumnWidth(2, ColumnWidthUnitType.Star)})
            .ResultsGrid.Columns.Add(New Column() With {.Title = "PIN (OTP)", .FieldName = "OTPStatus", .Width = 100, .CellVerticalContentAlignment = VerticalAlignment.Top})

            Dim parentWindow = TryCast(parentElement, Window)
            ' A non-window element is traced to the window that contains it; with no parent
            ' element the report has no owner.
            If parentWindow Is Nothing AndAlso parentElement IsNot Nothing Then parentWindow = Window.GetWindow(parentElement)
            If parentWindow IsNot Nothing Then .Owner = parentWindow

            HelperWpf.CenterOverElement(reportWin, parentElement)

            If showAsDialog Then
                .ShowDialog()
            Else
                .Show()
            End If
        End With

        Return reportWin
    End Function
End Class
End Namespace
