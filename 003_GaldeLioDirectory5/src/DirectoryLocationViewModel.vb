' Holds one SQL Server connection-settings object for a directory location screen and exposes two
' Prism commands that both act on it. One command opens a settings window for the current
' SqlConnectionSettings, and the other tests the server connection and reports success in a
' message box. The value comes in through the constructor. Replacing it raises PropertyChanged so
' WPF bindings follow.
Imports System.ComponentModel
Imports System.Windows
Imports GaldeLio.Common5
Imports Prism.Commands

Public Class DirectoryLocationViewModel
    Implements INotifyPropertyChanged

    'Thanks to MVVM Light Toolkit for this notation
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub New(ByVal sqlConnection As SqlConnectionSettings)
        Me.SqlConnectionSettings = sqlConnection
    End Sub

    Private Sub SelectDatabaseConnection(ByVal parent As FrameworkElement)
        ' The parent element is the command parameter supplied by the view, because the command is
        ' typed DelegateCommand(Of FrameworkElement).
        SqlConnectionSettingsWindow.Show(parent, SqlConnectionSettings)
    End Sub

    Private _TestSqlServerConnectionCommand As New DelegateCommand(AddressOf TestSqlServerConnection)
    Public ReadOnly Property TestSqlServerConnectionCommand As DelegateCommand
        Get
            Return _TestSqlServerConnectionCommand
        End Get
    End Property

    Private Async Sub TestSqlServerConnection()
        ' The test awaits the settings object currently held, so it uses whatever the property
        ' holds at click time.
        Dim result = Await Me.SqlConnectionSettings.TestServerConnectionAsync(10, False)
        ' Only a True result is reported; a False result produces nothing from this method.
        If result Then
            MessageBox.Show("The connection to the SQL Server was tested successfully", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
        End If

    End Sub


    Public Property SelectDatabaseConnectionCommand As New DelegateCommand(Of FrameworkElement)(AddressOf SelectDatabaseConnection)

    Private _SqlConnectionSetting As SqlConnectionSettings
    Public Property SqlConnectionSettings() As SqlConnectionSettings
        Get
            Return Me._SqlConnectionSetting
        End Get
        Set(ByVal value As SqlConnectionSettings)
            ' When the field is still Nothing, any value is stored and notified without calling
            ' Equals.
            If Me._SqlConnectionSetting Is Nothing OrElse Not Me._SqlConnectionSetting.Equals(value) Then
                Me._SqlConnectionSetting = value
                Me.NotifyPropertyChanged("SqlConnectionSettings")
            End If
        End Set
    End Property
End Class
