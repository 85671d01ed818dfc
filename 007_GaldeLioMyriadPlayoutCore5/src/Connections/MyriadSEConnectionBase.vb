' Wraps a ControlClient4 network link to a remote Myriad studio: it opens the link, tracks whether
' control is held, and sends show, presenter, log and social messages. RequestConnection validates
' the settings, chooses request and release modes from the on-air lock level and starts the
' client. The client's events then drive the IsConnected flag and the subclass hooks.
' ControlGranted pushes the current show and log state once control arrives. Every outgoing
' message goes through one shared single-slot semaphore, so only one send runs at a time.
Imports System.Threading
Imports System.Threading.Tasks
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.Stations
Imports GaldeLio.Network5

Namespace Connections
    ''' <summary>
    ''' Subclasses must implement DoProcessRecievedMessageWork and can override the granted and
    ''' ended hooks; they may also replace the request and release modes.
    ''' </summary>
    Public MustInherit Class MyriadSEConnectionBase
        Inherits MyriadConnectionBase
        ''' <summary>
        ''' Raised for every incoming client message, after the subclass has processed it.
        ''' </summary>
        Public Event MessageRecievedEvent(sender As MyriadSEConnectionBase, message As String)

        ''' <summary>
        ''' Initial count of 1, so each send method waits for the previous one to finish before
        ''' using _Connection. Each method has its own timeout, and a timed-out wait skips the send
        ''' and returns False.
        ''' </summary>
        Private _SendInProgressSemaphore As New SemaphoreSlim(1)

        ''' <summary>
        ''' Both modes default to SystemController and keep their last values when RequestConnection
        ''' runs without an OnAirControl.
        ''' </summary>
        Protected _RequestMode As ControlClientBase.NetworkRequestEnum = ControlClientBase.NetworkRequestEnum.SystemController
        Protected _ReleaseMode As ControlClientBase.NetworkReleaseEnum = ControlClientBase.NetworkReleaseEnum.SystemController

        ''' <summary>
        ''' Lets subclasses raise MessageRecievedEvent with this instance as sender.
        ''' </summary>
        Protected Sub MessageRecievedFromNetwork(message As String)
            RaiseEvent MessageRecievedEvent(Me, message)
        End Sub

        ''' <summary>
        ''' Created in the constructor and bound to ToggleControlAsync; its typed parameter is not
        ''' used by the handler.
        ''' </summary>
        Public Property ToggleControlCommand As Prism.Commands.DelegateCommand(Of MyriadSEConnectionBase) 'Used to start and release connection

        ''' <summary>
        ''' Always True, so the toggle command is never disabled.
        ''' </summary>
        Private Function CanToggleControl() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' True only for a virtual split studio, which is marked connected without any network
        ''' link; every send method returns False early while it is set.
        ''' </summary>
        Private _IsBasicConnection As Boolean
        Public Overrides ReadOnly Property IsBasicConnection As Boolean
            Get
                Return _IsBasicConnection
            End Get
        End Property


        ''' <summary>
        ''' Declared WithEvents so that replacing the client through Connection moves every Handles
        ''' _Connection handler below to the new instance.
        ''' </summary>
        Protected WithEvents _Connection As ControlClient4

        Public Property Connection As ControlClient4
            Get
                Return _Connection
            End Get
            Set(value As ControlClient4)
                ' Assigns and notifies when the stored client is Nothing or differs from value, so
                ' assigning an equal client is a no-op.
                If _Connection Is Nothing OrElse Not _Connection.Equals(value) Then
                    _Connection = value
                    NotifyPropertyChanged("Connection")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Empty string until a client exists; after that it reads through to the client, and
        ''' _Connection_PropertyChanged keeps bindings current.
        ''' </summary>
        Public Overrides ReadOnly Property ServerInformation As String
            Get
                If _Connection Is Nothing Then
                    Return ""
                Else
                    Return _Connection.ServerInformation
                End If
            End Get
        End Property

        Private Sub _Connection_Connected(sender As Object, e As EventArgs) Handles _Connection.Connected

        End Sub

        Private Sub _Connection_Connecting(sender As Object, e As EventArgs) Handles _Connection.Connecting

        End Sub

        ''' <summary>
        ''' Losing control and disconnecting both clear IsConnected and run DoControlEndedWork; a
        ''' refusal only clears the flag.
        ''' </summary>
        Private Sub _Connection_ControlEnded(sender As Object, e As ControlClientBase.NetworkControlEndedEventArgs) Handles _Connection.ControlEnded
            IsConnected = False

            DoControlEndedWork()
        End Sub

        Protected Overridable Sub DoControlEndedWork()
            'Nothing needed really
        End Sub

        Protected Overridable Sub DoControlGrantedWork()

        End Sub

        ''' <summary>
        ''' A refused request does not run DoControlEndedWork, because control was never granted.
        ''' </summary>
        Private Sub _Connection_ControlRefused(sender As Object, e As ControlClientBase.NetworkControlFailEventArgs) Handles _Connection.ControlRefused
            IsConnected = False
        End Sub

        Private Sub _Connection_Disconnected(sender As Object, e As EventArgs) Handles _Connection.Disconnected
            IsConnected = False
            DoControlEndedWork()

        End Sub

        ''' <summary>
        ''' The subclass processes the text first, so listeners of MessageRecievedEvent see any
        ''' state it updated.
        ''' </summary>
        Private Sub _Connection_MessageRecieved(sender As Object, e As ControlClientBase.MessageEventArgs) Handles _Connection.MessageRecieved
            DoProcessRecievedMessageWork(e.MessageText)

            'Now raise event
            MessageRecievedFromNetwork(e.MessageText)
        End Sub

        Protected MustOverride Sub DoProcessRecievedMessageWork(messageText As String)

        Private Sub _Connection_MessageSent(sender As Object, e As ControlClientBase.MessageEventArgs) Handles _Connection.MessageSent

        End Sub

        ''' <summary>
        ''' Only ServerInformation is forwarded, since this class exposes that client property under
        ''' the same name.
        ''' </summary>
        Private Sub _Connection_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles _Connection.PropertyChanged
            Select Case e.PropertyName
                Case "ServerInformation"
                    NotifyPropertyChanged("ServerInformation")
            End Select
        End Sub

        Private Sub _Connection_ReleasingControl(sender As Object, e As EventArgs) Handles _Connection.ReleasingControl
        End Sub

        Private Sub _Connection_RequestingControl(sender As Object, e As EventArgs) Handles _Connection.RequestingControl
        End Sub

        ''' <summary>
        ''' Request Control
        ''' </summary>
        ''' <returns>TRUE if connection started</returns>
        ''' <remarks></remarks>
        Public Overrides Function RequestConnection(silentMode As Boolean) As Boolean

            ' Returns False without touching any state when settings are missing or disabled. A
            ' True result means a start was issued or a virtual split was accepted, not that
            ' control has been granted; the grant arrives later through
            ' _Connection_ControlGranted.
            If _Settings Is Nothing Then
                Return False
            End If

            ' Reset on every request, so a connection that was earlier basic becomes full unless
            ' the virtual split branch sets it again.
            _IsBasicConnection = False

            With _Settings
                If Not .EffectiveEnabled Then
                    Return False
                End If

                ' A remote studio needs both an address and a non-zero port. A split studio needs
                ' only an address, unless it is a virtual split, which finishes here as connected
                ' without starting the client.
                If ConnectionType = MyriadCore5.Connections.ConnectionTypeEnum.RemoteControlRemoteStudio Then
                    If .EffectiveComputerAddress = "" Or .EffectiveComputerPort = 0 Then
                        Return False
                    End If
                ElseIf ConnectionType = MyriadCore5.Connections.ConnectionTypeEnum.JingleControlSplitStudio Then
                    If TypeOf _Settings Is GaldeLio.MyriadDatabaseCore5.StationSettings.SplitSettingsClass Then
                        If CType(_Settings, StationSettings.SplitSettingsClass).SplitType = StationSettings.SplitSettingsClass.SplitTypeEnum.VirtualSplit Then
                            _IsBasicConnection = True
                            IsConnectionRequested = True
                            IsConnected = True
                            Return True
                        End If
                    End If
                    If .EffectiveComputerAddress = "" Then
                        Return False
                    End If
                Else
                    _IsBasicConnection = False
                End If

                'Now starts the connection entirely        
                If _OnAirControl IsNot Nothing Then
                    ' When an OnAirControl is present but this station is not the controller, the
                    ' request is declined before IsConnectionRequested is set.
                    If Not _OnAirControl.IsController Then
                        Return False
                    End If

                    ' AdministratorLock asks for and releases control at SystemController level;
                    ' any other lock level uses AllLevelsAnyTime for both.
                    Select Case _OnAirControl.LockLevel
                        Case OnAirControl.LockLevelEnum.AdministratorLock
                            _RequestMode = ControlClientBase.NetworkRequestEnum.SystemController
                            _ReleaseMode = ControlClientBase.NetworkReleaseEnum.SystemController
                        Case Else
                            _RequestMode = ControlClientBase.NetworkRequestEnum.AllLevelsAnyTime
                            _ReleaseMode = ControlClientBase.NetworkReleaseEnum.AllLevelsAnyTime
                    End Select
                End If

                ' Set before StartConnection so that ToggleControlAsync treats a pending attempt
                ' as something to release.
                Me.IsConnectionRequested = True

                If ConnectionType = MyriadCore5.Connections.ConnectionTypeEnum.RemoteControlRemoteStudio Then
                    ' Remote studios offset the configured port by 6900; for example, port 5
                    ' connects to 6905. Other types use the configured port as given.
                    _Connection.StartConnection(.EffectiveComputerAddress, 6900 + .EffectiveComputerPort, _RequestMode, _ReleaseMode, "MyriadPlayout5", silentMode)
                Else
                    _Connection.StartConnection(.EffectiveComputerAddress, .EffectiveComputerPort, _RequestMode, _ReleaseMode, "MyriadPlayout5", silentMode)

                End If

                Return True
            End With

        End Function

        ''' <summary>
        ''' Synchronous send with a 5-second semaphore wait. It returns False for a basic
        ''' connection, a timed-out wait, a client failure or an exception, and exceptions are
        ''' reported rather than thrown.
        ''' </summary>
        Protected Overridable Function SendMessage(message As String) As Boolean
            'Cannot send basic connection BUT room is told
            If _IsBasicConnection Then
                Return False
            End If

            Dim success As Boolean = False

            Try
                ' The inner Finally releases the semaphore only when Wait succeeded, so a
                ' timed-out wait never releases a slot it did not take.
                If _SendInProgressSemaphore.Wait(5000) Then
                    Try
                        Try
                            If _Connection.SendMessage(message, True) Then
                                success = True
                            End If
                        Catch ex As Exception
                            ___BRDebug.ReportError(String.Format("sending message '{0}'to {1}", message, ConnectionType), ex, True)
                        End Try
                    Finally
                        _SendInProgressSemaphore.Release()
                    End Try
                End If
            Catch ex As Exception
                ___BRDebug.ReportError(String.Format("getting the semaphore to send message '{0}'to {1}", message, ConnectionType), ex, True)
            End Try

            Return success
        End Function


        Public Sub New(stationId As Integer)
            MyBase.New(stationId)

            'Need to create    
            ToggleControlCommand =
                New Prism.Commands.DelegateCommand(Of MyriadSEConnectionBase)(AddressOf ToggleControlAsync, AddressOf CanToggleControl)
            ' Assigned through the property so the WithEvents handlers attach and a Connection
            ' change notification is raised.
            Connection = New ControlClient4
        End Sub

        ''' <summary>
        ''' Releases when connected or when a request is pending, and otherwise requests
        ''' non-silently; the result of RequestConnection is ignored.
        ''' </summary>
        Private Async Sub ToggleControlAsync()
            If IsConnected Or IsConnectionRequested Then
                Await ReleaseConnectionAsync(OnAirControl.ReleaseReasonEnum.Normal)
            Else
                RequestConnection(False)
            End If
        End Sub

        ''' <summary>
        ''' IsConnected must be set first, because SendCurrentAndNextLogItemsAsync returns at once
        ''' while it is False.
        ''' </summary>
        Private Async Sub _Connection_ControlGranted(sender As Object, e As EventArgs) Handles _Connection.ControlGranted
            IsConnected = True

            'Equally we need to send current title and current show
            'as that changes when we aren't connected 
            'AND we are not interested in any responses 
            Dim sendTasks As New List(Of Task) From {SendCurrentShowInfoAsync()}
            ' Split studios receive only the show information. The two sends run concurrently but
            ' take turns on the semaphore, so one that waits longer than 1250 ms is skipped.
            If Me.ConnectionType <> MyriadCore5.Connections.ConnectionTypeEnum.JingleControlSplitStudio Then
                'Only if NOT Split Studio
                sendTasks.Add(Me.SendCurrentAndNextLogItemsAsync())
            End If

            ' DoControlGrantedWork runs only after both sends have finished; their results are not
            ' checked.
            Await Task.WhenAll(sendTasks)

            DoControlGrantedWork()
        End Sub

        ''' <summary>
        ''' The pending request is cleared first, so a toggle after this call requests again.
        ''' </summary>
        Public Overrides Async Function ReleaseConnectionAsync(reason As OnAirControl.ReleaseReasonEnum) As Task
            IsConnectionRequested = False
            If _Connection IsNot Nothing Then
                ' For a client that is already disconnected the flag is cleared here. Otherwise
                ' IsConnected stays True until the Disconnected or ControlEnded handler clears it.
                If _Connection.Status = ControlClientBase.StatusEnum.Disconnected Then
                    IsConnected = False
                Else
                    _Connection.DisconnectAsync()

                    Await Task.CompletedTask
                End If
            End If

        End Function

        ''' <summary>
        ''' Unlike SendCurrentAndNextLogItemsAsync, this does not check IsConnected; _Connection
        ''' reports the outcome of sending.
        ''' </summary>
        Public Overrides Async Function SendCurrentShowInfoAsync() As Task(Of Boolean)
            ___BRDebug.EnterMethod()

            'Always send but it will only work with a Full connection
            If _IsBasicConnection Then
                ___BRDebug.ExitMethod("Basic connection doesn't support Sending Info")
                Return False
            End If

            ' Stops with False when no current info exists or when OnAirControl has information
            ' updates disabled. Without an OnAirControl, updates are sent.
            Dim stationInfo = GetStationCurrentInfo(StationId)
            If stationInfo Is Nothing Then
                ___BRDebug.ExitMethod2(DebugMode.Normal, "Couldn't find stationInfo")
                Return False
            ElseIf _OnAirControl IsNot Nothing AndAlso Not _OnAirControl.IsSendingInformationUpdatesEnabled Then
                ___BRDebug.ExitMethod2(DebugMode.Normal, "EnableSendingInformationUpdates is false")
                Return False
            Else
                Dim sentOk As Boolean = False

                'Setup repaired strings
                Dim message As String
                Dim presenterMessage As String

                Try
                    ' Shorter 1250 ms wait than SendMessage. A timeout skips both messages and
                    ' leaves the result False.
                    If Await _SendInProgressSemaphore.WaitAsync(1250) Then
                        Try
                            message = $"SET_SHOW Show=""{ModGeneral.ReplaceTypographics2(stationInfo.ShowInformation.Reference)}"" Title=""{ModGeneral.ReplaceTypographics2(stationInfo.ShowInformation.Title)}"""
                            presenterMessage = $"SET_PRESENTER Presenter=""{If(stationInfo?.ShowInformation?.PresenterLoginName, "")}"" Fullname=""{If(stationInfo?.ShowInformation?.PresenterName, "")}"""

                            Try
                                ' The show line is sent asynchronously and the presenter line
                                ' synchronously, both while holding the semaphore. The presenter
                                ' fields fall back to empty strings when missing.
                                sentOk = Await _Connection.SendMessageAsync(message, True)

                                ' The non-short-circuit And always sends the presenter line, and
                                ' the result is True only if both sends succeed. If the presenter
                                ' send throws, the show send's result is kept.
                                sentOk = _Connection.SendMessage(presenterMessage, True) And sentOk
                            Catch ex As Exception
                                ___BRDebug.ReportError(String.Format("sending message '{0}'to {1}", message, ConnectionType), ex, True)
                            End Try
                        Finally
                            _SendInProgressSemaphore.Release()
                        End Try
                    Else
                        ' couldn't get the semaphore?
                    End If
                Catch ex As Exception
                    ___BRDebug.ReportError(String.Format("getting the semaphore to send show information to {0}", ConnectionType), ex, True)
                End Try

                ___BRDebug.ExitMethod("Result: " & sentOk.ToString)


                Return sentOk
            End If

        End Function

        ''' <summary>
        ''' Requires a connection, settings, a full connection, current station info and updates
        ''' enabled, in that order, before anything is serialised.
        ''' </summary>
        Public Overrides Async Function SendCurrentAndNextLogItemsAsync() As Task
            ___BRDebug.EnterMethod()


            'Don't Do if not connected!!
            If Not IsConnected Then
                ___BRDebug.ExitMethod("Not connection")
                Return
            ElseIf _Settings Is Nothing Then
                ___BRDebug.ExitMethod("No settings")
                Return
            End If

            'Always send but it will only work with a Full connection
            If _IsBasicConnection Then
                ___BRDebug.ExitMethod("Basic connection doesn't support Sending Info")
                Return
            End If

            Dim stationInfo = GetStationCurrentInfo(StationId)
            If stationInfo Is Nothing Then
                ___BRDebug.ExitMethod2(DebugMode.Normal, "Couldn't find stationInfo")
                Return
            ElseIf _OnAirControl IsNot Nothing AndAlso Not _OnAirControl.IsSendingInformationUpdatesEnabled Then
                ___BRDebug.ExitMethod2(DebugMode.Normal, "EnableSendingInformationUpdates is false")
                Return
            End If


            ' Current log items are serialised before the semaphore is taken, so a timeout
            ' discards that work; the message is sent with a "SET LOG CURRENTITEMS," prefix.
            Dim message As String = DbCoreShared.GetLogItemsLegacySerialisation(stationInfo.GetCurrentOcpLogItems(True).ToList)
            Dim sendResult As Boolean = False

            Try
                If Await _SendInProgressSemaphore.WaitAsync(1250) Then
                    Try


                        ' The result is only logged, because this method returns a plain Task.
                        sendResult = Await _Connection.SendMessageAsync("SET LOG CURRENTITEMS," & message, True)

                    Catch ex As Exception
                        ___BRDebug.ReportError(String.Format("sending message '{0}'to {1}", message, ConnectionType), ex, True)
                    Finally
                        _SendInProgressSemaphore.Release()
                    End Try
                Else
                    ' couldn't get the semaphore?
                End If
            Catch ex As Exception
                ___BRDebug.ReportError(String.Format("getting the semaphore to send message '{0}'to {1}", message, ConnectionType), ex, True)
            End Try

            ___BRDebug.ExitMethod("Result: " & sendResult.ToString)
        End Function

        ''' <summary>
        ''' Null reference and message become empty strings before logging, tracking and building
        ''' the message.
        ''' </summary>
        Public Overrides Async Function SendSocialMessageAsync(reference As String, message As String, source As SendSocialMessageSourceEnum) As Task(Of Boolean)
            Dim sMsg As String

            If reference Is Nothing Then
                reference = ""
            End If

            If message Is Nothing Then
                message = ""
            End If

            ___BRDebug.EnterMethod($"Send Social Message Reference {reference} message '{message}' ")

            If _Settings Is Nothing Then
                ___BRDebug.ExitMethod("No settings")
                Return False
            End If


            'Always send but it will only work with a Full connection
            If _IsBasicConnection Then
                ___BRDebug.ExitMethod("Basic connection doesn't support Sending Info")
                Return False
            End If

            ' Tracking happens after the settings and basic-connection checks but before the
            ' connection check, so attempts made while disconnected are still recorded. The
            ' pattern matches wherever a '>' appears, since the '<' group may repeat zero times.
            _Watcher.TrackEvent("SendSocialMessage", New Dictionary(Of String, String) From {
                                {"reference", reference},
                                {"source", source.ToString},
                                {"containsFileTag", CStr(Text.RegularExpressions.Regex.IsMatch(message, "(<)*?(>)", System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline))}
                                }, Nothing)


            'Don't doi if no connection!!
            If Not IsConnected Then
                ___BRDebug.ExitMethod("Not connection")
                Return False
            End If

            ' The message starts with "SOCIAL ", followed by a Ref section and a Message section
            ' added by AddStringSection2.
            sMsg = "SOCIAL "
            sMsg = ModGeneral.AddStringSection2(sMsg, "Ref", reference, "=", True, " ")

            sMsg = ModGeneral.AddStringSection2(sMsg, "Message", message, "=", True, " ")

            Dim sentOk As Boolean = False

            Try
                ' Waits only 1000 ms for the semaphore, then sends synchronously; a timeout
                ' returns False without reporting an error.
                If Await _SendInProgressSemaphore.WaitAsync(1000) Then
                    Try

                        Try
                            sentOk = _Connection.SendMessage(sMsg, True)
                        Catch ex As Exception
                            ___BRDebug.ReportError(String.Format("sending Social message '{0}'to {1}", sMsg, ConnectionType), ex, True)
                        End Try
                    Finally
                        _SendInProgressSemaphore.Release()
                    End Try
                Else
                    ' couldn't get the semaphore?
                End If
            Catch ex As Exception
                ___BRDebug.ReportError(String.Format("getting the semaphore to send social message '{0}'to {1}", sMsg, ConnectionType), ex, True)
            End Try

            ___BRDebug.ExitMethod()

            Return sentOk
        End Function


    End Class

End Namespace
