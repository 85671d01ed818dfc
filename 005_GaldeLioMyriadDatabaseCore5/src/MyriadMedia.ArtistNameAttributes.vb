' Stores artist names and per-item attribute and deck rows in a SQL Server database for media
' items. ReadOrInsertArtistNameAsync opens its own connection and runs a single scalar statement
' that yields the artist's numeric key. WriteItemAttributesAsync instead runs entirely on a
' connection and transaction the caller supplies, so the caller decides when its deletes and
' inserts commit or roll back. It replaces an item's attributes wholesale: old rows are deleted
' first, then the distinct new set is inserted. When deck updating is requested and the scheduling
' settings enable enhanced mode, the category deck rows are rebuilt the same way.
Imports System.Data.SqlClient
Imports GaldeLio.Common5.BRColours
Imports GaldeLio.Common5.SystemTrace
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadMediaEngineCore5.MediaTools
Imports GaldeLio.Common5

Partial Public Class MyriadMedia
   Implements IMedia, System.ComponentModel.INotifyPropertyChanged


#Region "Artwork Property"

   ''' <summary>
   ''' Returns the key produced by the insert-or-update statement, or 0 on any failure. The Return
   ''' False lines convert to 0 for this Integer function, so callers see 0 for a blank name, a zero
   ''' scalar result or an exception alike.
   ''' </summary>
   Public Async Function ReadOrInsertArtistNameAsync(artistName As String, silentMode As Boolean) As Task(Of Integer)

      BRDebug.EnterMethod(DebugMode.Maximum, "")

      ' A null, empty or whitespace-only name never reaches the database.
      If System.String.IsNullOrWhiteSpace(artistName) Then
         BRDebug.ExitMethod(DebugMode.Maximum, "No artist name specified")
         Return False
      End If

      Try
         ' Uses a fresh connection per call rather than a caller's transaction, so the artist row
         ' is written independently of any other work in progress.
         Using connection As SqlConnection = Await _MyriadDatabase.GetNewDbConnectionAsync(False)
            Using command As New SqlCommand(InsertOrUpdateArtistsSql.Value, connection)
               command.Parameters.Add("@ArtistName", Data.SqlDbType.NVarChar).Value = artistName

               BRDebug.Append(String.Format("Trying To update Artist '{0}'", artistName), DebugMode.Maximum, DebugIndent.None)
               Try
                  command.Parameters("@ArtistName").Value = artistName
                  ' The scalar result is taken as the artist's key; 0 is treated as the statement
                  ' having produced nothing.
                  Dim result As Integer = Await DatabaseFn.ExecuteScalarRetryAsync(command, 5, 10)
                  If result = 0 Then
                     BRDebug.Append(DebugMode.Maximum, "failed To update/insert artist somehow")
                     BRDebug.ReportError(String.Format("adding the New Artist {0} To the database", artistName), Nothing, silentMode)
                     BRDebug.ExitMethod(DebugMode.Maximum, "Failed To add Artist")
                     Return 0
                  End If

                  BRDebug.ExitMethod(DebugMode.Maximum, $"Returning {result}")
                  Return result

               Catch ex As Exception
                  BRDebug.ReportError(String.Format("adding the New Artist {0} To the database", artistName), ex, silentMode)
                  BRDebug.ExitMethod(DebugMode.Maximum, "failed To write setting")
                  Return False
               End Try

            End Using

         End Using

      Catch ex As Exception
         ' Catches failures to obtain or open the connection, which occur outside the inner Try.
         BRDebug.ReportError(String.Format("opening a connection to the database to add/check the ArtistName '{0}'", artistName), ex, silentMode)
         BRDebug.ExitMethod(DebugMode.Maximum, "Failed")
         Return False
      End Try

   End Function
   ''' <summary>
   ''' The connection and transaction must already be open and owned by the caller; every command
   ''' here enlists in that transaction and none of them commits. Returns False on the first failed
   ''' step, leaving any earlier deletes or inserts for the caller to roll back.
   ''' </summary>
   Public Async Function WriteItemAttributesAsync(mediaId As Integer, stationId As Integer, itemType As MediaItemTypes, attributes As List(Of ItemAttribute), updateDecks As Boolean, connection As SqlConnection, transaction As SqlTransaction, silentMode As Boolean) As Task(Of Boolean)

      BRDebug.EnterMethod(DebugMode.Maximum, "mediaId:" & mediaId)

      ' Zero or negative ids are rejected before anything is deleted.
      If mediaId <= 0 Then
         BRDebug.ExitMethod(DebugMode.Normal, "invalid MediaId")
         Return False
      End If

      ' Deleting every existing row for this item and station first makes the later inserts a full
      ' replacement, so attributes left out of the list are removed.
      Dim sqlStr = "DELETE FROM [MediaAttributes] WHERE MediaId=@MediaId and StationId=@StationId"

      Using deleteCommand As New SqlCommand(sqlStr, connection, transaction)

         deleteCommand.Parameters.Add("@MediaId", Data.SqlDbType.Int).Value = mediaId
         deleteCommand.Parameters.Add("@StationId", Data.SqlDbType.Int).Value = stationId

         Try
            Await DatabaseFn.ExecuteScalarRetryAsync(deleteCommand, 5, 10)
         Catch ex As Exception
            BRDebug.ReportError($"removing any old Attributes for Media item {mediaId}", ex, silentMode)
            BRDebug.ExitMethod("failed to delete from MediaAttributes")
            Return False
         End Try

      End Using

      ' Deck rows are cleared only under the same two conditions that later re-add them, keeping
      ' the two steps paired.
      If updateDecks AndAlso _MyriadDatabase.DatabaseSettings.Scheduling.EnhancedMode Then

         Using deckDeleteCommand As New SqlCommand("DELETE FROM MediaDeck WHERE MediaId=@MediaID AND StationId=@StationId", connection, transaction)
            deckDeleteCommand.Parameters.Add("@MediaId", Data.SqlDbType.Int).Value = mediaId
            deckDeleteCommand.Parameters.Add("@StationId", Data.SqlDbType.Int).Value = stationId
            DatabaseFn.ExecuteNonQueryRetry(deckDeleteCommand, 5, 250)

         End Using

      End If


      ' A null or empty list still leaves the deletes above in effect, so the item ends with no
      ' attributes and the method returns True.
      If attributes IsNot Nothing AndAlso attributes.Count > 0 Then

         Dim sqlStr2 = "INSERT INTO [MediaAttributes]
                                   ([MediaId],[StationId],[AttributeType],[AttributeIndex],[AttributeNumber],[AttributeLevel])
                                VALUES
                                    (@MediaId,@StationId, @AttributeType, @AttributeIndex, @AttributeNumber, @AttributeLevel)"
         ' < not sure what happens if you set this and it doesn't exist in the table, does it silently get ignored ?

         Using insertCommand As New SqlCommand(sqlStr2, connection, transaction)

            ' The parameters are created once with placeholder values and then overwritten for
            ' each row, so one command object serves the whole loop.
            insertCommand.Parameters.Add("@MediaId", Data.SqlDbType.Int).Value = mediaId
            insertCommand.Parameters.Add("@StationId", Data.SqlDbType.Int).Value = stationId
            insertCommand.Parameters.Add("@AttributeType", Data.SqlDbType.Int).Value = 0
            insertCommand.Parameters.Add("@AttributeIndex", Data.SqlDbType.Int).Value = 0
            insertCommand.Parameters.Add("@AttributeNumber", Data.SqlDbType.Int).Value = 0
            insertCommand.Parameters.Add("@AttributeLevel", Data.SqlDbType.Int).Value = DBNull.Value

            For Each attribute In attributes.Distinct
               ' Attributes whose number is 0 or negative are skipped silently rather than treated
               ' as errors.
               If attribute.AttributeNumber > 0 Then
                  insertCommand.Parameters("@AttributeType").Value = attribute.AttributeType
                  insertCommand.Parameters("@AttributeIndex").Value = attribute.AttributeIndex
                  insertCommand.Parameters("@AttributeNumber").Value = attribute.AttributeNumber
                  ' A level of 0 is stored as NULL; for example level 3 is written as 3, level 0
                  ' as DBNull.
                  insertCommand.Parameters("@AttributeLevel").Value = If(attribute.AttributeLevel <> 0, attribute.AttributeLevel, DBNull.Value)

                  Try
                     Dim result = Await DatabaseFn.ExecuteNonQueryRetryAsync(insertCommand, 5, 250)
                  Catch ex As Exception
                     BRDebug.ReportError($"adding the Attribute '{attribute.ToString}' to Media item {mediaId}", ex, silentMode)
                     BRDebug.ExitMethod("failed to insert into MediaAttributes")
                     Return False
                  End Try

               End If
            Next

         End Using

         If updateDecks AndAlso _MyriadDatabase.DatabaseSettings.Scheduling.EnhancedMode Then

            Dim deckInsertSqlStr = "INSERT INTO [dbo].[MediaDeck]
           ([MediaId]
           ,[StationId]
           ,[ItemType]
           ,[CategoryIndex]
           ,[CategoryNumber]
           ,[Position])
     VALUES
           (@MediaId
           ,@StationId
           ,@ItemType
           ,@CategoryIndex
           ,@CategoryNumber
           ,@Position)"
            ' Deck rows are built only from the attribute list, after the attribute inserts have
            ' all succeeded.
            Using deckInsertCmd As New SqlCommand(deckInsertSqlStr, connection, transaction)
               deckInsertCmd.Parameters.Add("@MediaId", Data.SqlDbType.Int).Value = mediaId
               deckInsertCmd.Parameters.Add("@StationId", Data.SqlDbType.Int).Value = stationId
               deckInsertCmd.Parameters.Add("@ItemType", Data.SqlDbType.Int).Value = itemType
               deckInsertCmd.Parameters.Add("@CategoryIndex", Data.SqlDbType.Int).Value = 0
               deckInsertCmd.Parameters.Add("@CategoryNumber", Data.SqlDbType.Int).Value = 0
               deckInsertCmd.Parameters.Add("@Position", Data.SqlDbType.Int).Value = 0

               ' Only category-list attributes with a positive number get a deck row. This loop
               ' walks the distinct list, like the attribute insert above.
               For Each attribute In attributes.Distinct
                  If attribute.AttributeType = AttributeTypeInfo.AttributesTypeEnum.CategoryList AndAlso attribute.AttributeNumber > 0 Then
                     ' The station comes from each attribute here, overriding the method's
                     ' stationId that was used for the deletes.
                     deckInsertCmd.Parameters("@StationId").Value = attribute.StationId
                     deckInsertCmd.Parameters("@CategoryIndex").Value = attribute.AttributeIndex
                     deckInsertCmd.Parameters("@CategoryNumber").Value = attribute.AttributeNumber
                     ' Appends the item at the end of its category deck: if the last stored
                     ' position for that station, item type and category is 120, the new row gets
                     ' 150.
                     deckInsertCmd.Parameters("@Position").Value = _MyriadDatabase.ScheduleStorage.ReadLastDeckPosition(attribute.StationId, itemType, attribute.AttributeNumber, silentMode) + 30 ' add another 30 to the last position in the deck
                     Try
                        Dim result = DatabaseFn.ExecuteNonQueryRetry(deckInsertCmd, 5, 250) <> 0
                     Catch ex As Exception
                        BRDebug.ReportError($"adding the Attribute '{attribute.ToString}' to Media Catgegory Deck {mediaId}", ex, silentMode)
                        BRDebug.ExitMethod("failed to insert into MediaAttributes")
                        Return False
                     End Try

                  End If

               Next ' attribure 

            End Using ' deck cmd

         End If

      End If

      ' Reached when every delete and insert succeeded, or when there was nothing to insert.
      BRDebug.ExitMethod(DebugMode.Maximum, "")
      Return True
   End Function

#End Region ' Attributes


End Class
