' Hosts a schedule log control in its own window. The constructor gives the control its station
' info, task visibility and mode, asks the app callback to set up the tile, and sets initial dates
' only when both are supplied. Closing is refused while the control is busy. Otherwise the tile is
' stopped and the callback tears it down. Mode changes are likewise ignored while busy, and a
' finished process restores a minimized window.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.MyriadCore5.Scheduling
Imports GaldeLio.MyriadCore5.Structures
Imports GaldeLio.MyriadDatabaseCore5.NotifyPropClass

Namespace Scheduling
Public Class ScheduleLogWindow
    Inherits Window
    Implements INotifyPropertyChanged
    Public Shadows Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Private _WindowWatcher As WindowWatcher = New WindowWatcher(Me)

    Public Sub New(database As MyriadDatabase, stationId As Integer, mode As ScheduleLogViewModeEnum, displayShowScheduledLogOption As Boolean, startDateUtc As DateTime?, endDateUtc As DateTime?, appCallback As IAppCallback)
        InitializeComponent()

        With ScheduleLogControl
            .StationInfoViewModel = database.GetStationInfoViewModel(stationId)
            .Params.ShowScheduledLogTask.IsVisible = displayShowScheduledLogOption
            .ScheduleMode = mode

            ' Runs after the station info, task visibility and mode have been assigned, so the
            ' tile is set up on a control that already has them.
            appCallback.SetupViewTile(ScheduleLogControl, database, stationId)

            ' Both dates are needed: if only one is supplied, neither is applied and the control
            ' keeps its own defaults.
            If startDateUtc.HasValue AndAlso endDateUtc.HasValue Then
                .SetInitialDates(startDateUtc.Value, endDateUtc.Value)
            End If
        End With
    End Sub

    Private Sub ScheduleLogWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Sets the WPF language to the current thread culture so bound dates and numbers are
        ' formatted for the user's culture rather than the default en-US.
        Me.Language = System.Windows.Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)
        DisableMaximizeButton(Me)
    End Sub

    Private Sub ScheduleLogWindow_Closing(sender As Object, e As ComponentModel.CancelEventArgs) Handles Me.Closing
        'When closing, make sure, nothing is running inside.
        'The user should stop any processes before closing, so the handles can be cleaned up.


        If ScheduleLogControl.IsBusy Then
            MessageBox.Show("You cannot close this window until the current task has finished", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
            ' Cancelling the Closing event keeps the window open, so the user must wait for the
            ' task and close again.
            e.Cancel = True
        Else
            ' The tile is stopped before teardown. If AppCallback is Nothing, the teardown step is
            ' skipped.
            ScheduleLogControl.StopTile(True)
            ScheduleLogControl.AppCallback?.TeardownViewTile(ScheduleLogControl)
        End If
    End Sub

    Public Sub SetMode(mode As ScheduleLogViewModeEnum)
        ' A mode change requested while busy is dropped silently, not queued.
        If Not ScheduleLogControl.IsBusy Then
            ScheduleLogControl.ScheduleMode = mode
        End If
    End Sub

    Private Sub ScheduleLogControl_ProcessFinished(sender As Object, e As EventArgs) Handles ScheduleLogControl.ProcessFinished
        ' Restoring the window is best effort: any exception from changing the state is swallowed.
        Try
            If Me.WindowState = WindowState.Minimized Then
                Me.WindowState = WindowState.Normal
            End If
        Catch ex As Exception
        End Try
    End Sub
End Class
End Namespace
