' A dialog where the user builds a positive media id one digit at a time, from digit buttons bound
' to the shared routed commands or from top-row and numeric keypad keys, can drop the last digit,
' or can ask the MyriadMedia object for the next free id. Every change goes through the MediaId
' setter, which raises PropertyChanged and then the optional SelectionChangedCallback, so the
' owner can follow the entry as it is typed. The digit count is capped by MaxMediaIdLength, read
' from the database settings in the constructor. OK sets DialogResult to True and is enabled only
' while the id is above zero, and disposing drops the callback.
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.MyriadDatabaseCore5
Imports Prism.Commands
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class JumpToMediaWindow
    Inherits Window
    Implements IDisposable
    Implements INotifyPropertyChanged

    Private ReadOnly _WindowWatcher = New WindowWatcher(Me)
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Public Delegate Sub SelectionChangedCallbackDelegate(ByVal currentMediaId As Integer)
    Private _SelectionChangedCallback As SelectionChangedCallbackDelegate
    Public Property SelectionChangedCallback As SelectionChangedCallbackDelegate
        Get
            Return _SelectionChangedCallback
        End Get
        Set(value As SelectionChangedCallbackDelegate)
            _SelectionChangedCallback = value
        End Set
    End Property

    Private _MyriadMedia As MyriadMedia
    Private _MediaId As Integer = 0
    Public Property MediaId As Integer
        Get
            Return _MediaId
        End Get
        Set(value As Integer)
            If value <> _MediaId Then
                _MediaId = value
                NotifyPropertyChanged("MediaId")

                ' The callback runs only when the value really changes, and only after
                ' PropertyChanged, so a listener that reads the binding sees the new id.
                If _SelectionChangedCallback IsNot Nothing Then _SelectionChangedCallback.Invoke(_MediaId)
            End If
        End Set
    End Property

    Private _InitialFindFromMediaId As Integer = 0
    Private _MaxMediaIdLength As Short = 8
    Public Property MaxMediaIdLength As Short
        Get
            Return _MaxMediaIdLength
        End Get
        Set(value As Short)
            If value <> _MaxMediaIdLength Then
                _MaxMediaIdLength = value
                NotifyPropertyChanged("MaxMediaIdLength")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The callback field is still empty at this point, so setting an initial value here notifies
    ''' bindings but never calls back into the owner; a value of zero or less leaves MediaId at 0.
    ''' </summary>
    Public Sub New(ByVal initialValue As Integer, ByVal initialFindFromMediaId As Integer, ByVal myriadMedia As MyriadMedia)
        InitializeComponent()

        _MyriadMedia = myriadMedia
        _InitialFindFromMediaId = initialFindFromMediaId

        If initialValue > 0 Then MediaId = initialValue
        MaxMediaIdLength = myriadMedia.MyriadDatabase.DatabaseSettings.MaximumMediaReferenceLength
    End Sub

    Shared Property OkCommand As Object = New RoutedCommand
    Private Sub OkCommand_Executed(sender As Object, e As Input.ExecutedRoutedEventArgs)
        DialogResult = True
    End Sub
    Private Sub OkCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = _MediaId > 0
    End Sub

    Shared Property AddNumberCommand As Object = New RoutedCommand
    Private Sub AddNumber_Executed(sender As Object, e As Input.ExecutedRoutedEventArgs)
        Dim clickedButton As Button = TryCast(e.Source, Button)
        ' Concatenation builds a string that is converted back to Integer, e.g. MediaId 12 and
        ' button "3" gives "123" and then 123; a MediaId of 0 followed by "5" gives "05" and then
        ' 5.
        If clickedButton IsNot Nothing Then MediaId = _MediaId & clickedButton.Content.ToString()
    End Sub
    Private Sub AddNumber_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        If e.Source Is zeroButton Then
            e.CanExecute = _MediaId.ToString.Length < _MaxMediaIdLength And _MediaId.ToString.Length > 0
        Else
            ' Length is counted on the id's text, so 0 already counts as one digit; with a limit
            ' of 8, an id of 1234567 still takes one more digit and 12345678 takes none.
            e.CanExecute = _MediaId.ToString.Length < _MaxMediaIdLength
        End If
    End Sub

    Shared Property DeleteNumberCommand As Object = New RoutedCommand
    Private Sub DeleteNumberCommand_Executed(sender As Object, e As Input.ExecutedRoutedEventArgs)
        ' Cuts the last character and parses the rest, e.g. 123 becomes "12" and then 12; Val's
        ' Double result is narrowed back to Integer by the setter.
        MediaId = Val(_MediaId.ToString.Remove(_MediaId.ToString.Length - 1))
    End Sub
    Private Sub DeleteNumberCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = _MediaId.ToString.Length > 0
    End Sub

    Private _FindNextAvailableCommand As New DelegateCommand(AddressOf ExecuteFindNextAvailable)
    Public ReadOnly Property FindNextAvailableCommand As DelegateCommand
        Get
            Return _FindNextAvailableCommand
        End Get
    End Property
    ''' <summary>
    ''' The search starts one above the current id, or one above the id given at construction while
    ''' nothing has been typed, e.g. MediaId 500 asks ReadFirstAvailableId(501, False); a result
    ''' that IsMediaIdValid rejects leaves MediaId unchanged.
    ''' </summary>
    Private Sub ExecuteFindNextAvailable()
        If _MyriadMedia Is Nothing Then Exit Sub
        Dim jumpToMediaId As Integer = _InitialFindFromMediaId
        If _MediaId > 0 Then jumpToMediaId = _MediaId
        Dim foundMediaId As Integer = _MyriadMedia.ReadFirstAvailableId(jumpToMediaId + 1, False)
        If _MyriadMedia.IsMediaIdValid(foundMediaId) Then MediaId = foundMediaId
    End Sub

    Private Sub JumpToMediaWindow_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        Select Case e.Key
            ' e.Handled is set even when the digit is refused, so digit keys never reach other
            ' controls; the digit comes from the key's offset from D0, e.g. Key.D7 - Key.D0 = 7.
            Case Key.D0 To Key.D9
                e.Handled = True
                If _MediaId.ToString.Length < _MaxMediaIdLength AndAlso Not (e.Key = Key.D0 And _MediaId.ToString.Length = 0) Then MediaId = _MediaId & (e.Key - Key.D0).ToString
            ' Same rules as the top-row keys, offset from NumPad0 instead.
            Case Key.NumPad0 To Key.NumPad9
                e.Handled = True
                If _MediaId.ToString.Length < _MaxMediaIdLength AndAlso Not (e.Key = Key.NumPad0 And _MediaId.ToString.Length = 0) Then MediaId = _MediaId & (e.Key - Key.NumPad0).ToString
        End Select
    End Sub

#Region "IDisposable Support"
    Private _DisposedValue As Boolean ' To detect redundant calls
    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me._DisposedValue Then
            ' Clearing the callback stops the window from calling its owner after disposal; later
            ' calls do nothing more because of the flag.
            If disposing Then
                _SelectionChangedCallback = Nothing
            End If
        End If
        Me._DisposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region


End Class
