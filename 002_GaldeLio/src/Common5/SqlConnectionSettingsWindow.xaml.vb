' A modal dialog edits SQL connection settings on a working copy. Show runs on the application
' dispatcher and clones the caller's settings through their XML form. It hands the copy to the
' embedded settings view and writes it back only when the dialog is accepted. The OK handler
' validates before accepting, and a window watcher records OK and Cancel clicks.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Windows

Namespace Common5
Public Class SqlConnectionSettingsWindow
    Implements INotifyPropertyChanged

    Public Sub New()
        InitializeComponent()
    End Sub

    Private ReadOnly _WindowWatcher As New Metrics.WindowWatcher(Me)

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' Shows a window for editing the given SQL connection settings.
    ''' The window is located over the given element
    ''' </summary>
    ''' <returns>true if the window was OKed and the settings were updated</returns>
    Public Shared Function Show(settings As SqlConnectionSettings) As Boolean
        Return Show(Nothing, settings)
    End Function

    Public Shared Function Show(centerOverElement As FrameworkElement, settings As SqlConnectionSettings) As Boolean
        ___BRDebug.EnterMethod2(DebugMode.Normal, "")
        ' Dispatcher.Invoke runs the lambda synchronously on the UI thread, so callers on any
        ' thread can open the dialog; the lambda's Boolean decides the trace message and the
        ' return value.
        If Application.Current.Dispatcher.Invoke(
            Function()
                Dim window As New SqlConnectionSettingsWindow()
                Dim result = False
                Using New HelperWpf.WindowCenterer(window, centerOverElement)
                    With window
                        ' Editing a copy made through GetXml/SetXml leaves the caller's settings
                        ' untouched unless the dialog is accepted.
                        Dim editSettings As New SqlConnectionSettings()
                        editSettings.SetXml(settings.GetXml())
                        .SettingsView.Settings = editSettings
                        .ShowDialog()
                        ' DialogResult is a nullable Boolean; Nothing counts as False here, so
                        ' only an explicit True copies the settings back.
                        If .DialogResult Then
                            settings.SetXml(.SettingsView.Settings.GetXml())
                            result = True
                        End If
                    End With
                End Using
                window.Close()
                Return result
            End Function) Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, String.Format("settings:{0}", settings.Description))
            Return True
        Else
            ___BRDebug.ExitMethod2(DebugMode.Normal, "Cancelled")
            Return False
        End If
    End Function

    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        ' DialogResult is set only when validation passes, so invalid settings keep the dialog
        ' open.
        If _SettingsView.Settings.CheckSettingsValid(False) Then
            _WindowWatcher.UserClickedOk()
            Me.DialogResult = True
        End If
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
        ' Only records the click; DialogResult is not set here.
        _WindowWatcher.UserClickedCancel()
    End Sub

    Private Sub Me_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Makes WPF bindings format values with the current thread culture instead of the default
        ' language.
        Me.Language = System.Windows.Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)
    End Sub
End Class
End Namespace
