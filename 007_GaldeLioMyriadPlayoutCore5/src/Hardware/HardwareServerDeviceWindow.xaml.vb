#Region " Imports "

Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports GaldeLio
Imports GaldeLio.Common5
Imports GaldeLio.HardwareServiceCore5

#End Region

Namespace Hardware

  ''' <summary>
  ''' Dialog that picks one device from a hardware server and describes it. Its result is read from
  ''' the bound properties after DialogResult is True.
  ''' </summary>
  Public Class HardwareServerDeviceWindow
    Inherits Window
    Implements INotifyPropertyChanged

#Region "Property Change Nofication"

    ''' <summary>
    ''' internal event handler, call the protected routine to raise the event 
    ''' </summary>
    ''' <remarks></remarks>
    Public Event PropertyChanged(obj As Object, ev As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' provides an external interface for public to call to raise property change on any property
    ''' </summary>
    ''' <param name="propName"></param>
    ''' <remarks></remarks>
    Protected Friend Sub NotifyPropertyChanged(propName As String)
      ' The XAML binds by ElementName to this window, so the name passed must match the property
      ' name exactly or the control won't refresh.
      RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

#End Region

#Region " Private Data "

    ' For metrics collection
    Private ReadOnly _WindowWatcher = New Common5.Metrics.WindowWatcher(Me)

    ' When True indicates that the description with dynamically update based on the
    ' device that is currently selected, when false indicates that the user had 
    ' manually entered text into the description box, and subsequent updates to the
    ' Combobox should therefore not disturb the description.
    Private _AutoDescription As Boolean

    ' Holds the latest retrieved list of available devices 
    Private _ServerDevices As HardwareConfiguration

#End Region

#Region " Public Properties - Data Binding Friendly "
    '  these properties enable two-way data binding with the main window

    ''' <summary>Holds the address of the server to connect to.  This may be empty, indicating that the service is on this machine</summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property ServerAddress As String
      Get
        Return _ServerAddress
      End Get
      Set(value As String)
        ' When the field is Nothing the value is always stored and notified, even if it is Nothing
        ' too.
        If (_ServerAddress Is Nothing) OrElse (Not _ServerAddress.Equals(value)) Then
          _ServerAddress = value
          NotifyPropertyChanged("ServerAddress")
        End If
      End Set
    End Property
    ''' <summary>
    ''' Starts empty rather than Nothing, so Equals can be called on it.
    ''' </summary>
    Private _ServerAddress As String = ""

    ''' <summary>Holds the network port number that the HArdware Server service is running on</summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property ServerPort As Integer
      Get
        Return _ServerPort
      End Get
      Set(value As Integer)
        If Not _ServerPort.Equals(value) Then
          _ServerPort = value
          NotifyPropertyChanged("ServerPort")
        End If
      End Set
    End Property
    ''' <summary>
    ''' Default port; the OK validation message quotes the same number.
    ''' </summary>
    Private _ServerPort As Integer = 12542

    ''' <summary>Holds the device reference of the selected device (as is stored in the database)</summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property DeviceReference As Integer
      Get
        Return _DeviceReference
      End Get
      Set(value As Integer)
        If Not _DeviceReference.Equals(value) Then
          _DeviceReference = value
          If (_ServerDevices IsNot Nothing) Then
            Dim deviceValid = (_DeviceReference >= 0) And (_DeviceReference < _ServerDevices.Devices.Count)
          End If
          NotifyPropertyChanged("DeviceReference")
        End If
      End Set
    End Property
    Private _DeviceReference As Integer

    ''' <summary>Holds the user-assigned description of the device</summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property Description As String
      Get
        Return _Description
      End Get
      Set(value As String)
        If (_Description Is Nothing) OrElse (Not _Description.Equals(value)) Then
          _Description = value
          NotifyPropertyChanged("Description")
        End If
      End Set
    End Property
    Private _Description As String = ""

#End Region

#Region " UpdateDevices List "

    ''' <summary>Queries the hardware server at the given address to get the newest list of available devices</summary>
    ''' <remarks></remarks>
    Public Sub UpdateDevicesList()

      ' If address or port are missing, then abort
      If String.IsNullOrWhiteSpace(ServerAddress) Or (ServerPort <= 0) Then
        ' Returns without any message, leaving the current list unchanged.
        Exit Sub
      End If

      ' Show the waitcursor
      Me.Cursor = Cursors.Wait

      Try

        ' Create a new connection based on a PartialGuid, to allow us to get a list of devices before being properly registered
        Using newConnection As New Connection("TestConnection." + Guid.NewGuid().ToString())
          With newConnection

            ' Connect to the Server, with a short timeout, as it is likely that either (a) it is on this machine, or (b) It is on a machine on the local network
            With .Server
              .Address = ServerAddress
              .Port = ServerPort
              .OpenTimeout = TimeSpan.FromSeconds(20)
            End With

            ' do the connection
            Dim hardwareError = .Connect()
            ' Any other code is reported through ReportError, and the previous list stays in the
            ' combobox.
            If hardwareError = HardwareReturnCodeEnum.Success Then

              ' Query the server for the list of devices
              Dim hardwareServerVersion As Version = .GetVersion()
              ' Exactly 5.6 is not greater than Version(5, 6), so it falls to QueryHardware. 5.7
              ' or 5.8 uses QueryHardware2, and 5.9 or later uses QueryHardware3.
              If (hardwareServerVersion >= New Version(5, 9)) Then
                _ServerDevices = .QueryHardware3
              ElseIf hardwareServerVersion > New Version(5, 6) Then
                _ServerDevices = .QueryHardware2()
              Else
                _ServerDevices = .QueryHardware()
              End If

              ' Now update the list of devices in the combobox
              If _ServerDevices IsNot Nothing Then
                ' Only devices whose Availability is not False are listed. _ServerDevices still
                ' keeps the full list, including the unavailable ones.
                DevicesCombobox.ItemsSource = (From d As DeviceBase In _ServerDevices.Devices
                                               Where d.Availability <> false).ToList()
              Else
                DevicesCombobox.ItemsSource = Nothing
              End If

              ' Set the first device as the default
              If DevicesCombobox.Items.Count > 0 Then DevicesCombobox.SelectedIndex = 0

              ' Disconnect from the server - we will automatically reconnect using the newly defined server/devices 
              ' once the hardware window will close
              .Disconnect()

            Else

              ' There was an error connecting to the server to get the list
              ReportError(Me, $"connecting to the Hardware Server {ServerAddress}:{ServerPort} to get the list of available devices", GetEnumDescription(hardwareError), False)

            End If

          End With
        End Using

      Catch ex As Exception

        ' Failures are reported here instead of thrown, so the Update button and the OK prompt
        ' never see an exception.
        ReportError(Me, $"connecting to the Hardware Server {ServerAddress}:{ServerPort} to get the list of available devices", ex, False, True)

      Finally

        ' Clearing the cursor restores the default. This runs on success, on failure and on error.
        Me.Cursor = Nothing

      End Try

    End Sub

    ''' <summary>Returns the current selected device from the list (useful noe we know the list as well as knowing the selected device)</summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetSelectedDeviceConfiguration() As DeviceBase

      ' Nothing until a query has returned a device list.
      If _ServerDevices Is Nothing Then Return Nothing

      ' Searches the full list, unavailable devices included. A duplicate reference returns the
      ' first match, and no match returns Nothing.
      Return (From d As DeviceBase In _ServerDevices.Devices
             Where d.DeviceReference = _DeviceReference
             Select d).FirstOrDefault

    End Function

    ''' <summary>Resets the Device Name to match the device and server names when the user selects a different device or changes the name of the server</summary>
    ''' <remarks></remarks>
    Public Sub ResetDeviceName()

      ' Ensure that the system is set to "autodescription"
      _AutoDescription = True

      ' Describes the serer and device
      If DevicesCombobox.SelectedItem IsNot Nothing Then

        ' Anything in the list that is not a DeviceBase leaves the description unchanged.
        Dim newDevice = TryCast(DevicesCombobox.SelectedItem, DeviceBase)
        If newDevice IsNot Nothing Then
          ' A device described "Mixer" on server "studio1" gives "Mixer on studio1". An empty
          ' address gives "Mixer on ".
          Description = $"{newDevice.Description} on {ServerAddress}"
        End If

      End If

    End Sub

#End Region

#Region " Events from UI "

    ''' <summary>Close and set return as True - though only if a device is selected</summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click

      ' We cannot close the dialog if there are no connections available
      If DevicesCombobox.Items.Count <= 0 Then

        ' Focus moves before the prompt so the operator lands on the list afterwards. The dialog
        ' stays open even after a refresh, and OK must be pressed again.
        DevicesCombobox.Focus()
        If MessageBox.Show("You must select a device to use, but the list is currently empty." + vbLf + vbLf +
                           "Do you want the list to be updated now?",
                           Me.Title, MessageBoxButton.YesNo, MessageBoxImage.Exclamation) = MessageBoxResult.Yes Then
          UpdateDevicesList()
        End If

        Exit Sub

      End If

      ' Make sure that the host computer address is populated
      If String.IsNullOrWhiteSpace(ServerAddress) Then
        ServerAddressTextbox.Focus()
        MessageBox.Show("You must enter a computer name or IP Address to connect to", Me.Title, MessageBoxButton.OK, MessageBoxImage.Exclamation)
        Exit Sub
      End If

      ' Check that we actually have a valid port number to connect to
      If ServerPort <= 0 Then
        ServerPortTextbox.Focus()
        MessageBox.Show("You must enter the Port to connect on - the default is 12542", Me.Title, MessageBoxButton.OK, MessageBoxImage.Exclamation)
        Exit Sub
      End If

      ' Ensure that a device was selected
      If (DeviceReference < 0) Or (DevicesCombobox.SelectedIndex < 0) Then
        ' DeviceReference starts at 0, so the first check alone passes with nothing chosen.
        ' SelectedIndex is what proves a selection.
        DevicesCombobox.Focus()
        MessageBox.Show("You must select which device to use on the Hardware Server",
                        Me.Title, MessageBoxButton.OK, MessageBoxImage.Exclamation)
        Exit Sub
      End If

      ' Track window usage
      _WindowWatcher.UserClickedOk()

      ' Close this window, thereby indicating a return of True which will perform the initialisation.
      DialogResult = True

    End Sub

    ''' <summary>
    ''' IsCancel already closes the window with a False result, so this handler only records
    ''' metrics.
    ''' </summary>
    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click

      ' Track window usage
      _WindowWatcher.UserClickedCancel()

      ' The default value of DialogResult is false unless explicated asserted here, so no need to do anything, but being explicit same the potential for future misunderstandings

    End Sub

    Private Sub UpdateDevicesButton_Click(sender As Object, e As RoutedEventArgs) Handles UpdateDevicesButton.Click
      UpdateDevicesList()
    End Sub

    Private Sub DevicesCombobox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles DevicesCombobox.SelectionChanged

      ' If the system is set to auto description (i.e. the user has not manually overwritten the description) then update the
      ' description to match the server and current selected device
      If _AutoDescription Then
        ' _AutoDescription starts False, so selection changes only rewrite the description after
        ' ResetDeviceName has been called at least once.
        ResetDeviceName()
      End If

    End Sub

    ''' <summary>
    ''' Only keyboard input clears the flag. Text changed with the mouse, such as a context-menu
    ''' paste, leaves auto-description on.
    ''' </summary>
    Private Sub DescriptionTextbox_KeyDown(sender As Object, e As KeyEventArgs) Handles DescriptionTextbox.KeyDown

      ' Once the user has clicked any key the the description text box, then assume that they are manually
      ' editing it, therefore stop the system from auto-updating the description
      _AutoDescription = False

    End Sub

#End Region


  End Class

End Namespace
