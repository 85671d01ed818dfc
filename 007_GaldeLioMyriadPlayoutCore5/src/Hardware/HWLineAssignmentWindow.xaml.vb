' Code-behind for a dialog that edits one hardware line assignment: the device, the line on that
' device and the kind of action bound to it. Choosing a device fills the line list from that
' device's configuration. Choosing a line writes its index into the assignment's address and
' narrows the assignment types to those the line's type supports. Changing the type replaces the
' assignment object and carries its XML settings over. OK closes the dialog only once the
' assignment reports itself valid.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports System.Collections.ObjectModel
Imports GaldeLio.MyriadDatabaseCore5.Notifications

Namespace Hardware
Public Class HWLineAssignmentWindow
  Implements INotifyPropertyChanged

  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

  Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
  End Sub

  ''' <summary>
  ''' Typed as Object, so its click-recording calls are bound at run time.
  ''' </summary>
  Private ReadOnly _WindowWatcher As Object = New GaldeLio.Common5.Metrics.WindowWatcher(Me)


  ''' <summary>
  ''' Holds every assignment type and is built once in the constructor; the line handler filters it
  ''' into ValidLineAssignments.
  ''' </summary>
  Private _AllLineAssignments As List(Of EnumComboItem)

  Private _ValidLineAssignments As List(Of EnumComboItem)

  Public Property ValidLineAssignments As List(Of EnumComboItem)
    Get
      Return _ValidLineAssignments
    End Get
    Set(value As List(Of EnumComboItem))
      ' When the current value is Nothing the new value is always taken, so the first set notifies
      ' even if value is Nothing.
      If _ValidLineAssignments Is Nothing OrElse Not _ValidLineAssignments.Equals(value) Then
        _ValidLineAssignments = value
        NotifyPropertyChanged("ValidLineAssignments")
      End If
    End Set
  End Property

  Private _DeviceConnections As ObservableCollection(Of HardwareManagerBase.DeviceConnection)

  Public Property DeviceConnections As ObservableCollection(Of HardwareManagerBase.DeviceConnection)
    Get
      Return _DeviceConnections
    End Get
    Set(value As ObservableCollection(Of HardwareManagerBase.DeviceConnection))
      If _DeviceConnections Is Nothing OrElse Not _DeviceConnections.Equals(value) Then
        _DeviceConnections = value
        NotifyPropertyChanged("DeviceConnections")
      End If
    End Set
  End Property

  Private _SettingLineAssignment As Boolean = False

  Private _LineAssignment As HardwareManagerBase.LineAssignment

  Public Property LineAssignment As HardwareManagerBase.LineAssignment
    Get
      Return _LineAssignment
    End Get
    Set(value As HardwareManagerBase.LineAssignment)
      If _LineAssignment Is Nothing OrElse Not _LineAssignment.Equals(value) Then
        ' While this is true, selection handlers fired by bindings on the notifications below
        ' leave the sub-type combo alone; this setter picks its first entry itself afterwards.
        _SettingLineAssignment = True
        _LineAssignment = value
        NotifyPropertyChanged("LineAssignment")
        NotifyPropertyChanged("LineAssignmentType")
        _SettingLineAssignment = False
        If AssignmentSubTypeComboBox.SelectedIndex < 0 And AssignmentSubTypeComboBox.Items.Count > 0 Then
          AssignmentSubTypeComboBox.SelectedIndex = 0
        End If
      End If
    End Set
  End Property

  Public Property LineAssignmentType As HardwareManagerBase.LineAssignmentTypeEnum
    Get
      If _LineAssignment Is Nothing OrElse _LineAssignment.Assignment Is Nothing Then
        ' -1 signals to the binding that no assignment exists yet.
        Return -1
      End If
      Return _LineAssignment.Assignment.AssignmentType
    End Get
    Set(value As HardwareManagerBase.LineAssignmentTypeEnum)
      If _LineAssignment IsNot Nothing AndAlso _LineAssignment.Assignment IsNot Nothing Then
        Dim curr As HardwareManagerBase.LineAssignmentTypeEnum = _LineAssignment.Assignment.AssignmentType
        If curr.Equals(value) Then
          Return
        End If
      End If
      Dim existing As LineAssignmentBase = Nothing
      If _LineAssignment IsNot Nothing Then
        existing = _LineAssignment.Assignment
      Else
        _LineAssignment = New HardwareManagerBase.LineAssignment
      End If
      ' Builds a fresh assignment object for the chosen type, after first creating the
      ' LineAssignment wrapper if it was missing.
      _LineAssignment.Assignment = HardwareManager.GetHardwareActionClass(value)
      If _LineAssignment.Assignment IsNot Nothing AndAlso existing IsNot Nothing Then
        ' Copies the old settings across through XML; each type's setter picks out the elements it
        ' recognizes, as FavouriteStatus does with display and favouriteIndex.
        _LineAssignment.Assignment.Xml = existing.Xml
      End If

      NotifyPropertyChanged("LineAssignmentType")
      ' The Assignment object was swapped inside LineAssignment without a notification for
      ' LineAssignment itself, so the presenter's binding is refreshed by hand.
      AssignmentTypeContentPresenter.GetBindingExpression(ContentPresenter.ContentProperty).UpdateTarget()
    End Set
  End Property

  Public ReadOnly Property NotificationEnumItems As List(Of NotificationTypeEnum)
    Get
      ' Keeps values that are not a multiple of 1000 and whose notification class is not the
      ' system scheduler; 1000 and 2000 are dropped and 1001 stays.
      Return [Enum].GetValues(GetType(NotificationTypeEnum)).Cast(Of Object).Select(Function(n) CType(n, NotificationTypeEnum)).Where(Function(n) n Mod 1000 <> 0 AndAlso Subscription.GetNotificationClassForType(n) <> NotificationTypeEnum.SystemScheduler).ToList()
    End Get
  End Property

  Private Sub FillDeviceLines()
    If DevicesCombobox.SelectedIndex < 0 Then
      DeviceLinesCombobox.ItemsSource = Nothing
      Return
    End If
    Try
      ' Relies on the device combo listing items in the same order as DeviceConnections; the outer
      ' Catch clears the line list if this lookup or _LineAssignment fails.
      Dim connect As HardwareManagerBase.DeviceConnection = _DeviceConnections.Item(DevicesCombobox.SelectedIndex)
      If Not connect.DeviceConfiguration Is Nothing Then

        Dim idx As Short = CShort(_LineAssignment.Address.LineIndex)
        DeviceLinesCombobox.ItemsSource = connect.DeviceConfiguration.Lines
        Try
          ' A failed selection is swallowed, and the check below then falls back to the first
          ' line.
          DeviceLinesCombobox.SelectedValue = idx
        Catch ex As Exception

        End Try

        If DeviceLinesCombobox.SelectedIndex < 0 And DeviceLinesCombobox.Items.Count > 0 Then
          DeviceLinesCombobox.SelectedIndex = 0
        End If
      Else
        DeviceLinesCombobox.ItemsSource = Nothing
      End If

    Catch ex As Exception
      DeviceLinesCombobox.ItemsSource = Nothing
    End Try

  End Sub


  Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
    ' Keeps the dialog open until the assignment is fully configured.
    If Not _LineAssignment.IsValid Then
      MessageBox.Show("You have not fully configured this hardware line assignment", Title, MessageBoxButton.OK, MessageBoxImage.Exclamation)
      Return
    End If
    _WindowWatcher.UserClickedOk()
    ' Setting DialogResult closes the window and reports success to the caller of ShowDialog.
    Me.DialogResult = True
  End Sub

  Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
    _WindowWatcher.UserClickedCancel()
  End Sub

  Private Sub DevicesCombobox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles DevicesCombobox.SelectionChanged
    FillDeviceLines()
  End Sub

  Private Sub DeviceLinesCombobox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles DeviceLinesCombobox.SelectionChanged
    If DeviceLinesCombobox.Items.Count < 0 Then
      Return
    End If
    If DeviceLinesCombobox.SelectedItem Is Nothing Then
      ' With no line chosen, the line index resets to 0 and no assignment types are offered.
      LineAssignment.Address.LineIndex = 0
      ValidLineAssignments = New List(Of EnumComboItem)
      Return
    End If
    Dim line As HardwareServiceCore5.Line = DeviceLinesCombobox.SelectedItem
    LineAssignment.Address.LineIndex = line.LineIndex
    ' A type stays when its required line-type bits overlap the line's type: a line with bits 0101
    ' keeps a type needing 0100 and drops one needing 0010.
    Dim validValues As List(Of EnumComboItem) = New List(Of EnumComboItem)((From lineItem In _AllLineAssignments Where (line.LineType And HardwareManager.GetAssignmentTypeRequiresLineType(CType(lineItem.EnumValue, HardwareManagerBase.LineAssignmentTypeEnum))) <> 0).ToList)
    ValidLineAssignments = (From i In validValues Order By i).ToList
    If Not _SettingLineAssignment Then
      If AssignmentSubTypeComboBox.SelectedIndex < 0 And AssignmentSubTypeComboBox.Items.Count > 0 Then
        AssignmentSubTypeComboBox.SelectedIndex = 0
      End If
    End If
  End Sub

  Public Sub New()

    InitializeComponent()

    Dim options As New ObservableCollection(Of EnumComboItem)
    For Each enumItem In [Enum].GetValues(GetType(HardwareManagerBase.LineAssignmentTypeEnum))
      options.Add(New EnumComboItem(enumItem))
    Next
    ' Sorted master list of every assignment type; EnumComboItem's own ordering decides the order.
    _AllLineAssignments = New List(Of EnumComboItem)(From x In options Order By x)
  End Sub

End Class
End Namespace
