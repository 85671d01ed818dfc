' Forwards split-related requests from this client to the remote hub through _HubProxy:
' registering or unregistering as split controller or split slave, reading the split status and
' triggering split group actions. Every method first checks that a proxy exists and, if not,
' returns a failure without calling the hub. Any exception from a hub call is reported through
' ___BRDebug and turned into a failed return value, so callers never see it thrown. The register
' and unregister methods also keep local role state (the controller and slave flags and their
' registration info) in step with the hub's answers.
Imports System.ComponentModel
Imports GaldeLio.MyriadCore5.Connections
Imports GaldeLio.MyriadCore5.Connections.MyriadNetwork
Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.MyriadCore5.Connections.SignalR
Imports GaldeLio.MyriadDatabaseCore5.Core
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadMediaEngineCore5.RecordingJobs.Bases
Imports GaldeLio.MyriadPlayoutCore5.Connections.MyriadNetwork
Imports GaldeLio.MyriadPlayoutCore5.Connections.MyriadNetwork.Configuration
Imports GaldeLio.MyriadPlayoutCore5.Connections.MyriadNetwork.Responses
Imports GaldeLio.MyriadPlayoutCore5.Playlist
Imports GaldeLio.MyriadPlayoutCore5.Rendering
Imports GaldeLio.MyriadPlayoutCore5.Splits
Imports GaldeLio.MyriadPlayoutCore5.Subscriptions
Imports GaldeLio.MyriadPlayoutCore5.TimedEvents
Imports GaldeLio.RDS
Namespace Connections.SignalR

Partial Public Class PlayoutManagerClient
    Implements IPlayoutManagerCallback, INotifyPropertyChanged

