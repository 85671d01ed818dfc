Imports System.Data.SqlClient
Imports System.Reflection
Imports GaldeLio.Common5

''' <summary>
''' Edits the settings of a station, read afresh: one tab per settings group, with a check box for
''' each yes/no setting and a text box for each number, time or text. OK writes them all and
''' closes with True; a failed write is shown and the window stays.
''' </summary>
Public Class StationSettingsWindow

    Private ReadOnly _Database As MyriadDatabase
    Private ReadOnly _Settings As StationSettings

    Public Sub New(database As MyriadDatabase, stationId As Integer)
        InitializeComponent()
        _Database = database
        _Settings = New StationSettings(database, stationId)
        ' The settings are read from the station's FamilySettingsStationId when the station is
        ' known; otherwise the given station's own id is used, while _Settings keeps the given id.
        Dim settingsStationId As Integer = stationId
        Dim station As StationInfo = Nothing
        If database.Stations.TryGetValue(stationId, station) Then settingsStationId = station.FamilySettingsStationId
        ' The connection is opened only for this read and is disposed before any editor is built.
        Using connection As SqlConnection = database.GetNewDbConnection(False)
            _Settings.ReadSettings(connection, settingsStationId, False)
        End Using
        ' A group is a readable public instance property whose type is a class, other than String,
        ' that is nested in StationSettings; sorting by name sets the tab order.
        For Each group In GetType(StationSettings).GetProperties(BindingFlags.Public Or BindingFlags.Instance).
                Where(Function(p) p.CanRead AndAlso p.GetIndexParameters.Length = 0 AndAlso p.PropertyType.IsClass AndAlso p.PropertyType IsNot GetType(String) AndAlso p.PropertyType.DeclaringType Is GetType(StationSettings)).
                OrderBy(Function(p) p.Name)
            Dim groupSettings = group.GetValue(_Settings)
            ' A group whose value is Nothing gets no tab.
            If groupSettings Is Nothing Then Continue For
            Dim editors = GroupEditors(groupSettings)
            ' A group without any editable simple setting is left out, so no tab is empty.
            If editors.Children.Count > 0 Then
                GroupsTabControl.Items.Add(New TabItem With {.Header = group.Name, .Content = New ScrollViewer With {.Content = editors, .VerticalScrollBarVisibility = ScrollBarVisibility.Auto}})
            End If
        Next
    End Sub

    ''' <summary>An editor for each simple setting of a group, bound to it.</summary>
    Private Shared Function GroupEditors(groupSettings As Object) As StackPanel
        ' The group object is the DataContext, so each binding below resolves its path, the
        ' property name, against that group.
        Dim panel As New StackPanel With {.Margin = New Thickness(8), .DataContext = groupSettings}
        For Each setting In groupSettings.GetType.GetProperties(BindingFlags.Public Or BindingFlags.Instance).
                Where(Function(p) p.CanRead AndAlso p.CanWrite AndAlso p.GetIndexParameters.Length = 0).OrderBy(Function(p) p.Name)
            ' Nullable types are unwrapped, so a Boolean? gets a check box and an Integer? gets a
            ' text box.
            Dim type As Type = If(Nullable.GetUnderlyingType(setting.PropertyType), setting.PropertyType)
            If type Is GetType(Boolean) Then
                Dim box As New CheckBox With {.Content = setting.Name, .Margin = New Thickness(0, 3, 0, 3)}
                box.SetBinding(CheckBox.IsCheckedProperty, New Binding(setting.Name))
                panel.Children.Add(box)
            ElseIf type Is GetType(String) OrElse type Is GetType(TimeSpan) OrElse type.IsPrimitive OrElse type Is GetType(Decimal) Then
                Dim row As New DockPanel With {.Margin = New Thickness(0, 3, 0, 3)}
                Dim caption As New TextBlock With {.Text = setting.Name & ":", .Width = 240, .VerticalAlignment = VerticalAlignment.Center}
                DockPanel.SetDock(caption, Dock.Left)
                row.Children.Add(caption)
                Dim box As New TextBox
                ' Text that cannot be converted, or that the setter rejects by throwing, shows as
                ' a validation error, and the setting keeps its old value.
                box.SetBinding(TextBox.TextProperty, New Binding(setting.Name) With {.ValidatesOnExceptions = True})
                row.Children.Add(box)
                panel.Children.Add(row)
            End If
        Next
        Return panel
    End Function

    Private Async Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        ' The button is disabled so a second click cannot start another write while the first is
        ' awaited; Finally enables it again after success, failure or an exception.
        OkButton.IsEnabled = False
        Try
            Dim result = Await DbCoreShared.WriteStationSettingsAsync(_Settings, _Database)
            If Not result.Result Then
                MessageBox.Show(Me, $"The station settings could not be saved: {result.FailOrExceptionMessage}", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                ' Returning without setting DialogResult keeps the window open after the message
                ' is closed.
                Return
            End If
            ' Setting DialogResult closes a window shown with ShowDialog, and ShowDialog returns
            ' True.
            DialogResult = True
        Finally
            OkButton.IsEnabled = True
        End Try
    End Sub

End Class
