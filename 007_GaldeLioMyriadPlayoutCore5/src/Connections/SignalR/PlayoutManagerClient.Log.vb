' Forwards smart-transfer cancellation and log-item edits and reads to the remote playout hub
' through the shared _HubProxy connection. Each method checks first that the proxy exists, then
' invokes the hub method of the same name with its arguments, and unwraps the returned result
' envelope. A missing connection, a null envelope or a thrown exception all come back as a failure
' value (False, Nothing or a failed BooleanResult), so callers never see exceptions from these
' calls.
Imports System.ComponentModel
Imports System.Configuration
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports GaldeLio.Common5
Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadPlayoutCore5.Connections.SignalR.Proxies
Imports GaldeLio.SmoothStream5
Imports Microsoft.AspNet.SignalR.Client
Imports Newtonsoft.Json

Namespace Connections.SignalR
	Partial Public Class PlayoutManagerClient
		Implements IPlayoutManagerCallback, INotifyPropertyChanged

#Region "IPlayoutManagerClient Members"

#Region "Smart Transfer"

		''' <summary>
		''' Unlike the log methods, this returns the whole BooleanResult, so the caller gets a
		''' failure reason ("Not connected" or the exception) and not just a flag.
		''' </summary>
		Public Async Function QaeCancelSmartTransferAsync() As Task(Of BooleanResult)
			If _HubProxy Is Nothing Then Return New BooleanResult(False, "Not connected")
			Try
				Return Await _HubProxy.Invoke(Of BooleanResult)("QaeCancelSmartTransfer")
			Catch ex As Exception
				'something went wrong in Invoke

				___BRDebug.ReportError("requesting cancellation of Log Playback transfer", ex, True)

				Return New BooleanResult(False, ex)
			End Try
		End Function

#End Region

#Region "Log"

		Public Async Function LogSetItemChainTypeAsync(itemSequence As LogItemSequence, newChainType As LogItemChainTypeEnum) As Task(Of Boolean)
			If _HubProxy Is Nothing Then Return False
			' Counts every attempt before the call, so failed and thrown calls are included;
			' Interlocked keeps the count exact when several async callers overlap.
			Interlocked.Increment(_LogSetChainTypeCount)
			Try
				Dim Result = Await _HubProxy.Invoke(Of BooleanResult)("LogSetItemChainType", itemSequence, newChainType)
				' A null envelope from the hub is treated as failure rather than dereferenced.
				If Result Is Nothing Then Return False

				Return Result.Result
			Catch ex As Exception
				'something went wrong in Invoke

				___BRDebug.ReportError($"Setting Log Item Chain Type {itemSequence.ToString} to {newChainType}", ex, True)
				Return False
			End Try
		End Function

		Public Async Function LogDeleteLogItemAsync(reference As Integer, softDelete As Boolean, deleteVoiceLink As Boolean) As Task(Of Boolean)
			If _HubProxy Is Nothing Then Return False
			Try
				' softDelete and deleteVoiceLink are passed through unchanged; the hub decides
				' what each means.
				Dim Result = Await _HubProxy.Invoke(Of BooleanResult)("LogDeleteLogItem", reference, softDelete, deleteVoiceLink)
				If Result Is Nothing Then Return False

				Return Result.Result
			Catch ex As Exception
				'something went wrong in Invoke

				___BRDebug.ReportError($"{If(softDelete, "Soft ", "")} Deleting Log Item {reference.ToString}", ex, True)
				Return False
			End Try
		End Function

		''' <summary>
		''' The name has no Async suffix, but this behaves like the other awaitable hub calls.
		''' </summary>
		Public Async Function LogRestoreLogItem(reference As Integer) As Task(Of Boolean)
			If _HubProxy Is Nothing Then Return False
			Try
				Dim Result = Await _HubProxy.Invoke(Of BooleanResult)("LogRestoreLogItem", reference)
				If Result Is Nothing Then Return False

				Return Result.Result
			Catch ex As Exception
				'something went wrong in Invoke

				___BRDebug.ReportError($"Restoring Log Item {reference.ToString}", ex, True)
				Return False
			End Try
		End Function

		Public Async Function LogReadDisplayItemsAsync(startSequence As LogItemSequence, endSequence As LogItemSequence) As Task(Of ILog.ReadItemsResult)
			If _HubProxy Is Nothing Then Return Nothing
			Try
				Dim Result As ObjectResult(Of ILog.ReadItemsResult) = Await _HubProxy.Invoke(Of ObjectResult(Of ILog.ReadItemsResult))("LogReadDisplayItems", startSequence, endSequence)
				' The ?. turns a null envelope into Nothing, so Nothing can mean no connection, an
				' empty reply or an error.
				Return Result?.Result
			Catch ex As Exception
				'something went wrong in Invoke
				___BRDebug.ReportError($"Reading Log Item DisplayItems from {startSequence.ToString} to {endSequence.ToString}", ex, True)
				Return Nothing
			End Try
		End Function

		Public Async Function LogReadDisplayItemsForHoursAsync(startSequenceBase As Integer, endSequenceBase As Integer, populateMissingSequences As Boolean) As Task(Of LogItems)
			If _HubProxy Is Nothing Then Return Nothing
			Try
				' The arguments are plain integers rather than LogItemSequence values, and
				' populateMissingSequences is forwarded for the hub to use when building the
				' LogItems.
				Dim Result As ObjectResult(Of LogItems) = Await _HubProxy.Invoke(Of ObjectResult(Of LogItems))("LogReadDisplayItemsForHours", startSequenceBase, endSequenceBase, populateMissingSequences)
				Return Result?.Result
			Catch ex As Exception
				'something went wrong in Invoke
				___BRDebug.ReportError($"Reading Log Item DisplayItems for hours from {startSequenceBase} to {endSequenceBase}", ex, True)
				Return Nothing
			End Try
		End Function


#End Region

#Region "Event Additions"
#End Region


#End Region

	End Class


End Namespace
