Imports System.ComponentModel
Imports System.Net.Sockets
Imports System.Text

Namespace Library.Network
''' <summary>
''' TCP client of a network-control server (a studio system that grants one client at a time
''' control of it). Connects, reads messages that end with EndMessageCharacter (CR) and hands the
''' received text to AddToNetworkBuffer, which the protocol class overrides; sends messages with
''' the terminator added. The protocol class logs on and off and reports control through the
''' Raise… methods.
''' </summary>
Public MustInherit Class ControlClientBase
    Implements INotifyPropertyChanged

    Public Enum StatusEnum
        NotConnected = 0
        ''' <summary>The same state as NotConnected.</summary>
        Disconnected = NotConnected
        Connecting = 1
        Connected = 2
        HasControl = 3
    End Enum

    ''' <summary>How control is asked for (sent with NET_CONTROL_LOGON).</summary>
    Public Enum NetworkRequestEnum
        ''' <summary>Wait until the controller releases control.</summary>
        Polite = 0
        ''' <summary>Take control at once.</summary>
        Force = 1
        ''' <summary>Keep asking without reporting refusals.</summary>
        Silent = 2
        AllLevelsAnyTime = 3
        Immediately = Force
        TimeoutWaiting = Polite
        SystemController = Silent
    End Enum

    ''' <summary>How control is given up when another client asks (sent with NET_CONTROL_LOGON).</summary>
    Public Enum NetworkReleaseEnum
        WaitRelease = 0
        NeverRelease = 1
        ReleaseImmediately = 2
        AllLevelsAnyTime = 3
        ReleaseOnTimeout = WaitRelease
        SystemController = NeverRelease
    End Enum

    Public Class MessageEventArgs
        Inherits EventArgs
        Public Sub New(messageText As String)
            Me.MessageText = messageText
        End Sub
        Public ReadOnly Property MessageText As String
    End Class

    Public Class NetworkControlEndedEventArgs
        Inherits EventArgs
        Public Sub New(endedByClient As Boolean)
            Me.EndedByClient = endedByClient
        End Sub
        ''' <summary>True when this client gave control up, False when the server ended it.</summary>
        Public ReadOnly Property EndedByClient As Boolean
    End Class

    Public Class NetworkControlFailEventArgs
        Inherits EventArgs
        Public Sub New(reason As String, willBeGrantedLater As Boolean)
            Me.Reason = reason
            Me.WillBeGrantedLater = willBeGrantedLater
        End Sub
        Public ReadOnly Property Reason As String
        ''' <summary>True when the controller will release control later, so the client stays connected and waits.</summary>
        Public ReadOnly Property WillBeGrantedLater As Boolean
    End Class

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Event Connecting As EventHandler
    Public Event Connected As EventHandler
    Public Event Disconnected As EventHandler
    Public Event RequestingControl As EventHandler
    Public Event ControlGranted As EventHandler
    Public Event ReleasingControl As EventHandler
    Public Event ControlEnded As EventHandler(Of NetworkControlEndedEventArgs)
    Public Event ControlRefused As EventHandler(Of NetworkControlFailEventArgs)
    Public Event MessageRecieved As EventHandler(Of MessageEventArgs)
    Public Event MessageSent As EventHandler(Of MessageEventArgs)

    Protected _ConnectAsName As String = ""
    ''' <summary>Whether this client wants control; set by LogonToController and cleared by LogoffFromController.</summary>
    Protected _WantControl As Boolean

    Private ReadOnly _Lock As New Object
    Private _Client As TcpClient
    Private _Stream As NetworkStream

    Public Property EndMessageCharacter As String = vbCr
    ''' <summary>Line feeds are removed from received text before it is split into messages.</summary>
    Public Property StripLineFeeds As Boolean = True
    Public Property RequestMode As NetworkRequestEnum
    Public Property ReleaseMode As NetworkReleaseEnum

    Private _Status As StatusEnum
    Public Property Status As StatusEnum
        Get
            Return _Status
        End Get
        Protected Set(value As StatusEnum)
            If _Status = value Then Return
            _Status = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Status)))
        End Set
    End Property

    Private _ServerInformation As String = ""
    ''' <summary>What the server said about itself when it accepted the connection.</summary>
    Public Property ServerInformation As String
        Get
            Return _ServerInformation
        End Get
        Protected Set(value As String)
            _ServerInformation = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(ServerInformation)))
        End Set
    End Property

    ''' <summary>Handles received text, which may hold several messages or part of one.</summary>
    Protected MustOverride Sub AddToNetworkBuffer(newMessage As String)
    Protected MustOverride Sub DoLogonToController()
    Protected MustOverride Sub DoLogoffFromController()

    ''' <summary>
    ''' Connects to the server in the background; the protocol logs on once the server has
    ''' accepted the connection. Any earlier connection is closed first. A failure to connect is
    ''' reported unless silentMode is set.
    ''' </summary>
    Public Sub StartConnection(address As String, port As Integer, requestMode As NetworkRequestEnum, releaseMode As NetworkReleaseEnum, connectAsName As String, Optional silentMode As Boolean = False)
        CloseSocket()
        Me.RequestMode = requestMode
        Me.ReleaseMode = releaseMode
        _ConnectAsName = If(connectAsName, "")
        Status = StatusEnum.Connecting
        RaiseEvent Connecting(Me, EventArgs.Empty)
        Dim unused = ConnectAndReadAsync(address, port, silentMode)
    End Sub

    Private Async Function ConnectAndReadAsync(address As String, port As Integer, silentMode As Boolean) As Task
        Dim client As New TcpClient
        Try
            Try
                Await client.ConnectAsync(address, port)
            Catch ex As SocketException
                ___BRDebug.ReportError($"connecting to the network controller at {address}:{port}", ex, silentMode)
                Throw
            End Try
            SyncLock _Lock
                _Client = client
                _Stream = client.GetStream()
            End SyncLock
            Status = StatusEnum.Connected
            RaiseEvent Connected(Me, EventArgs.Empty)
            Dim buffer(4095) As Byte
            Dim stream = client.GetStream()
            Do
                Dim count = Await stream.ReadAsync(buffer, 0, buffer.Length)
                If count = 0 Then Exit Do
                AddToNetworkBuffer(Encoding.UTF8.GetString(buffer, 0, count))
            Loop
        Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is IO.IOException OrElse TypeOf ex Is ObjectDisposedException
            ___BRDebug.Append($"Network control connection to {address}:{port} ended: {ex.Message}", DebugMode.Normal, DebugIndent.None)
        End Try
        ' Only the connection this read belongs to is closed, not a newer one.
        SyncLock _Lock
            If _Client IsNot client AndAlso _Client IsNot Nothing Then client.Close() : Return
        End SyncLock
        ' The read ended because the server closed the connection or it failed: not the client's doing.
        CloseSocket(False)
    End Function

    ''' <summary>Gives up control (logging off when connected) and closes the connection.</summary>
    Public Function DisconnectAsync() As Task
        Return Task.Run(Sub()
                            If Status = StatusEnum.HasControl OrElse Status = StatusEnum.Connected Then LogoffFromController()
                            CloseSocket()
                        End Sub)
    End Function

    Private Sub CloseSocket(Optional endedByClient As Boolean = True)
        Dim wasConnected As Boolean
        SyncLock _Lock
            wasConnected = _Client IsNot Nothing
            _Stream = Nothing
            _Client?.Close()
            _Client = Nothing
        End SyncLock
        Dim hadControl = Status = StatusEnum.HasControl
        Status = StatusEnum.NotConnected
        If hadControl Then RaiseControlEnded(Me, New NetworkControlEndedEventArgs(endedByClient))
        If wasConnected Then RaiseEvent Disconnected(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Sends one message (the terminator is added). Only a client with control sends, unless
    ''' evenWithoutControl is set (log on and off). Returns whether it was sent.
    ''' </summary>
    Public Function SendMessage(message As String, Optional evenWithoutControl As Boolean = False) As Boolean
        If Status <> StatusEnum.HasControl AndAlso Not (evenWithoutControl AndAlso Status = StatusEnum.Connected) Then Return False
        Dim bytes = Encoding.UTF8.GetBytes(message & EndMessageCharacter)
        Try
            SyncLock _Lock
                If _Stream Is Nothing Then Return False
                _Stream.Write(bytes, 0, bytes.Length)
            End SyncLock
        Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is ObjectDisposedException
            ___BRDebug.ReportError($"sending '{message}' to the network controller", ex, True)
            Return False
        End Try
        RaiseEvent MessageSent(Me, New MessageEventArgs(message))
        Return True
    End Function

    Public Function SendMessageAsync(message As String, Optional evenWithoutControl As Boolean = False) As Task(Of Boolean)
        Return Task.Run(Function() SendMessage(message, evenWithoutControl))
    End Function

    ''' <summary>Asks the server for control.</summary>
    Public Sub LogonToController()
        _WantControl = True
        RaiseEvent RequestingControl(Me, EventArgs.Empty)
        DoLogonToController()
    End Sub

    ''' <summary>Gives control back to the server.</summary>
    Public Sub LogoffFromController()
        _WantControl = False
        RaiseEvent ReleasingControl(Me, EventArgs.Empty)
        DoLogoffFromController()
    End Sub

    Protected Sub RaiseControlGranted(sender As Object, e As EventArgs)
        RaiseEvent ControlGranted(sender, If(e, EventArgs.Empty))
    End Sub

    Protected Sub RaiseControlEnded(sender As Object, e As NetworkControlEndedEventArgs)
        RaiseEvent ControlEnded(sender, e)
    End Sub

    Protected Sub RaiseControlRefused(sender As Object, e As NetworkControlFailEventArgs)
        RaiseEvent ControlRefused(sender, e)
    End Sub

    Protected Sub RaiseMessageRecieved(sender As Object, e As MessageEventArgs)
        RaiseEvent MessageRecieved(sender, e)
    End Sub
End Class
End Namespace
