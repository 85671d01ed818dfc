' Finds Media IDs that are in use or free by querying the Media table, opening a new connection
' for each call. It can also pick a free ID inside a user's personal range or inside the ranges
' configured for an item type. ReadFirstAvailableId is the core gap finder. The other searches
' choose a start ID, call it, and check the result against a range end.
' FindFirstAvailableIdByItemType walks ranges in a fixed order. Its interface overload can store
' the last ID it handed out in a database setting so that the next call resumes after it. Failures
' go to ReportError and come back as Nothing, which is 0 for Integer results.
Imports System.Text
Imports System.Data.SqlClient
Imports System.Windows
Imports GaldeLio.Common5
Imports GaldeLio.Directory5
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.Multimedia5
Imports GaldeLio.LicensingCore5
Imports GaldeLio.HardwareServiceCore5
Imports System.Math

Partial Public Class MyriadMedia
    Implements IMedia

#Region "Properties"

#End Region

#Region "Public Methods"

#Region "Search Functions - Return list of integers"

    ''' <summary>
    ''' Returns the IDs between firstId and lastId inclusive, in ascending order. It returns Nothing
    ''' when either bound fails IsMediaIdValid or any database step throws, so callers must tell
    ''' Nothing apart from an empty list, which means the query ran and matched no rows.
    ''' </summary>
    Public Function ReadIdsInUse(firstId As Integer, lastId As Integer, hasContent As Boolean, additionalWhereSql As String, additionalParams As List(Of SqlParameter), silentMode As Boolean) As List(Of Integer)
        If Not IsMediaIdValid(firstId) Or Not IsMediaIdValid(lastId) Then Return Nothing

        'start constructing

        Try 'Media
            Using connection As SqlConnection = _MyriadDatabase.GetNewDbConnection(False)

                'construct command
                Dim safeCommandString As New StringBuilder("SELECT MediaId FROM MEDIA WHERE MediaId>=@FirstId AND MediaId<=@LastId")
                If hasContent Then safeCommandString.Append(" AND Length>0")
                ' additionalWhereSql is appended verbatim right after the range or length
                ' condition, so it must bring its own leading space and connective, such as " AND
                ' ...", and its values must come in additionalParams. A Nothing string compares as
                ' empty in VB, so Nothing and empty both skip this step.
                If additionalWhereSql > "" Then safeCommandString.Append(additionalWhereSql)
                safeCommandString.Append(" ORDER BY MediaId ASC;")

                Using command As New SqlCommand(safeCommandString.ToString, connection)
                    'add parameters
                    command.Parameters.AddWithValue("@FirstId", firstId)
                    command.Parameters.AddWithValue("@LastId", lastId)
                    If additionalParams IsNot Nothing AndAlso additionalParams.HasItems Then command.Parameters.AddRange(additionalParams.ToArray)

                    'open connection and RUN
                    Try
                        Using dr As SqlDataReader = command.ExecuteReaderRetry(5, 250)
                            Dim idsInUse As New List(Of Integer)
                            'read
                            While dr.Read
                                ' The 0 fallback given to SafeItem is filtered out, so it never
                                ' appears in the list as an ID.
                                Dim thisId As Integer = dr.SafeItem(Of Integer)("MediaId", 0)
                                If thisId <> 0 Then idsInUse.Add(thisId)
                            End While

                            Return idsInUse
                        End Using 'dr
                    Catch ex As Exception
                        ' The inner handler covers query and read failures and the outer one
                        ' covers the connection. Both pass silentMode on to ReportError and return
                        ' Nothing.
                        ReportError("reading the list of IDs in use from the database '{0}'", ex, silentMode)
                        Return Nothing
                    End Try 'SQL

                End Using 'command

            End Using 'connection
        Catch ex As Exception
            ReportError("opening a connection to the database to read the list of IDs in use", ex, silentMode)
            Return Nothing
        End Try 'SQL
    End Function

#End Region

#Region "Search Functions - Return Single Integer(s)"

    ''' <summary>
    ''' Searches the whole ID space, starting from 1.
    ''' </summary>
    Public Function ReadFirstAvailableId(silentMode As Boolean) As Integer
        Return ReadFirstAvailableId(1, silentMode)
    End Function 'ReadFirstAvailableId

    ''' <summary>
    ''' Gets the first available ID after the specified start ID - always returns zero if the start ID is out of range
    ''' </summary>
    Public Function ReadFirstAvailableId(startId As Integer, silentMode As Boolean) As Integer

        'get the starting point
        startId = Max(startId, 1)

        'validate ID range
        If Not IsMediaIdValid(startId) Then Return Nothing

        ' Two queries share one connection: first a gap search, then, if no gap ends after
        ' startId, the highest stored ID at or above startId plus one. A startId below 1 has
        ' already been raised to 1, and an invalid one returns 0.
        Try
            Using connection As SqlConnection = _MyriadDatabase.GetNewDbConnection(False)
                'create SQL text
                Dim safeCommandString As String = "SELECT TOP 1 FirstAvailableMediaId = LastSeqNumber + 1,LastAvailableMediaId = NextSeqNumber - 1
FROM (
SELECT (SELECT TOP 1 MediaId FROM Media WHERE MediaId < a.MediaId ORDER BY MediaId DESC) as LastSeqNumber,
a.MediaId as NextSeqNumber
FROM Media a
LEFT join Media b on a.MediaId = b.MediaId + 1
WHERE b.MediaId IS NULL
) a
WHERE @StartId<NextSeqNumber
order by LastSeqNumber"

                ' The gap query keeps each row whose ID minus one is absent, which is the first ID
                ' of each contiguous block. It pairs that row with the largest ID below it and
                ' reports that ID plus one as the start of the gap before the block. Only gaps
                ' ending after @StartId count, lowest first. The lowest block has no predecessor,
                ' so its LastSeqNumber is NULL, and since SQL Server sorts NULL first it wins
                ' whenever startId lies below every stored ID. Example: IDs 1,2,3,10,11 with
                ' startId 2 give the block at 10, whose gap starts at 4.
                Using command As New SqlCommand(safeCommandString, connection)
                    'add parameters
                    command.Parameters.AddWithValue("@StartId", startId)

                    Try
                        Dim result As Object = command.ExecuteScalarRetry(5, 250)
                        If result IsNot Nothing Then
                            ' DBNull comes from the lowest-block row, meaning startId is below the
                            ' smallest stored ID and is itself free. Example: IDs 5,6,7 with
                            ' startId 1 return 1.
                            If result Is DBNull.Value Then Return startId
                            ' A gap can begin before startId and end after it, so Max keeps the
                            ' result at or above startId. Example: IDs 1,2,3,10 with startId 5
                            ' give a gap starting at 4, but 5 is returned. A missing row or a
                            ' non-positive value falls through to the second query.
                            If Val(result) > 0 Then Return Max(CInt(result), startId)
                        End If
                    Catch ex As Exception

                        ReportError(String.Format("reading the first available Media ID from the database after ID {0}", startId.ToString), ex, silentMode)
                        Return Nothing

                    End Try
                End Using 'command

                'else try getting the highest ID existing in the DB (if they are all sequential)
                Dim safeCommandString2 As String = "SELECT TOP 1 [MediaId] FROM [Media] WHERE [MediaId] >=@Startid ORDER BY [MediaId] DESC"
                ' Reached when no block begins after startId, so the IDs from startId upward, if
                ' any, form one unbroken run and the ID after its highest member is free. Example:
                ' IDs 1,2,3 with startId 2 find 3 and return 4.
                Using command As New SqlCommand(safeCommandString2, connection)
                    'add parameters
                    command.Parameters.AddWithValue("@StartId", startId)

                    Try
                        Dim result As Object = command.ExecuteScalarRetry(5, 250)
                        ' With no stored ID at or above startId, startId itself is free and is
                        ' returned unchanged.
                        If result IsNot Nothing AndAlso result <> 0 Then
                            Return CInt(result + 1)
                        Else
                            'must be an empty database?
                            Return startId
                        End If
                    Catch ex As Exception
                        ReportError(String.Format("reading the first available Media ID from the database after ID {0}", startId.ToString), ex, silentMode)
                        Return Nothing
                    End Try 'SQL

                End Using 'command

            End Using 'connection
        Catch ex As Exception
            ' Connection failures are reported the same way and also yield 0.
            ReportError("opening a connection to the database to find the first available Media ID", ex, silentMode)
            Return Nothing
        End Try 'SQL

    End Function

    ''' <summary>
    ''' Returns the first free ID from PersonalMediaRangeStartId onward, as long as it does not
    ''' exceed PersonalMediaRangeEndId. It returns 0 when the user, preferences or permissions are
    ''' missing, editing personal media is not allowed, the search fails, or the range is full. The
    ''' two warnings show only when silentMode is off.
    ''' </summary>
    Public Function FindFirstAvailablePersonalMediaId(user As MyriadUser, silentMode As Boolean) As Integer
        If user Is Nothing Then Return Nothing

        'get the user's|player's preferences
        If user.Preferences Is Nothing OrElse user.Preferences.MediaItems Is Nothing Then Return Nothing
        'exit if the preferences show no permission for this player
        If user.MyriadPermissions?.MediaItems Is Nothing Then Return Nothing
        If user.MyriadPermissions?.MediaItems IsNot Nothing Then
            If Not user.MyriadPermissions.MediaItems.AllowEditPersonalMedia Then
                If Not silentMode Then MessageBox.Show(String.Format("You do not have the correct access rights to create any new Media Items in your Personal Area ({0} to {1})", user.MyriadPermissions.MediaItems.PersonalMediaRangeStartId.ToString, user.MyriadPermissions.MediaItems.PersonalMediaRangeEndId.ToString), GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
                Return Nothing
            End If
        End If
        ' ReadFirstAvailableId raises a start below 1 to 1 and returns 0 for an invalid one; the
        ' IsMediaIdValid check below catches that 0.
        Dim searchStartId As Integer = user.MyriadPermissions.MediaItems.PersonalMediaRangeStartId

        'get the first available ID after the StartId
        Dim id As Integer = ReadFirstAvailableId(searchStartId, silentMode)

        'exit if there are no IDs remaining (ID will be Nothing)
        If Not IsMediaIdValid(id) Then Return Nothing

        'exit if there are no empty Media Items left in the player's range
        If id > user.MyriadPermissions.MediaItems.PersonalMediaRangeEndId Then
            ' The search is not bounded by the range end, so a result past PersonalMediaRangeEndId
            ' means every ID from the start to the end is taken. Example: range 500 to 599 with
            ' all of it used yields 600, so 0 is returned.
            If Not silentMode Then MessageBox.Show(String.Format("You do not have any empty Media Items in your Personal Area ({0} to {1})", user.MyriadPermissions.MediaItems.PersonalMediaRangeStartId.ToString, user.MyriadPermissions.MediaItems.PersonalMediaRangeEndId.ToString), GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
            Return Nothing
        End If

        'return the next available ID
        Return id
    End Function

    ''' <summary>
    ''' Picks a free ID within the ranges of itemType, keeping only sweeper ranges when isSweeper is
    ''' set. It first tries after startMediaId in the range that holds it, then other ranges, then
    ''' every range from its start, and returns 0 with a report when nothing fits. A caller-supplied
    ''' mediaRanges avoids a database read and may hold other item types, since it is filtered here.
    ''' </summary>
    Public Function FindFirstAvailableIdByItemType(itemType As MyriadItemTypes, isSweeper As Boolean, startMediaId As Integer, mediaRanges As List(Of MediaRange), silentMode As Boolean) As Integer
        EnterMethod2(DebugMode.Maximum, $"itemType:{itemType.ToString}, startMediaId :{startMediaId}")
        Dim settings As DatabaseSettings = _MyriadDatabase.DatabaseSettings

        If mediaRanges Is Nothing Then
            'get ranges
            mediaRanges = _MyriadDatabase.Media.ReadMediaRanges(itemType)
        End If


        Dim matchingRanges As List(Of MediaRange) = (From itemRange In mediaRanges Where itemRange.ItemType = itemType).ToList
        ' RemoveAll acts on the new list built by ToList, so the caller's mediaRanges is left
        ' unchanged.
        If isSweeper Then matchingRanges.RemoveAll(Function(r) Not r.IsSweeper)

        If matchingRanges Is Nothing OrElse matchingRanges.Count = 0 Then
            If Not silentMode Then MessageBox.Show(String.Format("You need to add a Media Range for {0}s to the Database Settings before an available Media ID can be found", itemType.ToString), GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
            ExitMethod2(DebugMode.Maximum, "No ranges found")
            Return Nothing
        End If

        Append($"Found {matchingRanges.Count} ranges", DebugMode.Maximum, DebugIndent.None)

        'start with the next available item in the current availableRange
        'for each of the reservable ranges on the player's list
        Dim availableMediaId As Integer = 0

        'take into account failed modules
        Dim lastRange As MediaRange = Nothing
        ' Only the first matching range that IsInRange accepts is kept, so with overlapping ranges
        ' the list order decides. If none matches, lastRange stays Nothing and the search starts
        ' from the first range.
        If startMediaId > 0 Then
            For Each rng As MediaRange In matchingRanges
                Dim ok As Boolean = IsInRange(startMediaId, rng.StartId, rng.EndId)
                If ok Then
                    lastRange = rng
                    Exit For
                End If
            Next
        End If

        If startMediaId > 0 And lastRange IsNot Nothing Then
            Append($"'Hunting from {availableMediaId.ToString} to {lastRange.EndId}", DebugMode.Maximum, DebugIndent.None)
            ' Searching from startMediaId + 1 leaves any gaps below startMediaId in this range for
            ' the last pass. A result past EndId means the rest of the range is full, so it is
            ' discarded as 0.
            availableMediaId = ReadFirstAvailableId(startMediaId + 1, silentMode)
            If availableMediaId <= lastRange.EndId Then
                Append($"Found in same range as last reserved, result: {availableMediaId}", DebugMode.Maximum, DebugIndent.None)
            Else
                availableMediaId = 0
            End If
        End If

        'if our range is empty, try looking for other ranges
        If availableMediaId <= 0 Then
            'hunt the new ranges from the first item
            For huntOnlyFirstItems As Integer = 0 To 1
                Dim iRanges As IEnumerable(Of MediaRange)

                If huntOnlyFirstItems = 0 Then
                    ' The first pass skips the range already searched after startMediaId, matching
                    ' it by StartId. With lastRange Nothing, every matching range is tried.
                    iRanges = matchingRanges.Where(Function(range) lastRange Is Nothing OrElse range.StartId <> lastRange.StartId)
                Else
                    ' The second pass retries every range from its StartId, including lastRange.
                    ' Example: ranges 100-199 and 300-399, startMediaId 150, IDs 151-199 and
                    ' 300-399 used, and 120 free: the first try and the first pass fail, and this
                    ' pass returns 120.
                    iRanges = matchingRanges
                End If
                For Each mediaRange As MediaRange In iRanges
                    Append($"'Hunting in range {mediaRange.StartId.ToString} to {mediaRange.EndId.ToString}", DebugMode.Maximum, DebugIndent.None)
                    availableMediaId = ReadFirstAvailableId(mediaRange.StartId, silentMode)
                    ' Each range is searched from its own StartId, and the result is accepted only
                    ' if it does not pass EndId. A larger value is the next free ID beyond the
                    ' range, so it resets to 0.
                    If availableMediaId <= mediaRange.EndId Then
                        Append($"Found in range, result: {availableMediaId}", DebugMode.Maximum, DebugIndent.None)
                        Exit For
                    Else
                        availableMediaId = 0
                    End If
                Next
                ' Stopping here means the second pass runs only when every range other than
                ' lastRange was full.
                If availableMediaId <> 0 Then Exit For
            Next

        End If

        ' Still 0 only when every try failed; the message reports how many ranges matched.
        If availableMediaId <= 0 Then
            ReportError(String.Format("looking for the next available {0} Media Id", itemType.ToString), String.Format("there are no empty items in the {0} database range(s) allocated for that type of item.", matchingRanges.Count), silentMode)
        End If
        ExitMethod2(DebugMode.Maximum, "")
        Return availableMediaId
    End Function

    ''' <summary>
    ''' Runs the same range search, but its starting point is the last ID reserved for itemType,
    ''' read from a database setting, rather than a caller-supplied ID. A found ID is written back
    ''' to that setting when useReservationSystem is set. Ranges are always read from the database
    ''' for itemType and are not filtered by ItemType again here.
    ''' </summary>
    Public Function FindFirstAvailableIdByItemType(itemType As MyriadItemTypes, isSweeper As Boolean, useReservationSystem As Boolean, silentMode As Boolean) As Integer Implements IMedia.FindFirstAvailableIdByItemType
        EnterMethod2(DebugMode.Maximum, $"itemType:{itemType.ToString}, useReservationSystem :{useReservationSystem.ToString}")
        Dim settings As DatabaseSettings = _MyriadDatabase.DatabaseSettings

        'get ranges
        Dim mediaRanges As List(Of MediaRange) = _MyriadDatabase.Media.ReadMediaRanges(itemType)

        If isSweeper Then mediaRanges.RemoveAll(Function(r) Not r.IsSweeper)

        If mediaRanges Is Nothing OrElse mediaRanges.Count = 0 Then
            If Not silentMode Then MessageBox.Show(String.Format("You need to add a Media Range for {0}s to the Database Settings before an available Media ID can be found", itemType.ToString), GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
            ExitMethod2(DebugMode.Maximum, "No ranges found")
            Return Nothing
        End If

        Append($"Found {mediaRanges.Count} ranges", DebugMode.Maximum, DebugIndent.None)

        'start with the next available item in the current availableRange
        'for each of the reservable ranges on the player's list
        Dim availableMediaId As Integer = 0

        'find last reserved range number
        Dim lastRange As MediaRange = Nothing
        ' The key includes the item type name, so each type keeps its own resume point.
        Dim lastReservedMediaIdSetting As String = itemType.ToString & ".LastReservedMediaId"
        If useReservationSystem Then
            ' Val turns a missing or non-numeric setting into 0, which means there is no resume
            ' point.
            Dim lastReservedMediaId As Integer = CInt(Val(_MyriadDatabase.DatabaseSettings(lastReservedMediaIdSetting, "0")))
            Append($"LastReserved: '{lastReservedMediaId.ToString}'", DebugMode.Maximum, DebugIndent.None)
            'take into account failed modules
            If lastReservedMediaId > 0 Then
                For Each rng As MediaRange In mediaRanges
                    Dim ok As Boolean = IsInRange(lastReservedMediaId, rng.StartId, rng.EndId)
                    If ok Then
                        lastRange = rng
                        Exit For
                    End If
                Next
                ' A stored ID outside every range is dropped, and the search starts from the first
                ' range.
                If lastRange Is Nothing Then lastReservedMediaId = 0
            End If
            If lastReservedMediaId > 0 And lastRange IsNot Nothing Then
                Append($"'Hunting from {availableMediaId.ToString} to {lastRange.EndId}", DebugMode.Maximum, DebugIndent.None)
                ' Searches after the last reserved ID and keeps the result only if it stays within
                ' that range's EndId.
                availableMediaId = ReadFirstAvailableId(lastReservedMediaId + 1, silentMode)
                If availableMediaId <= lastRange.EndId Then
                    Append($"Found in same range as last reserved, result: {availableMediaId}", DebugMode.Maximum, DebugIndent.None)
                Else
                    availableMediaId = 0
                End If
            End If
        End If

        'if our range is empty, try looking for other ranges
        If availableMediaId <= 0 Then
            'hunt the new ranges from the first item
            For huntOnlyFirstItems As Integer = 0 To 1
                Dim iRanges As IEnumerable(Of MediaRange)

                If huntOnlyFirstItems = 0 Then
                    iRanges = mediaRanges.Where(Function(range) lastRange Is Nothing OrElse range.StartId <> lastRange.StartId)
                Else
                    iRanges = mediaRanges
                End If
                For Each mediaRange As MediaRange In iRanges
                    Append($"'Hunting in range {mediaRange.StartId.ToString} to {mediaRange.EndId.ToString}", DebugMode.Maximum, DebugIndent.None)
                    availableMediaId = ReadFirstAvailableId(mediaRange.StartId, silentMode)
                    If availableMediaId <= mediaRange.EndId Then
                        Append($"Found in range, result: {availableMediaId}", DebugMode.Maximum, DebugIndent.None)
                        Exit For
                    Else
                        availableMediaId = 0
                    End If
                Next
                If availableMediaId <> 0 Then Exit For
            Next

        End If

        If availableMediaId <= 0 Then
            ReportError(String.Format("looking for the next available {0} Media Id", itemType.ToString), String.Format("there are no empty items in the {0} database range(s) allocated for that type of item.", mediaRanges.Count), silentMode)

        Else
            If useReservationSystem Then
                ' Writing the ID back makes the next reserving call start after it, so that call
                ' skips this ID even while it is still unused in the Media table. The exception is
                ' the final all-ranges pass, which can wrap back to it.
                settings(lastReservedMediaIdSetting, "") = availableMediaId.ToString
            End If
        End If
        ExitMethod2(DebugMode.Maximum, "")
        ' 0 means no free ID was found in any range, or a database step failed.
        Return availableMediaId
    End Function

#End Region

#End Region

End Class
