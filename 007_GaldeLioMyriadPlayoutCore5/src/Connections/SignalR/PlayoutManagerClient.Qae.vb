' Wraps SignalR hub calls for favourites and the remote audio engine. Each async method invokes a
' named hub method through _HubProxy, unwraps the typed result object, and turns a missing proxy,
' a null reply or an exception into a fallback value. Failures go to ReportError with a
' description of the action, so callers get only False or Nothing rather than an exception.
' QaeGetState also stores a non-null reply in the QaeState property, the only class state these
' methods write.
Imports Microsoft.AspNet.SignalR.Client
Imports System.Data.SqlClient
Imports GaldeLio.Common5.Licensing
Imports GaldeLio.MyriadDatabaseCore5.DbCoreShared
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadCore5.Connections.Encryption
Imports GaldeLio.MyriadCore5.Connections.Messages
Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.Common5
Imports GaldeLio.MyriadMediaEngineCore5
Imports ChangeModeParams = GaldeLio.MyriadDatabaseCore5.IQae.ChangeModeParams
Imports System.ComponentModel

Namespace Connections.SignalR

    Partial Public Class PlayoutManagerClient
        Implements IPlayoutManagerCallback, INotifyPropertyChanged

#Region ".Network transactions"

        ''' <summary>
        ''' Sends the favourite slot assignment to the hub and returns the server's BooleanResult as
        ''' is. When there is no proxy the result is Nothing, so callers must test it before reading
        ''' Result.
        ''' </summary>
        Public Async Function FavouritesSetItemAsync(setType As FavouritesTypeEnum, title As String, favouriteIndex As Integer, mediaId As Integer) As Task(Of BooleanResult)

            Try

                Dim result As BooleanResult
                If _HubProxy IsNot Nothing Then
                    ' The arguments follow the hub method's parameter order, because SignalR binds
                    ' hub arguments by position.
                    result = Await _HubProxy.Invoke(Of BooleanResult)("FavouritesSetItem", setType, title, favouriteIndex, mediaId)
                End If

                Return result

            Catch ex As Exception
                ReportError($"Setting Favourite '{title}' {favouriteIndex} ({mediaId})", ex, True)
                ' The exception is wrapped in a False result rather than rethrown. The other
                ' methods here instead return plain False or Nothing.
                Return New BooleanResult(False, ex)
            End Try

        End Function

#End Region

#Region ".QAE Library Methods"

        ''' <summary>
        ''' Returns Nothing both when there is no proxy and when the hub sends no state, so a
        ''' Nothing result does not tell failure apart from an empty reply.
        ''' </summary>
        Public Async Function QaeGetState() As Task(Of QaeState)

            If _HubProxy Is Nothing Then Return Nothing

            Try

                Dim result As ObjectResult(Of QaeState) = Await _HubProxy.Invoke(Of ObjectResult(Of QaeState))("QaeGetState")

                ' Only a non-null state overwrites QaeState, so a failed or empty reply keeps the
                ' last known state.
                If result?.Result IsNot Nothing Then
                    QaeState = result.Result
                End If

                Return result?.Result

            Catch ex As Exception
                ReportError("Requesting the QAE State", ex, True)
                Return Nothing
            End Try

        End Function

        ''' <summary>
        ''' Returns True only when the hub replies and its Result is True. A missing proxy, a null
        ''' reply and an exception all read as False.
        ''' </summary>
        Public Async Function ChangeQaeModeAsync(newMode As QaeModeEnum) As Task(Of Boolean)

            Try

                Dim result As BooleanResult
                If _HubProxy IsNot Nothing Then
                    result = Await _HubProxy.Invoke(Of BooleanResult)("QaeChangeMode", newMode)
                End If

                If result IsNot Nothing Then
                    Return result.Result
                Else
                    Return False
                End If

            Catch ex As Exception
                ReportError("changing the QAE Mode", ex, True)
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Has the same contract as the enum overload, but sends the whole ChangeModeParams object
        ''' to a separately named hub method.
        ''' </summary>
        Public Async Function ChangeQaeModeAsync(params As ChangeModeParams) As Task(Of Boolean)

            Try

                Dim result As BooleanResult
                If _HubProxy IsNot Nothing Then
                    result = Await _HubProxy.Invoke(Of BooleanResult)("QaeChangeModeParams", params)
                End If

                If result IsNot Nothing Then
                    Return result.Result
                Else
                    Return False
                End If

            Catch ex As Exception
                ReportError("changing the QAE Mode", ex, True)
                Return False
            End Try

        End Function

        ''' <summary>
        ''' The null-conditional covers both a missing proxy and a null reply, so either case yields
        ''' Nothing, as an exception does.
        ''' </summary>
        Public Async Function GetRemoteProfileNameAsync() As Task(Of String)

            Try

                Dim result As StringResult
                If _HubProxy IsNot Nothing Then
                    result = Await _HubProxy.Invoke(Of StringResult)("GetProfileName")
                End If

                Return result?.Result

            Catch ex As Exception
                ReportError("reading the remote Profile Name", ex, True)
                Return Nothing
            End Try

        End Function

        ''' <summary>
        ''' itemIndex and reason are forwarded without any range check here.
        ''' </summary>
        Public Async Function QaeRequestPlayItemAsync(itemIndex As Integer, reason As QnxtAudioEngine.QaeGoReasonEnum) As Task(Of Boolean)

            Try

                Dim response As BooleanResult
                If _HubProxy IsNot Nothing Then
                    response = Await _HubProxy.Invoke(Of BooleanResult)("QaeRequestPlayItem", itemIndex, reason)
                End If

                If response Is Nothing Then Return False
                Return response.Result

            Catch ex As Exception
                ' Includes the index in the message so the failed item can be identified from the
                ' report.
                ReportError($"Requesting play QAE Item {itemIndex}", ex, True)

                Return False
            End Try

        End Function

        ''' <summary>
        ''' Cues the item rather than playing it, with the same False-on-failure contract as
        ''' QaeRequestPlayItemAsync.
        ''' </summary>
        Public Async Function QaeRequestCueItemAsync(itemIndex As Integer) As Task(Of Boolean)

            Try

                Dim response As BooleanResult
                If _HubProxy IsNot Nothing Then
                    response = Await _HubProxy.Invoke(Of BooleanResult)("QaeRequestCueItem", itemIndex)
                End If

                If response Is Nothing Then Return False
                Return response.Result

            Catch ex As Exception
                ReportError($"Requesting Cue of QAE Item {itemIndex}", ex, True)

                Return False
            End Try

        End Function

#End Region

    End Class

End Namespace
