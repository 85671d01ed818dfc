Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Security.AccessControl
Imports System.Threading
Imports GaldeLio.Common5
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.MyriadMediaEngineCore5.PGM
Imports GaldeLio.MyriadPlayoutCore5.ViewModels
Imports Microsoft.AspNet.SignalR.Client
Imports Newtonsoft.Json
Namespace Connections.SignalR

Partial Public Class PlayoutManagerClient
    Implements IPlayoutManagerCallback
    Implements INotifyPropertyChanged

#Region "QAE"

    ''' <summary>
    ''' This call provides a method for the Client to remove an Item from QAE.
    ''' </summary>
    ''' <param name="itemIndex"></param>
    ''' <returns></returns>
    Public Async Function QaeDumpItemAsync(itemIndex As Integer, dumpType As QaeBase.DumpTypeEnum) As Task(Of Boolean)
        ' When there is no hub proxy, Nothing is returned, which Visual Basic converts to False
        ' for a Boolean result, and the dump counter is left unchanged.
        If _HubProxy Is Nothing Then
            Return Nothing
        End If
        ' The counter is raised atomically before the call, so it counts every attempt made while
        ' a proxy exists, including attempts that later fail or return False.
        Interlocked.Increment(_QaeDumpCount)
        Try
            ' A missing result object from the hub is treated as failure rather than as an error.
            Dim result = Await _HubProxy.Invoke(Of BooleanResult)("QaeDumpItem", itemIndex, dumpType)
            If result IsNot Nothing Then
                Return result.Result
            Else
                Return False
            End If
        Catch ex As Exception
            ' The exception is reported and swallowed, so callers only ever see False and never a
            ' thrown exception from this method.
            ___BRDebug.ReportError(String.Format("Dumping QAE Item {0}", itemIndex), ex, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' This call provides a method for the Client to move an Item from the Back Chain to the Cut Chain and vice versa.
    ''' </summary>
    ''' <param name="itemIndex"></param>
    ''' <returns></returns>
    Public Async Function QaeToggleItemChainTypeAsync(itemIndex As Integer) As Task(Of Boolean)
        If _HubProxy Is Nothing Then
            ' Nothing here becomes False, so a disconnected client looks the same as a refused
            ' toggle and nothing is counted.
            Return Nothing
        End If
        Interlocked.Increment(_QaeToggleChainTypeCount)
        Try
            Dim result = Await _HubProxy.Invoke(Of BooleanResult)("QaeToggleItemChainType", itemIndex)
            If result IsNot Nothing Then
                Return result.Result
            Else
                Return False
            End If
        Catch ex As Exception
            ___BRDebug.ReportError(String.Format("Toggling QAE Item Chain Type {0}", itemIndex), ex, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' This call provides a method for the Client to start playback of the requested Item.
    ''' </summary>
    ''' <returns></returns>
    Public Async Function QaeGoAsync() As Task(Of Boolean)
        If _HubProxy Is Nothing Then
            ' As with the other QAE commands, no proxy gives False and leaves the Go counter
            ' untouched.
            Return Nothing
        End If
        Interlocked.Increment(_QaeGoCount)
        Try
            Dim result = Await _HubProxy.Invoke(Of BooleanResult)("QaeGo")
            If result IsNot Nothing Then
                Return result.Result
            Else
                Return False
            End If
        Catch ex As Exception
            ___BRDebug.ReportError("Sending QAE GO", ex, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Async Sub makes this fire-and-forget: callers cannot await it, so all failures are handled
    ''' by the outer Try and reported rather than propagated.
    ''' </summary>
    Private Async Sub DoChangeQaeEventsRequestAsync(newvalue As Boolean)
        Try
            Dim result As BooleanResult
            ' True asks the server to start QAE events and False asks it to stop them, through two
            ' separate hub methods.
            If newvalue Then
                result = Await _HubProxy.Invoke(Of BooleanResult)("QaeStartEvents")
            Else
                result = Await _HubProxy.Invoke(Of BooleanResult)("QaeStopEvents")
            End If
            If result IsNot Nothing Then
                ' Only a confirmed start triggers a fetch of the current item list; a stop, or a
                ' refused start, leaves the stored items as they are.
                If newvalue AndAlso result.Result Then
                    ' The serializer's TypeNameHandling is saved and switched to Auto just for
                    ' this call, so the QaeItems payload is read with the type names it carries.
                    Dim tn = _HubProxy.JsonSerializer.TypeNameHandling
                    Try
                        _HubProxy.JsonSerializer.TypeNameHandling = TypeNameHandling.Auto
                        Dim qaeItemsResult = Await _HubProxy.Invoke(Of ObjectResult(Of QaeItems))("QaeGetCurrentItems")
                        ' The setting is put back before the items are applied, and the Finally
                        ' block puts it back again on every path, including failure.
                        _HubProxy.JsonSerializer.TypeNameHandling = tn
                        ' If the hub returns no result object, Nothing is passed on, the same
                        ' value used when the fetch fails.
                        SetQaeCurrentItems(qaeItemsResult?.Result)
                    Catch ex As Exception
                        ' A failed fetch clears the current items instead of keeping a stale list.
                        SetQaeCurrentItems(Nothing)
                    Finally
                        _HubProxy.JsonSerializer.TypeNameHandling = tn
                    End Try
                End If
            End If
        Catch ex As Exception
            ___BRDebug.ReportError(String.Format("Changing QAE Events to {0}", newvalue), ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' This call provides a method for the Client to start the Smart Transfer mode of QAE
    ''' </summary>
    ''' <returns></returns>
    Public Async Function QaeRequestStartSmartTransferAsync(destLocationId As Integer) As Task(Of BooleanResult)
        If _HubProxy Is Nothing Then
            ' Unlike the Boolean commands above, this returns a BooleanResult carrying a reason,
            ' so callers can show why the request failed, and no counter is kept.
            Return New BooleanResult(False, "Not connected")
        End If
        Try
            Return Await _HubProxy.Invoke(Of BooleanResult)("QaeStartSmartTransfer", destLocationId)
        Catch ex As Exception
            ___BRDebug.ReportError("requesting Log Playback to be transferred", ex, True)
            ' The caught exception is wrapped in the returned result, so failure details reach the
            ' caller as well as the error report.
            Return New BooleanResult(False, ex)
        End Try
    End Function

    ''' <summary>
    ''' This call provides a method for the Client to complete a Smart Transfer operation
    ''' </summary>
    ''' <returns></returns>
    Public Async Function QaeCompleteSmartTransfer() As Task(Of BooleanResult)
        If _HubProxy Is Nothing Then
            ' The "Not connected" result is returned without contacting the hub, as it is when
            ' starting a transfer.
            Return New BooleanResult(False, "Not connected")
        End If
        Try
            Return Await _HubProxy.Invoke(Of BooleanResult)("QaeCompleteSmartTransfer")
        Catch ex As Exception
            ___BRDebug.ReportError("requesting completion of Log Playback transfer", ex, True)
            Return New BooleanResult(False, ex)
        End Try
    End Function

#End Region

End Class
End Namespace
