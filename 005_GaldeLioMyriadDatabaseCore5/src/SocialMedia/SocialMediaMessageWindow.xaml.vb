' Provides a dialog for composing a social media message that is bound to a SocialMediaPostParams
' instance. It keeps a live count of characters left, and it inserts placeholder tokens or
' bracketed names of .txt files from a folder at the text box selection. The constructor sets
' SocialFilesLocation, and that setter reads the folder right away; Params falls back to a new
' instance when Nothing is passed. On confirm, ReturnPost checks the message and the chosen
' destinations, records a tracking event through the window watcher, and sets DialogResult.
Imports System.ComponentModel
Imports System.IO
Imports GaldeLio.Common5.Metrics
Imports ___BRGeneral
Imports Prism.Commands
Imports Xceed.Wpf.Toolkit

Namespace SocialMedia
Public Class SocialMediaMessageWindow
    Implements INotifyPropertyChanged

#Region "Property Changed"
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub
#End Region

#Region "Properties"
    Private _Params As SocialMediaPostParams

    Public Property Params As SocialMediaPostParams
        Get
            Return _Params
        End Get
        Set(value As SocialMediaPostParams)
            ' When the field is still Nothing, the setter always assigns and notifies, even if the
            ' new value is also Nothing; after that it notifies only when the value differs.
            If _Params Is Nothing OrElse Not _Params.Equals(value) Then
                _Params = value
                NotifyPropertyChanged("Params")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Starts at the full allowance of 254 until the first text change recomputes it.
    ''' </summary>
    Private _MessageCharsLeft As Integer = SocialMediaPostParams.MaxMessageLength

    Public Property MessageCharsLeft As Integer
        Get
            Return _MessageCharsLeft
        End Get
        Set(value As Integer)
            If Not _MessageCharsLeft.Equals(value) Then
                _MessageCharsLeft = value
                NotifyPropertyChanged("MessageCharsLeft")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The remaining count is the limit minus the current text length, so 30 characters give 254 -
    ''' 30 = 224. Nothing here caps the text, so the count goes negative once the limit is exceeded.
    ''' </summary>
    Private Sub SocialTextBox_TextChanged(sender As Object, e As TextChangedEventArgs) Handles SocialTextBox.TextChanged
        Dim textbox As WatermarkTextBox = TryCast(sender, WatermarkTextBox)
        If textbox IsNot Nothing Then
            Dim length As Integer = textbox.Text.Length
            MessageCharsLeft = SocialMediaPostParams.MaxMessageLength - length
        End If
    End Sub

    ''' <summary>
    ''' Being private, this constructor leaves the two-argument constructor as the only way for
    ''' outside code to create the window.
    ''' </summary>
    Private Sub New()
        InitializeComponent()
    End Sub

    Public Sub New(socialFilesLocation As String, params As SocialMediaPostParams)
        InitializeComponent()
        ' Assigning through the property runs its setter, which fills SocialFiles from the folder
        ' at once.
        Me.SocialFilesLocation = socialFilesLocation

        ' A Nothing argument is replaced with default params so that ReturnPost can always
        ' dereference Params.
        If params Is Nothing Then params = New SocialMediaPostParams
        Me.Params = params

    End Sub

    Private Shadows Sub Show()
        MyBase.Show()
    End Sub

    ''' <summary>
    ''' Created with this window at field initialisation; ReturnPost uses it to record the post
    ''' event and the OK click.
    ''' </summary>
    Private ReadOnly _WindowWatcher As WindowWatcher = New WindowWatcher(Me)

#End Region

#Region "Command - RETURNPOST"
    ''' <summary>
    ''' The lambda ignores the command's MediaItemViewModel argument and always calls ReturnPost.
    ''' </summary>
    Private ReadOnly _ReturnPostCommand As DelegateCommand(Of MediaItemViewModel) = New DelegateCommand(Of MediaItemViewModel)(Sub() ReturnPost())

    Public ReadOnly Property ReturnPostCommand() As DelegateCommand(Of MediaItemViewModel)
        Get
            Return _ReturnPostCommand
        End Get
    End Property

    ''' <summary>
    ''' The checks run in order: first a non-blank message, then at least one destination. An unset
    ''' (Nothing) flag counts as false through GetValueOrDefault. Only when both checks pass is the
    ''' event tracked and the dialog closed.
    ''' </summary>
    Private Sub ReturnPost()
        With Params
            If String.IsNullOrWhiteSpace(Params.MessageToPost) Then
                System.Windows.MessageBox.Show("You must enter a message to Post to the Social Media networks!", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            ElseIf Not .PostToFacebook.GetValueOrDefault AndAlso Not .PostToTwitter.GetValueOrDefault AndAlso Not .InAppNotification.GetValueOrDefault Then
                System.Windows.MessageBox.Show("You must select at least one Social Media network or destination to post this message to!", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Else

                ' Flags are recorded as text, and a flag that was never set converts to an empty
                ' string rather than "False".
                Dim stringItems As Dictionary(Of String, String) = New Dictionary(Of String, String) From {
                    {"postToFacebook", .PostToFacebook.ToString},
                    {"postToTwitter", .PostToTwitter.ToString},
                    {"inAppNotification", .InAppNotification.ToString}
                }

                Dim numericItems As Dictionary(Of String, Double) = New Dictionary(Of String, Double)
                ' VB string comparison treats Nothing as empty, so any non-empty message passes;
                ' for example "Hello" adds postLength 5.
                If Params.MessageToPost > "" Then
                    numericItems.Add("postLength", Params.MessageToPost.Length)
                End If

                _WindowWatcher.TrackEvent("ReturnPost", stringItems, numericItems)
                _WindowWatcher.UserClickedOk()

                ' When the window was opened with ShowDialog, assigning DialogResult closes it and
                ' makes ShowDialog return True.
                DialogResult = True
            End If
        End With
    End Sub

    Private Sub MediaLibraryWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        ' Applies the current thread culture to the window's Language so that WPF bindings format
        ' values for that culture instead of the default.
        Language = System.Windows.Markup.XmlLanguage.GetLanguage(Threading.Thread.CurrentThread.CurrentCulture.Name)
    End Sub

#End Region

#Region "Social Files"
    Private _SocialFilesLocation As String

    ''' <summary>
    ''' Where to find the files that will provide options for adding to the SocialText
    ''' </summary>
    ''' <returns></returns>
    Public Property SocialFilesLocation As String
        Get
            Return _SocialFilesLocation
        End Get
        Set(value As String)
            ' Every change of location re-reads the folder and replaces SocialFiles, which raises
            ' its own notification.
            If _SocialFilesLocation Is Nothing OrElse Not _SocialFilesLocation.Equals(value) Then
                _SocialFilesLocation = value
                SocialFiles = ReadSocialFiles()
                NotifyPropertyChanged("SocialFilesLocation")
            End If
        End Set
    End Property

    Private _SocialFiles As List(Of String)

    Public Property SocialFiles As List(Of String)
        Get
            ' Loaded lazily. Because a blank location or a failed read yields Nothing, every later
            ' get tries to read again.
            If _SocialFiles Is Nothing Then
                _SocialFiles = ReadSocialFiles()

            End If
            Return _SocialFiles
        End Get
        Set(value As List(Of String))
            If _SocialFiles Is Nothing OrElse Not _SocialFiles.Equals(value) Then
                _SocialFiles = value
                NotifyPropertyChanged("SocialFiles")

            End If
        End Set
    End Property

    ''' <summary>
    ''' Lists only the top level of the folder, filtered to *.txt. It returns Nothing when the
    ''' location is blank or when enumeration throws, for example when the folder does not exist.
    ''' </summary>
    Private Function ReadSocialFiles() As List(Of String)
        Try
            If String.IsNullOrWhiteSpace(_SocialFilesLocation) Then
                Return Nothing
            End If

            Dim fileNames = Directory.EnumerateFiles(_SocialFilesLocation, "*.txt", SearchOption.TopDirectoryOnly)
            ' Only a non-empty result is reduced to bare file names without their directory and
            ' materialised as a list.
            If fileNames.Any Then
                fileNames = fileNames.Select(Function(f) Path.GetFileName(f)).ToList
            End If
            Return fileNames
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private ReadOnly _InsertSocialFileCommand As DelegateCommand(Of String) = New DelegateCommand(Of String)(AddressOf ExecuteInsertSocialFile)

    Public ReadOnly Property InsertSocialFileCommand() As DelegateCommand(Of String)
        Get
            Return _InsertSocialFileCommand
        End Get
    End Property

    ''' <summary>
    ''' The file name is wrapped in angle brackets and replaces the current selection, or is
    ''' inserted at the caret; "promo.txt" becomes "&lt;promo.txt&gt;". A blank argument does
    ''' nothing.
    ''' </summary>
    Private Sub ExecuteInsertSocialFile(arg As String)
        If Not String.IsNullOrWhiteSpace(arg) Then
            SocialTextBox.SelectedText = "<" & arg & ">"
        End If

    End Sub

