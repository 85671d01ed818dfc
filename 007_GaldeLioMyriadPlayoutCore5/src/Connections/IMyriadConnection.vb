Imports GaldeLio.MyriadCore5.Connections
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.Stations.Settings.Connections
Imports System.ComponentModel

Namespace Connections
''' <summary>
''' Represents a connection between MyriadPlayout and a server
''' </summary>
Public Interface IMyriadConnection
    ''' <summary>
    ''' Identifies the type of the connection
    ''' </summary>
    ReadOnly Property ConnectionType As ConnectionTypeEnum

    ''' <summary>
    ''' Provides the connectin settings
    ''' </summary>
    Property Settings As SettingsBase

    ''' <summary>
    ''' Returns true if this connection performs just the basic playout task (no live functions)
    ''' </summary>
    ReadOnly Property IsBasicConnection As Boolean

    ''' <summary>
    ''' Provides server information
    ''' </summary>
    ReadOnly Property ServerInformation As String

    ''' <summary>
    ''' Provides the OnAirControl entry associated with this connection
    ''' </summary>
    Property OnAirControl As OnAirControl

    ''' <summary>
    ''' Provides the User entry associated with this connection
    ''' </summary>
    Property CurrentUser As MyriadUser

    ''' <summary>
    ''' Sends everything contained in the stage to the server
    ''' </summary>
    ''' <remarks>Replacement for SendEverything</remarks>
    Function SendAllInfoAsync() As Task

    ''' <summary>
    ''' Sends current active show information to the server
    ''' </summary>
    Function SendCurrentShowInfoAsync() As Task(Of Boolean)

    ''' <summary>
    ''' Sends the current log items to the server
    ''' </summary>
    Function SendCurrentAndNextLogItemsAsync() As Task

    ''' <summary>
    ''' Sends a message to social media
    ''' </summary>
    Function SendSocialMessageAsync(reference As String, message As String, source As SendSocialMessageSourceEnum) As Task(Of Boolean)

    ''' <summary>
    ''' Requests a connection to a server
    ''' </summary>
    Function RequestConnection(silentMode As Boolean) As Boolean

    ''' <summary>
    ''' Releases a connection to a server
    ''' </summary>
    Function ReleaseConnectionAsync(reason As OnAirControl.ReleaseReasonEnum) As Task

    ''' <summary>
    ''' Indicates that the connection request state has changed
    ''' </summary>
    ''' <remarks>Also raised as a result of the connection state changing</remarks>
    Event IsConnectionRequestedChangedEvent(sender As MyriadConnectionBase)

    ''' <summary>
    ''' Indicates that the connection state has changed
    ''' </summary>
    Event IsConnectedChangedEvent(sender As MyriadConnectionBase)

    ''' <summary>
    ''' Indicates that the connection status has changed
    ''' </summary>
    ReadOnly Property ConnectionStatus As StatusEnum

    ''' <summary>
    ''' Provides the status text
    ''' </summary>
    ReadOnly Property StatusCaption As String

    ''' <summary>
    ''' Indicates that the connection status has changed
    ''' </summary>
    Event ConnectionStatusChangedEvent(sender As MyriadConnectionBase, newStatus As StatusEnum)

    ''' <summary>
    ''' Each member has an explicit value, so renumbering or reordering changes what any stored or
    ''' cast status means. The Description text is the wording shown to users, not the member name.
    ''' </summary>
    Enum StatusEnum
        ''' <summary>
        ''' Zero is the default for an unset StatusEnum, so a status that was never assigned reads
        ''' as "Not connected".
        ''' </summary>
        <Description("Not connected")> None = 0
        <Description("Connecting")> ConnectionRequested = 1
        <Description("OK")> IsConnected = 2
        ''' <summary>
        ''' ConnectedWithIssue is a separate value from IsConnected, so a test for IsConnected alone
        ''' does not match a connection that is up with an issue.
        ''' </summary>
        <Description("Connected with issue")> ConnectedWithIssue = 3
    End Enum

    ''' <summary>
    ''' Closes the connection
    ''' </summary>
    Function ShutdownAsync() As Task
End Interface

''' <summary>
''' Specifies the source of the SendSocialMessage request
''' </summary>
Public Enum SendSocialMessageSourceEnum
    ''' <summary>
    ''' Provided manually - such as by clicking on a ribbon
    ''' </summary>
    Manual

    ''' <summary>
    ''' Provided from the QAE or something similar
    ''' </summary>
    QAE
End Enum
End Namespace
