' Code-behind for a WPF dialog that edits an email channel's settings in place. The public
' constructor assigns ChannelSettings, and its setter pushes the server password into the server
' details control and the sender address into a text box. On OK, ProcessOk writes both back into
' that same settings object, records the click through the window watcher and sets DialogResult to
' True. Cancel only informs the watcher and copies nothing back.
Imports System.ComponentModel
Imports System.Windows
Imports GaldeLio.Common5.Email
Imports GaldeLio.Common5.Metrics
Imports Prism.Commands

Namespace Notifications
Public Class EditEmailChannelSettingsWindow
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Private _WindowWatcher As New WindowWatcher(Me)
    Private _ChannelSettings As EmailChannelSettings
    Public Property ChannelSettings As EmailChannelSettings
        Get
            Return _ChannelSettings
        End Get
        Set(value As EmailChannelSettings)
            If (_ChannelSettings Is Nothing) OrElse (Not _ChannelSettings.Equals(value)) Then
                _ChannelSettings = value
                ' A Nothing value jumps past the control updates to the notification, leaving the
                ' password control and sender text box as they were.
                If (_ChannelSettings Is Nothing) Then GoTo EndSet
                ' The password is pushed only when it is non-empty. Nothing compares as an empty
                ' string here, so a missing server or password skips the call.
                If (_ChannelSettings?.EmailServer?.Password > "") Then EmailServerDetailsControl.SetPassword(_ChannelSettings.EmailServer.Password)
                Try
                    ' Any exception while reading the sender address is swallowed, and the text
                    ' box keeps its previous text.
                    If (_ChannelSettings.EmailSender.GetMailAddress() IsNot Nothing) Then _
                        SenderEmailAddressTextBox.Text = _ChannelSettings.EmailSender.GetMailAddress().ToString()
                Catch ex As Exception
                End Try
            End If
EndSet:
            ' Sits outside the If, so assigning a value equal to the current one still raises
            ' PropertyChanged.
            NotifyPropertyChanged("ChannelSettings")
        End Set
    End Property

    #Region "contructors and window-related stuff"

    ''' <summary>
    ''' Only the constructor that takes settings is public, so every caller must supply the object
    ''' to edit.
    ''' </summary>
    Private Sub New()
        InitializeComponent()
    End Sub

    Public Sub New(settings As EmailChannelSettings)
        InitializeComponent()
        ChannelSettings = settings
    End Sub

    Private Shadows Sub Show()
        MyBase.Show()
    End Sub

    #End Region

    #Region "OkCommand"

    ''' <summary>
    ''' ProcessOk takes no argument. The command parameter passed by the binding is discarded
    ''' through a relaxed delegate conversion.
    ''' </summary>
    Private _OkCommand As New DelegateCommand(Of MediaItemViewModel)(AddressOf ProcessOk)
    Public ReadOnly Property OkCommand As DelegateCommand(Of MediaItemViewModel)
        Get
            Return _OkCommand
        End Get
    End Property

    Private Sub ProcessOk()
        With ChannelSettings
            .EmailServer.Password = EmailServerDetailsControl.GetPassword()
            Try
                ' If the text is not a valid address, the exception is swallowed and the previous
                ' EmailSender stays. The password was already overwritten a line earlier.
                .EmailSender = New EmailAddress(SenderEmailAddressTextBox.Text)
            Catch ex As Exception
            End Try
            ' Sends the event with empty property and metric dictionaries, so only the event name
            ' is recorded.
            _WindowWatcher.TrackEvent("ProcessOk", New Dictionary(Of String, String), New Dictionary(Of String, Double))
            _WindowWatcher.UserClickedOk()
        End With
        DialogResult = True
    End Sub

    #End Region

    #Region "CancelButton"

    Private Sub CancelButton_Click(sender as Object, e as RoutedEventArgs) _
                Handles CancelButton.Click 
        _WindowWatcher.UserClickedCancel()
    End Sub

    #End Region

    Private Sub Me_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' WPF formats bound numbers and dates as en-US by default. Using the current thread
        ' culture here makes the dialog match the user's regional settings.
        Language = Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)
    End Sub

End Class
End Namespace
