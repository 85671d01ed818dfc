' Manages two editable lists for binding: connections to hardware servers and assignments of lines
' to those devices. Both are ObservableCollections created empty in the constructor and exposed
' through properties with private setters. Device entries are added, edited or removed through
' button and double-click handlers. Each add or edit opens a modal HardwareServerDeviceWindow and
' writes values back only when it returns True. Line assignments are edited and removed through
' Prism DelegateCommands whose enabled state is refreshed on every selection change. A
' DataTemplateSelector at the end picks each assignment's template by a resource key built from
' its type.
Imports GaldeLio.Common5
Imports GaldeLio.MyriadPlayoutCore5.Hardware.HardwareManagerBase
Imports Prism.Commands
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.ComponentModel

Namespace Hardware

Partial Public Class HardwareSettingsWindow
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Lets bindings re-read DeviceConnections or LineAssignments after a private setter swaps in a
    ''' new collection.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

#Region "Variables"
    ''' <summary>
    ''' Declared As Object, so the UserClickedOk and UserClickedCancel calls below are bound late,
    ''' at run time.
    ''' </summary>
    Private ReadOnly _WindowWatcher As Object = New Metrics.WindowWatcher(Me)
#End Region

#Region "Prism Properties"
    Private _DeviceConnections As ObservableCollection(Of DeviceConnection)
    Public Property DeviceConnections() As ObservableCollection(Of DeviceConnection)
        Get
            Return _DeviceConnections
        End Get
        Private Set(ByVal value As ObservableCollection(Of DeviceConnection))
            ' Replaces the collection and notifies only while the field is still Nothing or the
            ' new value is not Equal to it, so the constructor's first assignment always notifies.
            If _DeviceConnections Is Nothing OrElse Not _DeviceConnections.Equals(value) Then
                _DeviceConnections = value
                NotifyPropertyChanged("DeviceConnections")
            End If
        End Set
    End Property


    Private _LineAssignments As ObservableCollection(Of LineAssignment)
    Public Property LineAssignments() As ObservableCollection(Of LineAssignment)
        Get
            Return _LineAssignments
        End Get
        Private Set(ByVal value As ObservableCollection(Of LineAssignment))
            If _LineAssignments Is Nothing OrElse Not _LineAssignments.Equals(value) Then
                _LineAssignments = value
                NotifyPropertyChanged("LineAssignments")
            End If
        End Set
    End Property
#End Region

    Private Sub OkButton_Click(sender As Object, e As Windows.RoutedEventArgs) Handles OkButton.Click
        _WindowWatcher.UserClickedOk()
        ' Setting DialogResult to True closes the window and makes its ShowDialog call return
        ' True.
        DialogResult = True
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As Windows.RoutedEventArgs) Handles CancelButton.Click
        ' This handler only reports the click and sets no DialogResult itself.
        _WindowWatcher.UserClickedCancel()
    End Sub


    Public Sub New()
        InitializeComponent()
        DeviceConnections = New ObservableCollection(Of DeviceConnection)
        LineAssignments = New ObservableCollection(Of LineAssignment)
    End Sub

    Private Sub HardwareSettingsWindow_Loaded(sender As Object, e As Windows.RoutedEventArgs) Handles Me.Loaded
        ' The sort is applied to the list view's items view by the nested path
        ' Address.LineReference, so assignments show in ascending line order whatever order they
        ' were added in.
        LineAssignmentsListView.Items.SortDescriptions.Add(New System.ComponentModel.SortDescription("Address.LineReference", System.ComponentModel.ListSortDirection.Ascending))
        RemoveWindowControlBoxes(Me)
    End Sub

    Private Sub EditSelectedDevice()
        ' Works on the result of GetCopy, so cancelling the dialog leaves the stored connection
        ' unchanged. Both callers check SelectedIndex >= 0 first, because -1 would fail here.
        Dim connectionBeingEdited As DeviceConnection = _DeviceConnections(ListDevices.SelectedIndex).GetCopy
        Dim editDeviceWindow As New HardwareServerDeviceWindow
        editDeviceWindow.Owner = Me
        editDeviceWindow.ServerAddress = connectionBeingEdited.ServerAddress
        editDeviceWindow.ServerPort = connectionBeingEdited.ServerPort
        ' Server address and port are set before UpdateDevicesList, and description and device
        ' reference only after it.
        editDeviceWindow.UpdateDevicesList()

        editDeviceWindow.Description = connectionBeingEdited.Description
        editDeviceWindow.DeviceReference = connectionBeingEdited.DeviceReference
        If editDeviceWindow.ShowDialog Then
            connectionBeingEdited.ServerAddress = editDeviceWindow.ServerAddress
            connectionBeingEdited.ServerPort = editDeviceWindow.ServerPort
            connectionBeingEdited.Description = editDeviceWindow.Description
            connectionBeingEdited.DeviceReference = editDeviceWindow.DeviceReference
            connectionBeingEdited.DeviceConfiguration = editDeviceWindow.GetSelectedDeviceConfiguration
            ' Assigning by index replaces the item in the ObservableCollection, so the bound list
            ' refreshes. SelectedIndex is read again after the modal dialog closes.
            _DeviceConnections(ListDevices.SelectedIndex) = connectionBeingEdited
        End If
        editDeviceWindow.Close()
        editDeviceWindow = Nothing
    End Sub

    Public Sub AddDevice()
        ' A new connection defaults to localhost, port 12542 and device reference 0. The reference
        ' is not passed to the dialog, which gets ResetDeviceName instead.
        Dim connectionBeingAdded As New DeviceConnection With {
            .ServerAddress = "localhost",
            .ServerPort = 12542,
            .DeviceReference = 0,
            .Description = "Hardware Device on Localhost"}
        Dim addDeviceWindow As New HardwareServerDeviceWindow
        addDeviceWindow.Owner = Me
        addDeviceWindow.ServerAddress = connectionBeingAdded.ServerAddress
        addDeviceWindow.ServerPort = connectionBeingAdded.ServerPort
        addDeviceWindow.Description = connectionBeingAdded.Description
        addDeviceWindow.ResetDeviceName()
        If addDeviceWindow.ShowDialog Then
            connectionBeingAdded.ServerAddress = addDeviceWindow.ServerAddress
            connectionBeingAdded.ServerPort = addDeviceWindow.ServerPort
            connectionBeingAdded.Description = addDeviceWindow.Description
            connectionBeingAdded.DeviceReference = addDeviceWindow.DeviceReference
            connectionBeingAdded.DeviceConfiguration = addDeviceWindow.GetSelectedDeviceConfiguration
            DeviceConnections.Add(connectionBeingAdded)

            ' New connections can only be used for line assignments after this window is closed
            ' with OK.
            MessageBox.Show("You will need to click OK to close this Hardware Settings Window (to save this new connection) before you can add any Lines that use it", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
        End If
        addDeviceWindow.Close()
        addDeviceWindow = Nothing
    End Sub

    Public Sub RemoveSelectedDevice()
        ' With no selection, SelectedIndex is -1 and nothing is removed. Line assignments are not
        ' examined when a device is removed.
        If ListDevices.SelectedIndex >= 0 Then
            _DeviceConnections.RemoveAt(ListDevices.SelectedIndex)
        End If
    End Sub


    Private Sub ListDevices_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles ListDevices.MouseDoubleClick
        If ListDevices.SelectedIndex >= 0 Then EditSelectedDevice()
    End Sub

    Private Sub EditDeviceButton_Click(sender As Object, e As Windows.RoutedEventArgs) Handles editDeviceButton.Click
        If ListDevices.SelectedIndex >= 0 Then EditSelectedDevice()
    End Sub

    Private Sub AddDeviceButton_Click(sender As Object, e As Windows.RoutedEventArgs) Handles addDeviceButton.Click
        AddDevice()
    End Sub

    Private Sub RemoveDeviceButton_Click(sender As Object, e As Windows.RoutedEventArgs) Handles removeDeviceButton.Click
        RemoveSelectedDevice()
    End Sub

    ''' <summary>
    ''' Both line assignment commands use CanEditLineAssignment, so each is enabled only when its
    ''' LineAssignment parameter is not Nothing.
    ''' </summary>
    Public Property EditLineAssignmentCommand() As DelegateCommand(Of LineAssignment) = New DelegateCommand(Of LineAssignment)(AddressOf EditLineAssignment, AddressOf CanEditLineAssignment)

    Private Function CanEditLineAssignment(lineAssignment As LineAssignment) As Boolean
        If lineAssignment Is Nothing Then Return False
        Return True
    End Function

    Private Sub EditLineAssignment(lineAssignment As LineAssignment)
        If lineAssignment Is Nothing Then Return
        ' The index is found by equality. If the item is not in the collection (-1), no dialog is
        ' shown.
        Dim lineAssignmentIndex As Integer = _LineAssignments.IndexOf(lineAssignment)
        If lineAssignmentIndex >= 0 Then
            ' The dialog edits a copy from HardwareManager, so a cancelled edit leaves the listed
            ' assignment as it was.
            Dim lineAssignmentBeingEdited As LineAssignment = HardwareManager.GetCopyOfLineAssignment(lineAssignment)
            Dim editLineAssignmentWindow As New HWLineAssignmentWindow
            editLineAssignmentWindow.Owner = Me
            ' The dialog gets this window's own DeviceConnections collection rather than a copy.
            editLineAssignmentWindow.DeviceConnections = DeviceConnections
            editLineAssignmentWindow.LineAssignment = lineAssignmentBeingEdited

            If editLineAssignmentWindow.ShowDialog Then
                lineAssignmentBeingEdited = editLineAssignmentWindow.LineAssignment
                ' The dialog's LineAssignment is read back and stored at the original index. It
                ' may be a different object from the one passed in.
                _LineAssignments(lineAssignmentIndex) = lineAssignmentBeingEdited
            End If
            editLineAssignmentWindow.Close()
            editLineAssignmentWindow = Nothing
        End If
    End Sub

    Public Sub AddLineAssignment()
        ' The blank assignment is added to the list only if the dialog returns True.
        Dim lineAssignmentBeingAdded As New LineAssignment
        Dim addLineAssignmentWindow As New HWLineAssignmentWindow
        addLineAssignmentWindow.Owner = Me
        addLineAssignmentWindow.DeviceConnections = DeviceConnections
        addLineAssignmentWindow.LineAssignment = lineAssignmentBeingAdded

        If addLineAssignmentWindow.ShowDialog Then
            lineAssignmentBeingAdded = addLineAssignmentWindow.LineAssignment
            LineAssignments.Add(lineAssignmentBeingAdded)
        End If
        addLineAssignmentWindow.Close()
        addLineAssignmentWindow = Nothing
    End Sub

    Public Property RemoveLineAssignmentCommand() As DelegateCommand(Of LineAssignment) = New DelegateCommand(Of LineAssignment)(AddressOf RemoveLineAssignment, AddressOf CanEditLineAssignment)

    Public Sub RemoveLineAssignment(lineAssignment As LineAssignment)
        If lineAssignment IsNot Nothing Then
            ' Removal is by equality and does nothing if the item is not in the collection.
            _LineAssignments.Remove(lineAssignment)
        End If
    End Sub

    Private Sub AddAssignmentButton_Click(sender As Object, e As Windows.RoutedEventArgs) Handles AddAssignmentButton.Click
        AddLineAssignment()
    End Sub

    Private Sub LineAssignmentsListView_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles LineAssignmentsListView.MouseDoubleClick
        ' SelectedItem is Nothing when no row is selected, and EditLineAssignment then returns at
        ' once.
        EditLineAssignment(LineAssignmentsListView.SelectedItem)
    End Sub

    Private Sub LineAssignmentsListView_SelectionChanged(sender As Object, e As Windows.Controls.SelectionChangedEventArgs) Handles LineAssignmentsListView.SelectionChanged
        ' DelegateCommand does not requery on its own, so CanExecuteChanged is raised here to
        ' refresh the enabled state of controls bound to these commands.
        EditLineAssignmentCommand.RaiseCanExecuteChanged()
        RemoveLineAssignmentCommand.RaiseCanExecuteChanged()
    End Sub

End Class

''' <summary>
''' Picks a DataTemplate by resource key: the text of the assignment's AssignmentType followed by
''' "Template".
''' </summary>
Public Class HWLineAssignmentTypeSelector
    Inherits DataTemplateSelector

    Public Overrides Function SelectTemplate(item As Object, container As System.Windows.DependencyObject) As System.Windows.DataTemplate
        Dim lineAssignment = TryCast(item, LineAssignmentBase)
        ' Items that are not LineAssignmentBase get Nothing, and WPF then applies no selected
        ' template.
        If lineAssignment Is Nothing Then Return Nothing

        Dim element = TryCast(container, FrameworkElement)
        Dim key = lineAssignment.AssignmentType.ToString + "Template"
        ' FindResource throws when no resource matches the key, and a container that is not a
        ' FrameworkElement leaves element as Nothing. Both failures are caught and return Nothing.
        Try
            Return TryCast(element.FindResource(key), System.Windows.DataTemplate)
        Catch ex As Exception
            'This doesn't work right. This selector is only used when the DataTemplate is inside a DataTemplate...
            'To use, wrap the content in the window in a DataTemplate with TargetType ObjectDataProvider
            'This occurred because the buttons are w/ in that data template container (to make Enable/Disable events work)
            Return Nothing
        End Try
    End Function
End Class
End Namespace
