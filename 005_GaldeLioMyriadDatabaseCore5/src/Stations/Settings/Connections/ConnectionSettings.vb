' Holds the OCP-5 connection settings type and a factory that builds the right settings object for
' a connection type. Ocp5Settings adds a station reference and two flags to the common fields of
' SettingsBase, and saves only those three values as a JSON string through a private structure.
' SetFromSettingsString reads that string back, and GetSettingsErrors reports the fields that must
' be filled before the connection can be used. The factory creates a settings object with its
' class defaults, then applies a saved string when one is given.
Option Infer On

Imports GaldeLio.MyriadCore5.Connections
Imports EnumFunctions
Imports Newtonsoft.Json
Imports System.ComponentModel

Namespace Stations.Settings.Connections

#Region "Public Classes"

    ''' <summary>
    ''' Settings for an OCP-5-style Connection
    ''' </summary>
    Public Class Ocp5Settings
        Inherits SettingsBase

        ''' <summary>
        ''' Fixed at OCP_5. Nothing in this class assigns it again, so ConnectionType always reports
        ''' OCP-5.
        ''' </summary>
        Private _ConnectionType As ConnectionTypeEnum = ConnectionTypeEnum.OCP_5

        Public Overrides ReadOnly Property ConnectionType As ConnectionTypeEnum
            Get
                Return _ConnectionType
            End Get
        End Property

        ''' <summary>
        ''' Only the three OCP-specific values go into the string. Address, port, description and
        ''' enabled state live in SettingsBase and are not part of it.
        ''' </summary>
        Public Overrides Function GetSettingsString() As String
            Dim settings As New InternalSettings With {
                    .StationReference = StationReference,
                    .SendNowPlayingInformation = SendNowPlayingInformation,
                    .ShowOCPWarnings = ShowOCPWarnings
                }

            Return JsonConvert.SerializeObject(settings)
        End Function

        ''' <summary>
        ''' An empty or whitespace string counts as success and leaves every value unchanged. A
        ''' parse failure returns False before any property is touched. A key missing from the JSON
        ''' gives the structure default (Nothing or False), which replaces the current value.
        ''' </summary>
        Public Overrides Function SetFromSettingsString(settings As String) As Boolean
            If String.IsNullOrWhiteSpace(settings) Then
                Return True
            End If

            Try
                Dim s = JsonConvert.DeserializeObject(Of InternalSettings)(settings)

                StationReference = s.StationReference
                SendNowPlayingInformation = s.SendNowPlayingInformation
                ShowOCPWarnings = s.ShowOCPWarnings

                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Overrides Function ToString() As String
            ' The base text is trimmed so that an empty description leaves no trailing space
            ' before the appended part. For example, the defaults give the base text followed by "
            ' ('StationId0' on localhost)".
            Return MyBase.ToString.Trim &
                   String.Format(" ('{0}' on {1})", StationReference, ComputerAddress)
        End Function

        ''' <summary>
        ''' Returns an empty string when nothing is missing. Each problem adds its own line, and the
        ''' settings window treats any non-empty result as a reason to keep the dialog open.
        ''' </summary>
        Public Overrides Function GetSettingsErrors() As String
            Dim errors As String = ""

            If String.IsNullOrEmpty(ComputerAddress) Then errors &= "No Address specified" & vbNewLine
            If String.IsNullOrEmpty(StationReference) Then errors &= "No Station Reference specified" & vbNewLine

            Return errors
        End Function

        Private _StationReference As String = "StationId0"
        Public Property StationReference As String
            Get
                Return _StationReference
            End Get
            Set(value As String)
                ' When the current value is Nothing, Equals cannot be called on it, so the new
                ' value is always stored and both notifications are raised.
                If _StationReference Is Nothing OrElse Not _StationReference.Equals(value) Then
                    _StationReference = value
                    NotifyPropertyChanged("StationReference")
                    ' Summary is built from StationReference, so bound views of the summary must
                    ' be refreshed as well.
                    NotifyPropertyChanged("Summary")
                End If
            End Set
        End Property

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

        Private _ShowOCPWarnings As Boolean = False
        Public Property ShowOCPWarnings As Boolean
            Get
                Return _ShowOCPWarnings
            End Get
            Set(value As Boolean)
                If Not _ShowOCPWarnings.Equals(value) Then
                    _ShowOCPWarnings = value
                    NotifyPropertyChanged("ShowOCPWarnings")
                End If
            End Set
        End Property

        Public Overrides ReadOnly Property Summary As String
            Get
                ' A Nothing reference shows as an empty summary instead of Nothing.
                Return If(StationReference, "")
            End Get
        End Property

        ''' <summary>
        ''' The field names here become the JSON keys, so renaming one makes strings saved earlier
        ''' lose that value on load.
        ''' </summary>
        Private Structure InternalSettings
            Public StationReference As String
            Public SendNowPlayingInformation As Boolean
            Public ShowOCPWarnings As Boolean
        End Structure
    End Class

    ''' <summary>
    ''' Class for generating ConnectionSettings objects with the right defaults
    ''' </summary>
    Public Class Factory

        ''' <summary>
        ''' Any connection type other than Encoder and OCP_5 returns Nothing. The saved string is
        ''' applied only when it is non-empty. Its Boolean result is ignored, so a string that does
        ''' not parse leaves the class defaults in place.
        ''' </summary>
        Public Shared Function GetNewConnectionSettings(connectionType As ConnectionTypeEnum,
                                                        settings As String) As SettingsBase

            Select Case connectionType
                Case ConnectionTypeEnum.Encoder
                    Dim s As New EncoderSettings

                    If settings > "" Then s.SetFromSettingsString(settings)

                    Return s
                Case ConnectionTypeEnum.OCP_5
                    Dim s As New Ocp5Settings

                    If settings > "" Then s.SetFromSettingsString(settings)

                    Return s
                Case Else
                    Return Nothing
            End Select
        End Function

    End Class
#End Region

End Namespace
