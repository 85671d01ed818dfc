' Presents one media jump item to WPF bindings, adding whether it has an image and the image
' itself, looked up in application resources by the item's ImageKey. The item's own change events
' are watched so that an ImageKey change re-raises HasImage and Image, and replacing the item
' raises all three properties.
Imports System.Windows
Imports GaldeLio.MyriadCore5.Media.Jump
Imports GaldeLio.MyriadCore5.Services.Telemetry
Imports GaldeLio.MyriadPlayoutCore5.Telemetry
Imports GaldeLio.MyriadDatabaseCore5.Extensions
Imports System.ComponentModel
Imports GaldeLio.MyriadCore5.Media
Imports System.Windows.Media.Imaging

Namespace Media.Jump
    Public Class MediaJumpItemViewModel
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

        ''' <summary>
        ''' Because the field is WithEvents, each assignment unhooks the old item and hooks the new
        ''' one, so only the current item's changes are relayed.
        ''' </summary>
        Private WithEvents _JumpItem As MediaItemJump
        Private Sub _JumpItem_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _JumpItem.PropertyChanged
            ' Other property changes on the item are not forwarded.
            If e.PropertyName = NameOf(MediaItemJump.ImageKey) Then
                NotifyPropertyChanged(NameOf(HasImage))
                NotifyPropertyChanged(NameOf(Image))
            End If
        End Sub

        Public Property JumpItem As MediaItemJump
            Get
                Return _JumpItem
            End Get
            Set(value As MediaItemJump)
                ' While no item is held, any value is stored and announced, even Nothing; after
                ' that an equal item is ignored.
                If _JumpItem Is Nothing OrElse Not _JumpItem.Equals(value) Then
                    _JumpItem = value
                    NotifyPropertyChanged(NameOf(JumpItem))
                    NotifyPropertyChanged(NameOf(HasImage))
                    NotifyPropertyChanged(NameOf(Image))
                End If
            End Set
        End Property

        Public ReadOnly Property HasImage As Boolean
            Get
                Return Not String.IsNullOrWhiteSpace(_JumpItem?.ImageKey)
            End Get
        End Property

        Public ReadOnly Property Image As BitmapImage
            Get
                If String.IsNullOrEmpty(_JumpItem?.ImageKey) Then Return Nothing
                Try
                    ' Any exception from the lookup yields Nothing, so the binding simply shows no
                    ' image.
                    Return Application.Current.FindResource(Of BitmapImage)(_JumpItem?.ImageKey)
                Catch ex As Exception
                    Return Nothing
                End Try
            End Get
        End Property

        ''' <summary>
        ''' JumpItem stays Nothing, so HasImage is False and Image is Nothing until an item is set.
        ''' </summary>
        Public Sub New()

        End Sub

        Public Sub New(jumpItem As MediaItemJump)
            Me.JumpItem = jumpItem
        End Sub

        Public Sub New(mediaId As Integer, caption As String, imageKey As String)
            Me.JumpItem = New MediaItemJump(mediaId, caption, imageKey)
        End Sub


    End Class
End Namespace
