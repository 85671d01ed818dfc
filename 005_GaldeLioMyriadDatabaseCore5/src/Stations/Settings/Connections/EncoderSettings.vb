' Settings for an encoder connection, kept as a SettingsBase subclass that adds encoder control
' and now-playing flags to the shared external reference. As with the other connection types, only
' the type-specific values are saved to and restored from a JSON string, through a private
' structure. The encoder-control value is held in that structure as text, so that a missing key
' can be told apart from an explicit False. The constructor gives a new object the reference
' "Encoder1", which GetSettingsErrors then accepts as filled in.
Imports GaldeLio.MyriadCore5.Connections
Imports EnumFunctions
Imports Newtonsoft.Json
Imports System.ComponentModel

Namespace Stations.Settings.Connections


    ''' <summary>
    ''' Settings for a BRX/BRDT Encoder Connection
    ''' </summary>
    Public Class EncoderSettings
        Inherits SettingsBase

        Public Overrides ReadOnly Property ConnectionType As ConnectionTypeEnum
            Get
                Return _ConnectionType
            End Get
        End Property

        Private _ConnectionType As ConnectionTypeEnum = ConnectionTypeEnum.Encoder

        ''' <summary>
        ''' The Boolean flag is converted to the text "True" or "False" when it is assigned to the
        ''' string field of the structure.
        ''' </summary>
        Public Overrides Function GetSettingsString() As String

            Dim settings As New InternalSettings With {
                    .ExternalReference = ExternalReference,
                    .AllowEncoderControl = AllowEncoderControl,
                    .SendNowPlayingInformation = SendNowPlayingInformation
                }

            Return JsonConvert.SerializeObject(settings)
        End Function

        ''' <summary>
        ''' Blank input returns True and changes nothing. CBool on text that is not a Boolean
        ''' throws, and the catch turns that into False before any property is set. For example,
        ''' {"AllowEncoderControl":"False"} turns control off, while a JSON string without that key
        ''' keeps the current setting.
        ''' </summary>
        Public Overrides Function SetFromSettingsString(settings As String) As Boolean
            If String.IsNullOrWhiteSpace(settings) Then
                Return True
            End If

            Try
                Dim s = JsonConvert.DeserializeObject(Of InternalSettings)(settings)

                ' A key missing from the JSON sets the structure default here (Nothing or False),
                ' overriding the class defaults, except a missing encoder-control key, which keeps
                ' the current value.
                Dim allowControl As Boolean = If(String.IsNullOrEmpty(s.AllowEncoderControl), AllowEncoderControl, CBool(s.AllowEncoderControl))
                ExternalReference = s.ExternalReference
                AllowEncoderControl = allowControl
                SendNowPlayingInformation = s.SendNowPlayingInformation

                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' AllowEncoderControl is a String so that an absent key deserializes to Nothing rather
        ''' than False.
        ''' </summary>
        Private Structure InternalSettings
            Public ExternalReference As String
            Public SendNowPlayingInformation As Boolean
            Public AllowEncoderControl As String
        End Structure

        Public Overrides Function ToString() As String
            ' Appends the external reference in brackets to the trimmed base text.
            Return MyBase.ToString.Trim &
                   String.Format(" ({0})", ExternalReference)
        End Function

        Public Overrides Function GetSettingsErrors() As String
            Dim errors As String = ""

            If String.IsNullOrEmpty(ComputerAddress) Then errors &= "No Address specified" & vbNewLine
            ' ExternalReference is declared in SettingsBase, but only this type requires it to be
            ' filled in.
            If String.IsNullOrEmpty(ExternalReference) Then errors &= "No External Reference specified" & vbNewLine

            Return errors
        End Function

        Private _SendNowPlayingInformation As Boolean = True
        Public Property SendNowPlayingInformation As Boolean
            Get
                Return _SendNowPlayingInformation
            End Get
            Set(value As Boolean)
                If Not _SendNowPlayingInformation.Equals(value) Then
                    _SendNowPlayingInformation = value
                    NotifyPropertyChanged("SendNowPlayingInformation")
                    NotifyPropertyChanged("Summary")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Defaults to True, and a saved string without the key leaves it at True.
        ''' </summary>
        Private _AllowEncoderControl As Boolean = True

        Public Property AllowEncoderControl As Boolean
            Get
                Return _AllowEncoderControl
            End Get
            Set(value As Boolean)
                If Not _AllowEncoderControl.Equals(value) Then
                    _AllowEncoderControl = value
                    NotifyPropertyChanged("AllowEncoderControl")
                    NotifyPropertyChanged("Summary")
                End If
            End Set
        End Property

        Public Overrides ReadOnly Property Summary() As String
            Get
                ' Summary mirrors ExternalReference, which is why the base setter of
                ' ExternalReference raises a Summary change.
                Return If(ExternalReference, "")
            End Get
        End Property

        Public Sub New()
            ' Writes the protected field directly instead of using the property setter, so no
            ' change notification is raised while the object is being built.
            _ExternalReference = "Encoder1"
        End Sub
    End Class
End Namespace
