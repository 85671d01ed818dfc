' Holds an email channel's server details and sender address, and builds a one-line summary of
' them for display.
Imports GaldeLio.Common5.Email

Namespace Notifications
Public Class EmailChannelSettings
    Inherits ChannelSettingsBase

    Public Property EmailServer As EmailServerDetails
        Get
            ' Lazily creates a default server, so the getter never returns Nothing, even after
            ' Nothing was assigned.
            If _EmailServer Is Nothing Then _EmailServer = New EmailServerDetails
            Return _EmailServer
        End Get
        Set(value As EmailServerDetails)
            ' Assigns and notifies when the field is null or Equals reports a different value;
            ' equal values are ignored.
            If _EmailServer Is Nothing OrElse Not _EmailServer.Equals(value) Then
                _EmailServer = value
                NotifyPropertyChanged("EmailServer")
            End If
        End Set
    End Property
    Private _EmailServer As New EmailServerDetails

    Public Property EmailSender As New EmailAddress
    Public Overrides ReadOnly Property Summary As String
        Get
            If EmailServer Is Nothing Then
                Return "Not Configured"
            Else
                With EmailServer
                    ' The null-conditional gives an empty sender in the text when EmailSender is
                    ' Nothing, producing "From  via " followed by the server address.
                    Return $"From {EmailSender?.Address} via {.ServerAddress}"
                End With
            End If
        End Get
    End Property

End Class
End Namespace
