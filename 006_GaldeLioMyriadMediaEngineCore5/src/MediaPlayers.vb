' Keeps a set of media players keyed by player index and answers lookups over it, raising
' PropertyChanged when the whole dictionary is replaced. Players are added and removed by key and
' are never overwritten. The availability searches pick a player by content type and a status
' ceiling, scanning keys in a chosen direction. The media-id searches match a media id and/or log
' reference under a maximum status. Each lookup reports "not found" its own way: -1 for the index
' scan, 0 for the Short index, and Nothing for players.
Imports System.ComponentModel
Imports GaldeLio.Common5

Public Class MediaPlayers
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    '#### ----------------------------------------------------------------------------------------------------------------
    '#### Properties

    Dim _Players As New ObservableDictionary(Of Integer, MediaPlayerBase)
    ''' <summary>
    ''' Dictionary of Active Media Players by Player Index
    ''' </summary>
    Public Property Players As ObservableDictionary(Of Integer, MediaPlayerBase)
        Get
            If _Players Is Nothing Then
                _Players = New ObservableDictionary(Of Integer, MediaPlayerBase)
            End If
            Return _Players
        End Get
        Set(ByVal value As ObservableDictionary(Of Integer, MediaPlayerBase))
            ' Notifies only when the new value is not equal to the current one. Assigning Nothing
            ' stores Nothing and notifies, and the getter later replaces it with an empty
            ' dictionary.
            If _Players Is Nothing OrElse Not _Players.Equals(value) Then
                _Players = value
                NotifyPropertyChanged(NameOf(Players))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reads the field rather than the property, so a Nothing dictionary gives 0 without creating a
    ''' new one.
    ''' </summary>
    Public ReadOnly Property NumberPlayers As Integer
        Get
            If IsNothing(_Players) Then Return 0
            Return _Players.Count
        End Get
    End Property
    ''' <summary>
    ''' Adds Media Player to MediaPlayers dictionary if does not exists with given key Player Index
    ''' </summary>
    ''' <param name="playerIndex">Player Index key</param>
    ''' <param name="player">Media Player</param>
    ''' <returns>Return True if added player to dictionary, otherwise False</returns>
    Function AddPlayer(ByVal playerIndex As Integer, ByVal player As MediaPlayerBase) As Boolean
        ' Going through the Players getter first ensures _Players is not Nothing before the Add.
        ' An existing key is left untouched and gives False.
        If Players.ContainsKey(playerIndex) Then Return False
        _Players.Add(playerIndex, player)
        Return True
    End Function
    Function RemovePlayer(ByVal playerIndex As Integer) As Boolean
        ' Going through the getter has the same effect here, and a missing key gives False without
        ' changing anything.
        If Not Players.ContainsKey(playerIndex) Then Return False
        _Players.Remove(playerIndex)
        Return True
    End Function
    Function GetAvailablePlayerCount(Optional ByVal minimumStatus As MediaPlayerState.StatusEnum = MediaPlayerState.StatusEnum.Closed) As Integer
        ' A player counts when its status enum value is at or below minimumStatus. With the
        ' default, that means Closed or any lower status.
        Return (From t As MediaPlayerBase In _Players.Values Where t.State.Status <= minimumStatus Select t).Count
    End Function
    Function GetAvailablePlayerIndex(ByVal mediaContentType As MediaItem.ContentTypesEnum) As Integer
        ' DefaultIfEmpty makes Max return 0 when there are no keys. In that case the main overload
        ' returns -1 straight away.
        Return GetAvailablePlayerIndex(mediaContentType, MediaPlayerState.StatusEnum.Closed, 1, _Players.Keys.DefaultIfEmpty.Max, False)
    End Function
    Function GetAvailablePlayerIndex(ByVal mediaContentType As MediaItem.ContentTypesEnum, ByVal minimumStatus As MediaPlayerState.StatusEnum) As Integer
        Return GetAvailablePlayerIndex(mediaContentType, minimumStatus, 1, _Players.Keys.DefaultIfEmpty.Max, False)
    End Function

    Function GetAvailablePlayerIndex(ByVal mediaContentType As MediaItem.ContentTypesEnum, ByVal minimumStatus As MediaPlayerState.StatusEnum, ByVal startIndex As Integer, ByVal lastIndex As Integer) As Integer
        Return GetAvailablePlayerIndex(mediaContentType, minimumStatus, startIndex, lastIndex, False)
    End Function

    Function GetAvailablePlayerIndex(ByVal mediaContentType As MediaItem.ContentTypesEnum, ByVal minimumStatus As MediaPlayerState.StatusEnum, ByVal startIndex As Integer, ByVal lastIndex As Integer, ByVal skipPlayersWithLogReference As Boolean) As Integer
        ' An empty dictionary gives -1 before the scan, because Max over no keys would throw.
        If _Players.Count <= 0 Then Return -1
        ' Walks keys from startIndex to lastIndex within keys 1 to the highest key; missing keys are skipped.
        ' The step is -1 when startIndex is greater than lastIndex. The direction comes from the
        ' raw arguments, not from the ToRange results. For example, startIndex 4 and lastIndex 1
        ' scan keys 4, 3, 2, 1.
        Dim maxKey As Integer = (From t As KeyValuePair(Of Integer, MediaPlayerBase) In _Players Select t.Key).Max()
        For j As Object = ToRange(startIndex, 1, maxKey) To ToRange(lastIndex, 1, maxKey) Step IIf(startIndex > lastIndex, -1, 1)
            If Not _Players.ContainsKey(j) Then Continue For
            Dim ply As MediaPlayerBase = _Players(j)
            With ply
                ' A player qualifies only when all of these hold: its content type matches, its
                ' status is at or below the ceiling, and no slow async action is running. When
                ' skipPlayersWithLogReference is True, a LogReference above 0 also rules it out.
                ' For example, with the flag set, a closed player with LogReference 3 is passed
                ' over.
                If .DeviceContentType = mediaContentType And
                    .State.Status <= minimumStatus And
                    Not .IsSlowAsyncActionActive AndAlso
                    Not (skipPlayersWithLogReference And .LogReference > 0) Then
                    ' Returns the first qualifying key in scan order. Because of this, the scan
                    ' direction decides which of several free players is chosen.
                    Return j
                End If
            End With
        Next
        Return -1
    End Function

    Function GetAvailablePlayer(ByVal mediaContentType As MediaItem.ContentTypesEnum) As MediaPlayerBase
        Return GetAvailablePlayer(mediaContentType, MediaPlayerState.StatusEnum.Closed, 1, _Players.Keys.DefaultIfEmpty.Max)
    End Function

    Function GetAvailablePlayer(ByVal mediaContentType As MediaItem.ContentTypesEnum, ByVal minimumStatus As MediaPlayerState.StatusEnum, ByVal startIndex As Integer, ByVal lastIndex As Integer) As MediaPlayerBase
        Return GetAvailablePlayer(mediaContentType, minimumStatus, startIndex, lastIndex, False)
    End Function

    Function GetAvailablePlayer(ByVal mediaContentType As MediaItem.ContentTypesEnum, ByVal minimumStatus As MediaPlayerState.StatusEnum, ByVal startIndex As Integer, ByVal lastIndex As Integer, ByVal skipPlayersWithLogReference As Boolean) As MediaPlayerBase
        Dim j As Integer = GetAvailablePlayerIndex(mediaContentType, minimumStatus, startIndex, lastIndex, skipPlayersWithLogReference)
        ' Any index of 0 or less, including the -1 "not found" result, maps to Nothing.
        If j > 0 Then Return _Players(j)
        Return Nothing
    End Function

    Function GetPlayerIndexByMediaId(ByVal mediaId As Integer, Optional ByVal logReference As Integer = 0, Optional ByVal maximumStatus As MediaPlayerState.StatusEnum = MediaPlayerState.StatusEnum.Playing) As Short
        ' A mediaId and logReference that are both 0 would match every player, so the call returns
        ' 0 instead.
        If mediaId = 0 And logReference.Equals(0) Then Return 0
        ' A zero mediaId or zero logReference acts as a wildcard for that filter. FirstOrDefault
        ' yields key 0 when nothing matches, so callers must treat 0 as "not found". The winning
        ' key is the first in dictionary enumeration order, and it is narrowed to Short.
        Return (From t As KeyValuePair(Of Integer, MediaPlayerBase) In _Players
                  Where (mediaId = 0 OrElse mediaId = t.Value.MediaId) AndAlso
                  (logReference.Equals(0) Or t.Value.LogReference.Equals(logReference)) AndAlso
                  t.Value.State.Status <= maximumStatus
                  Select t.Key).FirstOrDefault()
    End Function

    ''' <summary>
    ''' Get Player With Given MediaId And Maximum Status (Playing is Default MaximumStatus)
    ''' </summary>
    Function GetPlayerByMediaId(ByVal mediaId As Integer, Optional ByVal logReference As Integer = 0, Optional ByVal maximumStatus As MediaPlayerState.StatusEnum = MediaPlayerState.StatusEnum.Playing) As MediaPlayerBase
        ' As in the index version, both filters being 0 is refused, here by returning Nothing.
        If mediaId = 0 And logReference.Equals(0) Then Return Nothing
        Return (From t In _Players.Values
                Where (mediaId = 0 OrElse mediaId = t.MediaId) AndAlso
                (logReference.Equals(0) Or t.LogReference.Equals(logReference)) AndAlso
                t.State.Status <= maximumStatus
                Select t).FirstOrDefault()
    End Function

    ''' <summary>
    ''' Get Player With Given MediaId, LogReference, And Player Reference Range (Maximum Status Playing is Default MaximumStatus)
    ''' </summary>
    Function GetPlayerByMediaId(ByVal mediaId As Integer, ByVal logReference As Integer, ByVal maximumStatus As MediaPlayerState.StatusEnum,
                                ByVal firstPlayer As Integer, ByVal lastPlayer As Integer) As MediaPlayerBase
        If mediaId = 0 And logReference.Equals(0) Then Return Nothing
        ' Swaps the bounds so they ascend before the range test. For example, firstPlayer 5 and
        ' lastPlayer 2 become 2 and 5.
        If firstPlayer > lastPlayer Then
            Dim firstPlayerTemp As Integer = firstPlayer
            firstPlayer = lastPlayer
            lastPlayer = firstPlayerTemp
        End If
        ' Filters on each player's Reference value rather than its dictionary key. A player must
        ' also pass the same media id, log reference and status tests as the other overload.
        Return (From t In _Players.Values
                Where IsInRange(t.Reference, firstPlayer, lastPlayer) AndAlso
                (mediaId = 0 OrElse mediaId = t.MediaId) AndAlso
                (logReference.Equals(0) Or t.LogReference.Equals(logReference)) AndAlso
                t.State.Status <= maximumStatus
                Select t).FirstOrDefault()
    End Function
End Class
