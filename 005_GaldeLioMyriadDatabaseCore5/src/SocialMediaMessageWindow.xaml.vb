' Runs a dialog where a user writes a social media message, picks Facebook and/or Twitter, and
' inserts placeholder tokens or text-file names into the message. Bindable properties raise
' PropertyChanged through NotifyPropertyChanged so the XAML bindings refresh. Typing in
' SocialTextBox updates MessageCharsLeft, and the insert commands write into that same text box,
' which fires TextChanged again. The public constructor must be used: it sets SocialFilesLocation,
' which loads the file list, and it fills in Params. ReturnPost checks the input, records metrics
' through the window watcher, and closes the dialog with a True result.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Interaction logic for SocialMediaMessageWindow.xaml
''' </summary>
Public Class SocialMediaMessageWindow
    Inherits Window
    Implements ComponentModel.INotifyPropertyChanged

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Every bindable setter calls this with its own property name, and only after the backing
    ''' field has changed.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propName))
    End Sub

#Region "Variables"

    ''' <summary>
    ''' Built in a field initializer, so it exists before any constructor body runs; ReturnPost
    ''' later uses it to record the event and the Ok click.
    ''' </summary>
    Private _WindowWatcher As New Common5.Metrics.WindowWatcher(Me)

#End Region ' Variables

#Region "Bindable Properties"

    Private _CurrentUser As MyriadUser
    Public Property CurrentUser() As MyriadUser
        Get
            Return _CurrentUser
        End Get
        Set(ByVal value As MyriadUser)
            ' When the field is still Nothing the value is always stored and announced, even if
            ' the new value is also Nothing.
            If _CurrentUser Is Nothing OrElse Not _CurrentUser.Equals(value) Then
                _CurrentUser = value
                NotifyPropertyChanged("CurrentUser")
            End If
        End Set
    End Property

    Private _Params As SocialMediaPostParams
    Public Property Params() As SocialMediaPostParams
        Get
            Return _Params
        End Get
        Set(ByVal value As SocialMediaPostParams)
            If _Params Is Nothing OrElse Not _Params.Equals(value) Then
                _Params = value
                NotifyPropertyChanged("Params")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Holds the user's choices. The nullable flags let a checkbox be left unset; ReturnPost treats
    ''' an unset flag as False.
    ''' </summary>
    Public Class SocialMediaPostParams

        Private _PostToFacebook As Boolean?
        Public Property PostToFacebook() As Boolean?
            Get
                Return _PostToFacebook
            End Get
            Set(ByVal value As Boolean?)
                _PostToFacebook = value
            End Set
        End Property

        Private _PostToTwitter As Boolean?
        Public Property PostToTwitter() As Boolean?
            Get
                Return _PostToTwitter
            End Get
            Set(ByVal value As Boolean?)
                _PostToTwitter = value
            End Set
        End Property

        Private _MessageToPost As String
        Public Property MessageToPost() As String
            Get
                Return _MessageToPost
            End Get
            Set(ByVal value As String)
                _MessageToPost = value
            End Set
        End Property

        Private Shared _MaxMessageLength As Integer = 254 ' Obviously Twitter is 140 characters, which might be hard to fit in everything. However, it will also post to Facebook, which appears to allow 255 - so shorten for Twitter, and make do

        ''' <summary>
        ''' Shared, so every instance and MessageCharsLeft's initial value use the same 254 limit.
        ''' </summary>
        Public Shared ReadOnly Property MaxMessageLength() As Integer
            Get
                ' Announce the maximum message length
                Return _MaxMessageLength
            End Get
        End Property

    End Class ' Class SocialMediaPostParams

    ''' <summary>
    ''' Starts at the full limit because the text box is empty when the window opens.
    ''' </summary>
    Private _MessageCharsLeft As Integer = SocialMediaPostParams.MaxMessageLength
    Public Property MessageCharsLeft() As Integer
        Get
            Return _MessageCharsLeft
        End Get
        Set(ByVal value As Integer)
            If Not _MessageCharsLeft.Equals(value) Then
                _MessageCharsLeft = value
                NotifyPropertyChanged("MessageCharsLeft")
            End If
        End Set
    End Property