#Region "Splits"
    ''' <summary>
    ''' Invokes the hub's "SplitsRegisterAsController" with info and returns the hub's result object
    ''' unchanged, so the caller gets the hub's own FailMessage on refusal.
    ''' </summary>
    Public Async Function RegisterAsSplitControllerAsync(info As ISplitManager.SplitsRegisterInformation) As Task(Of BooleanResult)

        ' Then Register with the provided IP & port...

        If _HubProxy Is Nothing Then
            Return New Responses.BooleanResult(False) With {.FailMessage = "Not connected to the remote system"}
        End If

        Try

            Dim result As BooleanResult = Await _HubProxy.Invoke(Of BooleanResult)("SplitsRegisterAsController", info)

            ' If we registered successfully, store the information...
            If result?.Result Then
                _IsSplitController = True
                _SplitControllerRegisterInformation = info
            End If

            Return result
        Catch ex As Exception
            ' ReportError's returned text becomes the FailMessage, so the caller sees the same
            ' error that was logged.
            Dim sError As String = ___BRDebug.ReportError("Registering as the Split Controller", ex, True)
            Return New Responses.BooleanResult(False) With {.FailMessage = sError}
        End Try
    End Function

    ''' <summary>
    ''' Unlike registration, the local controller state is cleared whenever the hub call returns,
    ''' even if the result is false or Nothing; only an exception leaves _IsSplitController and its
    ''' info in place.
    ''' </summary>
    Public Async Function UnRegisterAsSplitControllerAsync() As Task(Of BooleanResult)

        If _HubProxy Is Nothing Then
            Return New Responses.BooleanResult(False) With {.FailMessage = "Not connected to the remote system"}
        End If

        Try

            Dim result As BooleanResult = Await _HubProxy.Invoke(Of BooleanResult)("SplitsUnRegisterAsController")
            ' Clear the information
            _IsSplitController = False
            _SplitControllerRegisterInformation = Nothing

            Return result
        Catch ex As Exception
            Dim sError As String = ___BRDebug.ReportError("Unregistering as the Split Controller", ex, True)
            Return New Responses.BooleanResult(False) With {.FailMessage = sError}
        End Try

    End Function

    ''' <summary>
    ''' Mirrors the controller registration for the slave role, using the hub method
    ''' "SplitsRegisterAsSlave" and the separate slave flag and info fields, so controller and slave
    ''' state are tracked independently.
    ''' </summary>
    Public Async Function RegisterAsSplitSlaveAsync(info As ISplitManager.SplitsRegisterInformation) As Task(Of BooleanResult)

        ' Then Register with the provided IP & port...

        If _HubProxy Is Nothing Then
            Return New Responses.BooleanResult(False) With {.FailMessage = "Not connected to the remote system"}
        End If

        Try

            Dim result As BooleanResult = Await _HubProxy.Invoke(Of BooleanResult)("SplitsRegisterAsSlave", info)

            ' If we registered successfully, store the information...
            If result?.Result Then
                _IsSplitSlave = True
                _SplitSlaveRegisterInformation = info
            End If

            Return result
        Catch ex As Exception
            Dim sError As String = ___BRDebug.ReportError("Registering as a Split Slave", ex, True)
            Return New Responses.BooleanResult(False) With {.FailMessage = sError}
        End Try

    End Function

    ''' <summary>
    ''' Clears the slave flag and info after any returned hub result, without checking whether the
    ''' hub accepted the unregistration.
    ''' </summary>
    Public Async Function UnRegisterAsSplitSlaveAsync() As Task(Of BooleanResult)

        If _HubProxy Is Nothing Then
            Return New Responses.BooleanResult(False) With {.FailMessage = "Not connected to the remote system"}
        End If

        Try

            Dim result As BooleanResult = Await _HubProxy.Invoke(Of BooleanResult)("SplitsUnRegisterAsSlave")
            ' Clear the information
            _IsSplitSlave = False
            _SplitSlaveRegisterInformation = Nothing


            Return result
        Catch ex As Exception
            Dim sError As String = ___BRDebug.ReportError("Unregistering as a Split Slave", ex, True)
            Return New Responses.BooleanResult(False) With {.FailMessage = sError}
        End Try

    End Function

    ''' <summary>
    ''' Passes the hub's ObjectResult straight back; the locally built failure results carry only a
    ''' FailMessage and no SplitStatus.
    ''' </summary>
    Public Async Function SplitsGetSplitStatus() As Task(Of ObjectResult(Of SplitStatus))

        If _HubProxy Is Nothing Then
            Return New ObjectResult(Of SplitStatus) With {.FailMessage = "Not connected to the remote system"}
        End If

        Try

            Return Await _HubProxy.Invoke(Of ObjectResult(Of SplitStatus))("SplitsGetSplitStatus")
        Catch ex As Exception
            Dim sError As String = ___BRDebug.ReportError("Registering as the Split Controller", ex, True)
            Return New ObjectResult(Of SplitStatus) With {.FailMessage = sError}
        End Try
    End Function


    ''' <summary>
    ''' Returns a plain Boolean rather than a result object, so the reason for a failure reaches
    ''' only the debug log; each exit path logs a different ExitMethod2 message.
    ''' </summary>
    Public Async Function SendSplitsPerformSplitGroupAction(e As SplitGroupActionEventArgs) As Task(Of Boolean)
        ___BRDebug.EnterMethod2(DebugMode.Normal, String.Format("{0}", e?.ToString))
        ' A missing argument is rejected before any hub call is attempted.
        If e Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "No params")
            Return False
        End If

        If _HubProxy Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "Not Connected")
            Return False
        End If

        Try
            Dim response = Await _HubProxy.Invoke(Of BooleanResult)("SplitsPerformSplitGroupAction", e)
            ___BRDebug.ExitMethod2(DebugMode.Normal, String.Format("Result: {0}", response?.ToString))
            ' Collapses both a Nothing response and a false Result into False.
            Return If(response?.Result, False)
        Catch ex As Exception
            ' e cannot be Nothing here because of the earlier check, so e.ToString can be used in
            ' the error text.
            ___BRDebug.ReportError(String.Format("Triggering SplitGroupAction {0}", e.ToString), ex, True)
            ___BRDebug.ExitMethod2(DebugMode.Normal, "Failed")
            Return False
        End Try
    End Function

#End Region


End Class

End Namespace