#End Region

#Region "Social Strings"
    ''' <summary>
    ''' Pairs a token to insert with the caption shown to the user for choosing it.
    ''' </summary>
    Public Class SocialString
        Public Property StringToAdd As String
        Public Property Caption As String


        Public Sub New(stringToAdd As String, caption As String)
            Me.StringToAdd = stringToAdd
            Me.Caption = caption
        End Sub
    End Class

    Private _SocialStrings As List(Of SocialString)

    Public Property SocialStrings As List(Of SocialString)
        Get
            ' Built on the first read; FillSocialStrings writes the field directly, so this first
            ' fill raises no change notification.
            If _SocialStrings Is Nothing Then
                FillSocialStrings()
            End If
            Return _SocialStrings
        End Get
        Set(value As List(Of SocialString))
            If _SocialStrings Is Nothing OrElse Not _SocialStrings.Equals(value) Then
                _SocialStrings = value
                NotifyPropertyChanged("SocialStrings")

            End If
        End Set
    End Property

    ''' <summary>
    ''' Supplies a fixed list of twelve placeholder tokens, each inserted verbatim into the message
    ''' text.
    ''' </summary>
    Private Sub FillSocialStrings()

        Dim strings = New List(Of SocialString)
        strings.Add(New SocialString("<OCP_SPECIAL_PRESENTERFULLNAME>", "Current Presenter name"))
        strings.Add(New SocialString("<OCP_SPECIAL_PRESENTERLOGINNAME>", "Current Presenter Login name"))
        strings.Add(New SocialString("<OCP_SPECIAL_SHOWREFERENCE>", "Current Show Clock name"))
        strings.Add(New SocialString("<OCP_SPECIAL_SHOWTITLE>", "Current Show Title"))
        strings.Add(New SocialString("<OCP_SPECIAL_NOWHOUR12>", "Current hour in 12 hour format"))
        strings.Add(New SocialString("<OCP_SPECIAL_NOWHOUR24>", "Current hour in 24 hour format"))
        strings.Add(New SocialString("<OCP_SPECIAL_NOW_H>", "Current hour"))
        strings.Add(New SocialString("<OCP_SPECIAL_NOW_HH>", "Current hour with leading zero"))
        strings.Add(New SocialString("<OCP_SPECIAL_NEXTHOUR12>", "Next hour in 12 hour format"))
        strings.Add(New SocialString("<OCP_SPECIAL_NEXTHOUR24>", "Next hour in 24 hour format"))
        strings.Add(New SocialString("<OCP_SPECIAL_NEXT_H>", "Next hour"))
        strings.Add(New SocialString("<OCP_SPECIAL_NEXT_HH>", "Next hour with leading zero"))

        _SocialStrings = strings

    End Sub

    Private ReadOnly _InsertSocialStringCommand As DelegateCommand(Of SocialString) = New DelegateCommand(Of SocialString)(AddressOf ExecuteInsertSocialString)

    Public ReadOnly Property InsertSocialStringCommand() As DelegateCommand(Of SocialString)
        Get
            Return _InsertSocialStringCommand
        End Get
    End Property

    Private Sub ExecuteInsertSocialString(arg As SocialString)
        ' The null-conditional check means that a Nothing item, or one with a blank token, is
        ' ignored.
        If Not String.IsNullOrWhiteSpace(arg?.StringToAdd) Then
            SocialTextBox.SelectedText = arg.StringToAdd
        End If

    End Sub

#End Region

End Class
End Namespace
