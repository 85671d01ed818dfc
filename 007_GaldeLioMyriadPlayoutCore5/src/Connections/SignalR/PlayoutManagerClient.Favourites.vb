' Exposes the playout hub's favourites operations as async methods that forward each request
' through the SignalR hub proxy and unwrap the typed result. Every method first checks
' `_HubProxy`, so a call made without a connection returns Nothing, zero or a null result instead
' of throwing. Exceptions are reported through `___BRDebug` and fall through to that same default
' return. The play methods increment the shared `_FavouritesPlayedCount` before invoking the hub,
' while the cue methods leave it alone.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Threading
Imports GaldeLio.Common5
Imports GaldeLio.MyriadCore5.Connections.Requests
Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.Common
Imports GaldeLio.MyriadDatabaseCore5.DbCoreShared
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5.SmoothStreams.Core
Imports GaldeLio.SmoothStream5.MyriadInformation
Imports FluentFTP
Imports Microsoft.AspNet.SignalR.Client
Imports Newtonsoft.Json
Imports GaldeLio.MyriadCore5.Connections.Requests.SignalR

Namespace Connections.SignalR

    Partial Public Class PlayoutManagerClient
        Implements IPlayoutManagerCallback
        Implements INotifyPropertyChanged

#Region "Favourites"
        ''' <summary>
        ''' Fetches all sets of the given type in one hub call and returns Nothing when
        ''' disconnected, when the hub replies with no result, or on error.
        ''' </summary>
        Public Async Function FavouritesGetSetsListAsync(setsType As FavouritesTypeEnum) As Task(Of FavouritesSetList)

            Try
                If _HubProxy Is Nothing Then
                    Return Nothing
                End If

                Dim result = Await _HubProxy.Invoke(Of ObjectResult(Of FavouritesSetList))("FavouritesGetSetsList", setsType)
                Dim setList = result?.Result
                If setList IsNot Nothing Then
                    ' The flag is cleared on every list that comes back, whatever value the hub
                    ' sent.
                    setList.IsEditable = False
                End If
                Return setList

            Catch ex As Exception
                ___BRDebug.ReportError("getting the Favourites Sets List", ex, True)
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Despite sharing the list method's name, this overload calls "FavouritesReadSet" and
        ''' returns a single set looked up by type and title.
        ''' </summary>
        Public Async Function FavouritesGetSetsListAsync(
                                                        setsType As FavouritesTypeEnum,
                                                        title As String
                                                        ) As Task(Of FavouritesSet)

            Try
                If _HubProxy Is Nothing Then
                    Return Nothing
                End If

                Dim result = Await _HubProxy.Invoke(Of ObjectResult(Of FavouritesSet))("FavouritesReadSet", setsType, title)
                ' A set whose `FavouritesList` is missing is treated like no reply and ends at the
                ' final Return Nothing.
                If result?.Result?.FavouritesList IsNot Nothing Then
                    For Each favouriteItem In result.Result.FavouritesList
                        If favouriteItem.MediaItem IsNot Nothing Then
                            ' Each item's image locations are replaced with an empty list, so
                            ' image data received from the hub is not kept on the returned items.
                            favouriteItem.MediaItem.SetImageLocations(New List(Of MediaImage))
                        End If
                    Next

                    Return result.Result
                End If

            Catch ex As Exception
                ___BRDebug.ReportError("getting the Favourites Sets List", ex, True)
            End Try
            Return Nothing
        End Function

        Public Async Function FavouritesPlayItemAsync(favouriteIndex As Integer, mediaId As Integer, playMode As FavouritesPreferences.PlayModeEnum) As Task(Of Integer)

            Try
                If Not _HubProxy Is Nothing Then
                    ' Interlocked keeps the count exact when plays overlap. The count rises before
                    ' the hub call, so a play that then fails or throws is still counted.
                    Interlocked.Increment(_FavouritesPlayedCount)
                    Dim result = Await _HubProxy.Invoke(Of IntegerResult)("FavouritesPlayItem", favouriteIndex, mediaId, playMode)
                    ' A null reply maps to 0, the same value returned for no connection or an
                    ' exception.
                    Return If(result Is Nothing, 0, result.Result)
                End If

            Catch ex As Exception
                ___BRDebug.ReportError($"Playing Favourite {favouriteIndex} ({mediaId})", ex, True)
            End Try
            Return 0
        End Function

        Public Async Function FavouritesCueItemAsync(favouriteIndex As Integer, mediaId As Integer, playMode As FavouritesPreferences.PlayModeEnum) As Task(Of Integer)

            Try
                If _HubProxy Is Nothing Then
                    Return 0
                End If

                ' Unlike playing, cueing leaves `_FavouritesPlayedCount` unchanged.
                Dim result = Await _HubProxy.Invoke(Of IntegerResult)("FavouritesCueItem", favouriteIndex, mediaId, playMode)
                Return If(result Is Nothing, 0, result.Result)

            Catch ex As Exception
                ___BRDebug.ReportError($"Cueing Favourite {favouriteIndex} ({mediaId})", ex, True)
            End Try
            Return 0
        End Function

        Public Async Function FavouritesPlaySplitGroupAsync(groupId As Integer, playMode As FavouritesPreferences.PlayModeEnum) As Task(Of BooleanResult)

            Try
                If Not _HubProxy Is Nothing Then
                    ' Split-group plays add to the same counter as single-item plays.
                    Interlocked.Increment(_FavouritesPlayedCount)
                    Return Await _HubProxy.Invoke(Of BooleanResult)("FavouritesPlaySplitGroup", groupId, playMode)
                End If
            Catch ex As Exception
                ___BRDebug.ReportError($"Playing Favourite Split Group {groupId}", ex, True)
            End Try
            ' This gives the caller a null `BooleanResult` rather than a false one, so the result
            ' must be null-checked before reading it.
            Return Nothing
        End Function

        Public Async Function FavouritesCueSplitGroupAsync(groupId As Integer, playMode As FavouritesPreferences.PlayModeEnum) As Task(Of BooleanResult)

            Try
                If _HubProxy Is Nothing Then
                    Return Nothing
                End If

                Return Await _HubProxy.Invoke(Of BooleanResult)("FavouritesCueSplitGroup", groupId, playMode)
            Catch ex As Exception
                ___BRDebug.ReportError($"Cuing Favourite Split Group {groupId}", ex, True)
            End Try
            Return Nothing
        End Function
#End Region

    End Class

End Namespace
