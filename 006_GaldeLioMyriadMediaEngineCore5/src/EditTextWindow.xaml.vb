' Dialog window for editing one text value through data binding. It reports the user's OK or
' cancel choice to a WindowWatcher. TextString raises PropertyChanged for bindings. OkCommand
' routes to ProcessOk, which notifies the watcher and then sets DialogResult to close the dialog.
' On load, the window takes its formatting language from the current culture.
Imports System.ComponentModel
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Metrics
Imports Prism.Commands
Imports System.Windows.Markup
Imports Xceed.Wpf.Toolkit
Imports System.Windows.Controls

Public Class EditTextWindow
    Implements INotifyPropertyChanged

    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub New()
        InitializeComponent()
    End Sub
    ''' <summary>
    ''' The field initializer runs before the constructor body's InitializeComponent and receives
    ''' this window.
    ''' </summary>
    Private _WindowWatcher As New WindowWatcher(Me)

    Private _TextString As String
    Public Property TextString() As String
        Get
            Return _TextString
        End Get
        Set(ByVal value As String)
            ' While the field is Nothing, every assignment notifies, including assigning Nothing
            ' again.
            If _TextString Is Nothing OrElse Not _TextString.Equals(value) Then
                _TextString = value
                NotifyPropertyChanged("TextString")
            End If
        End Set
    End Property

    Private _OkCommand As New DelegateCommand(AddressOf ProcessOk)
    Public ReadOnly Property OkCommand() As DelegateCommand
        Get
            Return _OkCommand
        End Get
    End Property

    Private Sub ProcessOk()
        _WindowWatcher.UserClickedOk()
        ' The watcher is told first, then DialogResult True ends ShowDialog.
        DialogResult = True
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As Windows.RoutedEventArgs) Handles CancelButton.Click
        ' Only notifies the watcher; DialogResult is not set here.
        _WindowWatcher.UserClickedCancel()
    End Sub

    Private Sub EditTextWindow_Loaded(sender As Object, e As Windows.RoutedEventArgs) Handles Me.Loaded
        ' WPF bindings otherwise format using en-US, whatever the thread culture is.
        Me.Language = XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)
        HelperWpf.RemoveWindowControlBoxes(Me)
    End Sub

End Class
