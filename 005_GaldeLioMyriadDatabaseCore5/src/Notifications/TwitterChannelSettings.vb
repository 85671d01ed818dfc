' Holds the token and secret for a Twitter channel and reports whether it looks configured.
Namespace Notifications

  Public Class TwitterChannelSettings
    Inherits ChannelSettingsBase

#Region "Private Variables"
    ''' <summary>
    ''' Neither setter raises a change notification; only the stored value changes.
    ''' </summary>
    Private _AuthorizationToken As String
    Private _AuthorizationSecret As String
#End Region

#Region "Constructor"
    ''' <summary>
    ''' Both values start empty, so a new instance summarises as not configured.
    ''' </summary>
    Public Sub New()
      'base new already Called
      Me.AuthorizationToken = ""
      Me.AuthorizationSecret = ""
    End Sub

#End Region

#Region "Public Properties"
    ''' <summary>
    ''' Gets/Sets the Bearer/Auth Token
    ''' </summary>
    ''' <returns></returns>
    Public Property AuthorizationToken As String
      Get
        Return _AuthorizationToken
      End Get
      Set(value As String)
        _AuthorizationToken = value

      End Set
    End Property

    ''' <summary>
    ''' Gets/Sets the Auth Secret
    ''' </summary>
    ''' <returns></returns>
    Public Property AuthorizationSecret As String
      Get
        Return _AuthorizationSecret
      End Get
      Set(value As String)
        _AuthorizationSecret = value

      End Set
    End Property

    ''' <summary>
    ''' Only the token decides the text: a blank or whitespace token gives "Not
    ''' authorised/configured", and anything else gives "Authorised", whatever the secret holds.
    ''' </summary>
    Public Overrides ReadOnly Property Summary As String
      Get
        If String.IsNullOrWhiteSpace(AuthorizationToken) Then
          Return "Not authorised/configured"
        Else
          Return "Authorised"
        End If
      End Get
    End Property


#End Region

#Region "Public Methods"

#End Region

#Region "Protected Methods"

#End Region

  End Class

End Namespace
