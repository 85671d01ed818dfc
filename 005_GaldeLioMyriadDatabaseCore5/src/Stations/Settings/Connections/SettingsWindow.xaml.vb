' A dialog that edits one connection's settings without changing the caller's object until the
' user confirms. Each Edit method makes a separate copy by a JSON round trip and binds the dialog
' to it through Settings and the typed EncoderSettings or Ocp5Settings properties. The OK handler
' checks the copy for missing fields. When the dialog returns True, the base fields are copied
' back to the caller's object one by one, and the type-specific fields are copied back through the
' settings string. Cancelling leaves the original untouched.
Imports GaldeLio.MyriadCore5.Connections
Imports Newtonsoft.Json
Imports System.ComponentModel
Imports System.Windows

Namespace Stations.Settings.Connections

    ''' <summary>
    ''' A window for editing a Connection's Settings
    ''' </summary>
    Public Class SettingsWindow
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

        ''' <summary>
        ''' Declared as Object, so its calls are resolved at run time. It is created along with the
        ''' window and told whether the user clicked OK or Cancel.
        ''' </summary>
        Private ReadOnly _WindowWatcher As Object = New GaldeLio.Common5.Metrics.WindowWatcher(Me)
        Private _ConnectionType As ConnectionTypeEnum

        Public Property ConnectionType As ConnectionTypeEnum
            Get
                Return _ConnectionType
            End Get
            Set(value As ConnectionTypeEnum)
                If Not _ConnectionType.Equals(value) Then
                    _ConnectionType = value
                    NotifyPropertyChanged("ConnectionType")
                End If
            End Set
        End Property


        Private _Settings As SettingsBase
        Public Property Settings As SettingsBase
            Get
                Return _Settings
            End Get
            Set(value As SettingsBase)
                ' Besides Settings, it raises change notifications for both typed views, since
                ' each one is derived from this field.
                If _Settings Is Nothing OrElse Not _Settings.Equals(value) Then
                    _Settings = value
                    NotifyPropertyChanged("Settings")
                    NotifyPropertyChanged("EncoderSettings")
                    NotifyPropertyChanged("Ocp5Settings")
                End If
            End Set
        End Property

        ''' <summary>
        ''' For use in databinding
        ''' </summary>
        ''' <returns></returns>
        Public ReadOnly Property EncoderSettings As EncoderSettings
            Get
                ' Returns Nothing unless the edited object is an encoder, so bindings for the
                ' other connection type show no data.
                If TypeOf _Settings Is EncoderSettings Then
                    Return DirectCast(_Settings, EncoderSettings)
                Else
                    Return Nothing
                End If
            End Get
        End Property

        ''' <summary>
        ''' For use in databinding
        ''' </summary>
        ''' <returns></returns>
        Public ReadOnly Property Ocp5Settings As Ocp5Settings
            Get
                If TypeOf _Settings Is Ocp5Settings Then
                    Return DirectCast(_Settings, Ocp5Settings)
                Else
                    Return Nothing
                End If
            End Get
        End Property


        ''' <summary>
        ''' ConnectionType is set before Settings so that type-dependent parts of the window are
        ''' ready when the data arrives.
        ''' </summary>
        Public Function EditEncoderSettings(ByRef encoderSettings As EncoderSettings) As Boolean

            ConnectionType = ConnectionTypeEnum.Encoder

            Dim originalSettings = encoderSettings
            ' Serializing and deserializing gives a separate instance, so edits made in the dialog
            ' reach the original only on OK.
            Dim originalCopy = JsonConvert.DeserializeObject(Of EncoderSettings)(JsonConvert.SerializeObject(encoderSettings))

            Me.Settings = originalCopy

            ' ShowDialog returns a nullable Boolean, and a Nothing result is treated as False, the
            ' same as Cancel.
            If ShowDialog() Then
                originalSettings.Description = Me.Settings.Description
                originalSettings.IsEnabled = Me.Settings.IsEnabled
                originalSettings.ComputerAddress = Me.Settings.ComputerAddress
                originalSettings.ComputerPort = Me.Settings.ComputerPort
                ' Type-specific fields are copied through the settings string because the base
                ' fields written above are not part of that string. The setters raise change
                ' events on the original only for values that actually changed.
                originalSettings.SetFromSettingsString(Me.Settings.GetSettingsString)
                Me.Close()
                Return True
            Else
                Me.Close()
                Return False
            End If
        End Function

        Public Function EditOcp5Settings(ByRef ocpSettings As Ocp5Settings) As Boolean

            ConnectionType = ConnectionTypeEnum.OCP_5

            Dim originalSettings = ocpSettings
            ' The same copy-then-write-back flow as the encoder editor, applied to an OCP-5
            ' connection.
            Dim originalCopy = JsonConvert.DeserializeObject(Of Ocp5Settings)(JsonConvert.SerializeObject(ocpSettings))

            Me.Settings = originalCopy

            If ShowDialog() Then
                originalSettings.Description = Me.Settings.Description
                originalSettings.IsEnabled = Me.Settings.IsEnabled
                originalSettings.ComputerAddress = Me.Settings.ComputerAddress
                originalSettings.ComputerPort = Me.Settings.ComputerPort
                originalSettings.SetFromSettingsString(Me.Settings.GetSettingsString)
                Me.Close()
                Return True
            Else
                Me.Close()
                Return False
            End If
        End Function

        Private Sub OkButton_Click(sender As Object, e As Windows.RoutedEventArgs) Handles OkButton.Click
            ' Checked against the copy being edited, not the caller's object.
            Dim errors = Settings.GetSettingsErrors

            ' While any field is missing, the message is shown and DialogResult stays unset, so
            ' the dialog remains open for correction.
            If errors > "" Then
                MessageBox.Show("This connection has not been fully configured:" & vbNewLine & vbNewLine & errors,
                                GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
            Else
                _WindowWatcher.UserClickedOk()
                ' Setting DialogResult closes the dialog and makes ShowDialog return True to the
                ' Edit method that opened it.
                Me.DialogResult = True
            End If
        End Sub

        Private Sub CancelButton_Click(sender As Object, e As Windows.RoutedEventArgs) Handles CancelButton.Click
            ' Only records the cancel on the watcher. It does not set DialogResult.
            _WindowWatcher.UserClickedCancel()
        End Sub

    End Class
End Namespace