#End Region ' Bindable Properties

    Private Sub SocialTextBox_TextChanged(sender As Object, e As TextChangedEventArgs) Handles SocialTextBox.TextChanged

        Dim xPostToEdit As Xceed.Wpf.Toolkit.WatermarkTextBox = TryCast(sender, Xceed.Wpf.Toolkit.WatermarkTextBox)
        If xPostToEdit IsNot Nothing Then

            ' Calculate the new message length and get things going...
            Dim iMessageLength As Integer = xPostToEdit.Text.Length
            ' The result is not clamped. For example, 200 characters gives 254 - 200 = 54, and 300
            ' characters gives -46.
            MessageCharsLeft = (SocialMediaPostParams.MaxMessageLength - iMessageLength)

        End If

    End Sub ' SocialTextBox_TextChanged

    ''' <summary>
    ''' This parameterless constructor is private, so callers have to go through the overload that
    ''' supplies the database, folder, user and parameters.
    ''' </summary>
    Private Sub New()
        InitializeComponent()
    End Sub

    Private _MyriadDatabaseBasic As MyriadDatabaseBase

    Public Sub New(databaseBasic As MyriadDatabaseBase, socialFilesLocation As String, currentUser As MyriadUser, params As SocialMediaPostParams)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _MyriadDatabaseBasic = databaseBasic
        ' Assigning through the property, not the field, makes its setter read the folder's .txt
        ' names into SocialFiles.
        Me.SocialFilesLocation = socialFilesLocation
        ' A missing params object is replaced with an empty one, so ReturnPost can read Params
        ' without a null check.
        If params Is Nothing Then
            params = New SocialMediaPostParams()
        End If
        Me.Params = params
        Me.CurrentUser = currentUser

    End Sub

    Private Sub Show()
        MyBase.Show()
    End Sub

    ''' <summary>
    ''' The command's MediaItemViewModel parameter is ignored. ReturnPost takes no arguments, so it
    ''' is bound through VB's relaxed delegate conversion.
    ''' </summary>
    Private _ReturnPostCommand As New Prism.Commands.DelegateCommand(Of MediaItemViewModel)(AddressOf ReturnPost)
    Public ReadOnly Property ReturnPostCommand() As Prism.Commands.DelegateCommand(Of MediaItemViewModel)
        Get
            Return _ReturnPostCommand
        End Get
    End Property

    ''' <summary>
    ''' Validates the message and the chosen networks, then records tracking data. It sets
    ''' DialogResult only when both checks pass, so a failed check leaves the dialog open.
    ''' </summary>
    Private Sub ReturnPost()

        Dim _Params = Me.Params
        ' Make sure there is a message and at least one network to post it to
        If String.IsNullOrWhiteSpace(Me.Params.MessageToPost) Then
            MessageBox.Show("You must enter a message to Post to the Social Media networks!", ___BRGeneral.GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return
        ElseIf ((If(_Params.PostToFacebook, False) = False) And (If(_Params.PostToTwitter, False) = False)) Then
            MessageBox.Show("You must select at least one Social Media network to post this message to!", ___BRGeneral.GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return
        End If

        ' Track that Ok was clicked and a few other things in the Options collection
        Dim thisOptions As New Dictionary(Of String, String) _
             From {{"postToFacebook", _Params.PostToFacebook.ToString}, {"postToTwitter", _Params.PostToTwitter.ToString}}

        ' Only the message length is recorded as a metric, not the message text.
        Dim metrics As New Dictionary(Of String, Double)()
        If _Params.MessageToPost > "" Then
            metrics.Add("postLength", _Params.MessageToPost.Length)
        End If

        Me._WindowWatcher.TrackEvent("ReturnPost", thisOptions, metrics)

        Me._WindowWatcher.UserClickedOk()

        ' Only the local reference is cleared here. Me.Params still holds the entered values, so
        ' the caller can read them after the dialog returns.
        _Params = Nothing

        ' Setting DialogResult to True closes a window opened with ShowDialog and makes ShowDialog
        ' return True.
        Me.DialogResult = True

    End Sub

    Private Sub MediaLibraryWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' WPF formats bound values as en-US by default. Taking the thread's culture makes numbers
        ' and dates follow the user's regional settings.
        Me.Language = System.Windows.Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)
    End Sub

#Region "SocialFiles"

    Private _SocialFilesLocation As String
    Public Property SocialFilesLocation() As String
        Get
            Return _SocialFilesLocation
        End Get
        Set(ByVal value As String)
            ' The file list is read again only when the folder actually changes. Its change notice
            ' is raised before the location's own notice.
            If (_SocialFilesLocation Is Nothing OrElse Not _SocialFilesLocation.Equals(value)) Then
                _SocialFilesLocation = value
                SocialFiles = ReadSocialFiles()
                NotifyPropertyChanged("SocialFilesLocation")
            End If
        End Set
    End Property

    Private _SocialFiles As List(Of String)
    Public Property SocialFiles() As List(Of String)
        Get
            ' Loads lazily. While the location is blank the read returns Nothing, so each get
            ' tries again.
            If _SocialFiles Is Nothing Then
                _SocialFiles = ReadSocialFiles()
            End If
            Return _SocialFiles
        End Get
        Set(ByVal value As List(Of String))
            ' This is reference equality on the list, so any new list instance is stored and
            ' announced.
            If (_SocialFiles Is Nothing OrElse Not _SocialFiles.Equals(value)) Then
                _SocialFiles = value
                NotifyPropertyChanged("SocialFiles")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Lists the .txt files directly inside the folder, without subfolders. When files exist it
    ''' returns their names without the directory path.
    ''' </summary>
    Private Function ReadSocialFiles() As List(Of String)

        Try
            ' A blank or missing location gives Nothing rather than searching the current
            ' directory.
            If String.IsNullOrWhiteSpace(_SocialFilesLocation) Then
                Return Nothing
            End If

            Dim SocialFilesList = Directory.EnumerateFiles(_SocialFilesLocation, "*.txt", SearchOption.TopDirectoryOnly)
            If (SocialFilesList.Any()) Then
                SocialFilesList = (From f In SocialFilesList Select Path.GetFileName(f)).ToList
            End If

            Return SocialFilesList

        Catch ex As Exception

            ' Any failure, such as a missing folder or denied access, is reported to the bindings
            ' as Nothing instead of being raised.
            Return Nothing

        End Try

    End Function

    Private _InsertSocialFileCommand As New Prism.Commands.DelegateCommand(Of String)(AddressOf ExecuteInsertSocialFile)
    Public ReadOnly Property InsertSocialFileCommand() As Prism.Commands.DelegateCommand(Of String)
        Get
            Return _InsertSocialFileCommand
        End Get
    End Property

    Private Sub ExecuteInsertSocialFile(arg As String)

        ' A blank file name does nothing rather than inserting empty angle brackets.
        If String.IsNullOrWhiteSpace(arg) Then
            ' nothing to do - bail
            Return
        End If

        ' Insert the specified SocialFile in the Social Message Text Box
        SocialTextBox.SelectedText = "<" & arg & ">"

    End Sub ' ExecuteInsertSocialFile

#End Region '  SocialFiles

#Region "SocialStrings"

    Private _SocialStrings As List(Of SocialString)
    Public Property SocialStrings() As List(Of SocialString)
        Get
            ' Built on first read only. The setter can replace the list afterwards.
            If _SocialStrings Is Nothing Then
                FillSocialStrings()
            End If
            Return _SocialStrings
        End Get
        Set(ByVal value As List(Of SocialString))
            If _SocialStrings Is Nothing OrElse Not _SocialStrings.Equals(value) Then
                _SocialStrings = value
                NotifyPropertyChanged("SocialStrings")
            End If
        End Set
    End Property

    Public Class SocialString
        Public Property StringToAdd As String
        Public Property Caption As String

        Public Sub New(stringToAdd As String, caption As String)
            Me.StringToAdd = stringToAdd
            Me.Caption = caption
        End Sub ' SocialString

    End Class

    ''' <summary>
    ''' Lists the fixed placeholder tokens and their captions that the user can insert. The text box
    ''' inserts these tokens as plain text.
    ''' </summary>
    Private Sub FillSocialStrings()

        Dim thisStrings As New List(Of SocialString)

        thisStrings.Add(New SocialString("<OCP_SPECIAL_PRESENTERFULLNAME>", "Current Presenter name"))
        thisStrings.Add(New SocialString("<OCP_SPECIAL_PRESENTERLOGINNAME>", "Current Presenter Login name"))
        thisStrings.Add(New SocialString("<OCP_SPECIAL_SHOWREFERENCE>", "Current Show Clock name"))
        thisStrings.Add(New SocialString("<OCP_SPECIAL_SHOWTITLE>", "Current Show Title"))
        thisStrings.Add(New SocialString("<OCP_SPECIAL_NOWHOUR12>", "Current hour in 12 hour format"))
        thisStrings.Add(New SocialString("<OCP_SPECIAL_NOWHOUR24>", "Current hour in 24 hour format"))
        thisStrings.Add(New SocialString("<OCP_SPECIAL_NOW_H>", "Current hour"))
        thisStrings.Add(New SocialString("<OCP_SPECIAL_NOW_HH>", "Current hour with leading zero"))
        thisStrings.Add(New SocialString("<OCP_SPECIAL_NEXTHOUR12>", "Next hour in 12 hour format"))
        thisStrings.Add(New SocialString("<OCP_SPECIAL_NEXTHOUR24>", "Next hour in 24 hour format"))
        thisStrings.Add(New SocialString("<OCP_SPECIAL_NEXT_H>", "Next hour"))
        thisStrings.Add(New SocialString("<OCP_SPECIAL_NEXT_HH>", "Next hour with leading zero"))

        ' The field is assigned directly, so no PropertyChanged is raised. The getter that calls
        ' this method returns the list itself.
        _SocialStrings = thisStrings

    End Sub

    Private _InsertSocialStringCommand As New Prism.Commands.DelegateCommand(Of SocialString)(AddressOf ExecuteInsertSocialString)
    Public ReadOnly Property InsertSocialStringCommand() As Prism.Commands.DelegateCommand(Of SocialString)
        Get
            Return _InsertSocialStringCommand
        End Get
    End Property

    Private Sub ExecuteInsertSocialString(arg As SocialString)

        ' The null-conditional makes a missing argument fall into the same early return as a blank
        ' token.
        If String.IsNullOrWhiteSpace(arg?.StringToAdd) Then
            ' nothing to do - bail
            Return
        End If

        ' Insert the specified SocialString in the Social message
        SocialTextBox.SelectedText = arg.StringToAdd

    End Sub ' ExecuteInsertSocialString

#End Region '  SocialStrings

End Class ' SocialMediaMessageWindow
