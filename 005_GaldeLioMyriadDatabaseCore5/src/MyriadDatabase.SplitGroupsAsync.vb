' Reads and writes SplitGroup rows in the SplitGroups table, one set per station. Reading builds a
' query that can be filtered by station and maps each row through SafeItem with fallback values.
' Writing runs inside a transaction scope: it can first delete the station's rows, then upsert
' each item through WriteSplitGroupInternalAsync on the same connection. The transaction completes
' only when every item succeeds. A shared _WritingSplitGroupsInProgress flag turns away
' overlapping writes and is cleared on each exit after it has been set.
Imports System.Transactions
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadCore5.Splits
Imports System.Data.SqlClient
Imports System.Text
Imports CsvHelper


Partial Public Class MyriadDatabase


  Inherits MyriadDatabaseBase

#Region "SplitGroups"

  ''' <summary>
  ''' Returns groups with GroupId above zero in ascending GroupId order, and all stations when
  ''' stationId is Nothing. A failure while reading rows is reported, and the rows collected so far
  ''' are still returned. Nothing is returned only when the command or the connection cannot be
  ''' created.
  ''' </summary>
  Public Async Function ReadSplitGroupsAsync(stationId As Integer?, silentMode As Boolean) As Task(Of List(Of SplitGroup))

    Try

      Using cn As SqlConnection = Await GetNewDbConnectionAsync(False)

        Try

          Dim outputItems As New List(Of SplitGroup)

          Dim sb As New StringBuilder("SELECT * FROM SplitGroups WHERE GroupId>0 ")
          ' The station filter is added only when a value is given, so the parameter must be added
          ' under the same condition.
          If stationId.HasValue Then sb.Append(" AND StationId=@stationId")
          sb.Append(" ORDER BY GroupId ASC")

          Using cmm As New SqlCommand(sb.ToString, cn)
            If stationId.HasValue Then cmm.Parameters.AddWithValue("@stationid", stationId.Value)

            Try

              Using dr As SqlDataReader = Await cmm.ExecuteReaderAsync
                Do While Await dr.ReadAsync

                  Dim x As New SplitGroup

                  With x
                    .GroupId = SafeItem(dr, "GroupId", 0)
                    .GroupTitle = SafeItem(dr, "GroupTitle", "")
                    .IsSweeper = SafeItem(dr, "IsSweeper", False)
                    .MediaId = SafeItem(dr, "MediaId", 0)
                    ' Lengths are stored in seconds. The -1.0 fallback given to SafeItem becomes a
                    ' length of minus one second.
                    .PriorityLength = TimeSpan.FromSeconds(SafeItem(dr, "PriorityLength", -1.0R))
                    .ShortestLength = TimeSpan.FromSeconds(SafeItem(dr, "ShortestLength", -1.0R))
                    .LongestLength = TimeSpan.FromSeconds(SafeItem(dr, "LongestLength", -1.0R))
                    outputItems.Add(x)
                  End With

                Loop
              End Using

            Catch ex As Exception
              ___BRDebug.ReportError("reading the Split Groups from the database", ex, silentMode)
            End Try

          End Using

          Return outputItems

        Catch ex As Exception
          ___BRDebug.ReportError("creating a SQL Command to read the Split Groups from the database", ex, silentMode)
          Return Nothing
        End Try

      End Using

    Catch ex As Exception
      ___BRDebug.ReportError("opening a connection to the database to read the Split Groups ", ex, silentMode)
      Return Nothing
    End Try

  End Function

  ''' <summary>
  ''' Returns False without touching the database when stationId is negative, items is Nothing, or
  ''' another write has set the flag. On a failure, earlier deletes and upserts are not committed.
  ''' </summary>
  Public Async Function WriteSplitGroupsAsync(stationId As Integer, items As List(Of SplitGroup), replaceAllExisting As Boolean, silentMode As Boolean) As Task(Of Boolean)

    ___BRDebug.EnterMethod2(DebugMode.Normal, "")

    If stationId < 0 Then
      ___BRDebug.ExitMethod2(DebugMode.Normal, "No stationId supplied")
      Return False
    End If

    If items Is Nothing Then
      ___BRDebug.ExitMethod2(DebugMode.Normal, "No items supplied")
      Return False
    End If

    ' The flag is set only after the argument checks, so those early returns leave it untouched.
    ' Each later return path clears it again.
    If _WritingSplitGroupsInProgress Then
      ___BRDebug.ExitMethod2(DebugMode.Normal, "already writing groups")
      Return False
    Else
      _WritingSplitGroupsInProgress = True
    End If

    Try

      ' The connection is opened inside the scope so that the delete and every upsert belong to
      ' one ReadCommitted transaction.
      Using tx As TransactionScope = CreateTransactionScope(IsolationLevel.ReadCommitted)

        Using cn As SqlConnection = Await GetNewDbConnectionAsync(False)

          ' With replaceAllExisting, rows for this station that are not in items disappear.
          ' Without it, they remain, and matching GroupIds are updated in place.
          If replaceAllExisting Then

            Try
              Dim cmm As New SqlCommand("DELETE FROM SplitGroups WHERE StationId=@stationId", cn)
              cmm.Parameters.AddWithValue("@stationId", stationId)
              Await ExecuteNonQueryRetryAsync(cmm, 5, 250)
            Catch ex As Exception
              ___BRDebug.ReportError("removing the old Split Groups from the database", ex, silentMode)
              _WritingSplitGroupsInProgress = False
              ___BRDebug.ExitMethod2(DebugMode.Normal, "Failed to remove old items from DB")
              Return False
            End Try

          End If

          ' Stops at the first item that fails. Because tx.Complete is then never reached,
          ' disposing the scope rolls back the delete as well.
          For Each item As SplitGroup In items

            If Not Await WriteSplitGroupInternalAsync(cn, stationId, item, silentMode) Then
              _WritingSplitGroupsInProgress = False
              ___BRDebug.ExitMethod2(DebugMode.Normal, "Failed to write a group to DB")
              Return False
            End If

          Next

          ' This only marks the transaction for commit. The commit happens when the scope is
          ' disposed at the end of the Using block.
          tx.Complete()

          _WritingSplitGroupsInProgress = False
          ___BRDebug.ExitMethod2(DebugMode.Normal, "success")
          Return True

        End Using

      End Using

    Catch ex As Exception
      ___BRDebug.ReportError("getting a database connection to write the Split Groups", ex, silentMode)
      _WritingSplitGroupsInProgress = False
      ___BRDebug.ExitMethod2(DebugMode.Normal, "failed")
      Return False
    End Try

  End Function

  ''' <summary>
  ''' Inserts the group when no row matches StationId and GroupId, and otherwise updates that row.
  ''' It uses the caller's connection, so it joins any transaction the caller has open. It returns
  ''' False, after reporting, when no row is affected or the command throws.
  ''' </summary>
  Friend Async Function WriteSplitGroupInternalAsync(cn As SqlConnection, stationId As Integer, splitGroup As SplitGroup, silentMode As Boolean) As Task(Of Boolean)


    Dim item As SplitGroup = splitGroup

    Dim q As XElement
    q = <sql>
IF NOT EXISTS(SELECT TOP 1 1 FROM [SplitGroups] 
WHERE StationId=@StationId AND GroupId=@groupId)
  BEGIN 
    INSERT INTO [SplitGroups] (StationId, GroupId, GroupTitle, IsSweeper, MediaId, PriorityLength, ShortestLength, LongestLength)
    VALUES                    (@StationId,@GroupId,@GroupTitle,@IsSweeper,@MediaId,@PriorityLength,@ShortestLength,@LongestLength)
  END
ELSE
  BEGIN
    UPDATE [SplitGroups]
        SET [StationId] = @StationId
            ,[GroupTitle] = @GroupTitle
            ,[IsSweeper] = @IsSweeper
            ,[MediaId] = @MediaId
            ,[PriorityLength] = @PriorityLength
            ,[ShortestLength] = @ShortestLength
            ,[LongestLength]=@LongestLength
        WHERE StationId=@StationId AND GroupId=@GroupId 
  END
</sql>

    ___BRDebug.Append(String.Format("Trying to update SplitGroup '{0}'", item.ToString), DebugMode.Normal, DebugIndent.None)

    Using cmm As New SqlCommand(q.Value, cn)

      With cmm
        .Parameters.Add("@StationId", SqlDbType.Int).Value = stationId
        .Parameters.Add("@GroupId", SqlDbType.Int).Value = item.GroupId
        .Parameters.Add("@GroupTitle", SqlDbType.NVarChar).Value = item.GroupTitle
        .Parameters.Add("@IsSweeper", SqlDbType.Bit).Value = item.IsSweeper
        ' A MediaId of 0 is written as NULL, so 0 stands for "no media" rather than a real id.
        .Parameters.Add("@MediaId", SqlDbType.Int).Value = If(item.MediaId = 0, DBNull.Value, item.MediaId)
        ' TimeSpans are stored as single-precision seconds. For example, 1 minute 30.5 seconds is
        ' written as 90.5 and read back with TimeSpan.FromSeconds.
        .Parameters.Add("@PriorityLength", SqlDbType.Real).Value = item.PriorityLength.TotalSeconds
        .Parameters.Add("@ShortestLength", SqlDbType.Real).Value = item.ShortestLength.TotalSeconds
        .Parameters.Add("@LongestLength", SqlDbType.Real).Value = item.LongestLength.TotalSeconds
      End With

      Try

        Dim ra = Await ExecuteNonQueryRetryAsync(cmm, 5, 10)

        ' Either the INSERT or the UPDATE branch should affect exactly one row. Zero rows affected
        ' is treated as a failure even though no exception was raised.
        If ra = 0 Then
          ___BRDebug.Append("failed to update/insert split group somehow", DebugMode.Normal, DebugIndent.None)
          ___BRDebug.ReportError($"adding the new split group {item.GroupId} to the database", Nothing, silentMode)
          Return False
        End If

        Return True
      Catch ex As Exception
        ___BRDebug.ReportError($"adding the new split group {item.GroupId} to the database", ex, silentMode)
        Return False
      End Try

    End Using

  End Function

#End Region

End Class
