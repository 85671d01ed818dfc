' Saves a clock to SQL Server and reads clock assignment data back. Each method opens its own
' connection from _MyriadDatabase and reports errors through ReportError, passing silentMode
' along. Saving a clock runs in a fixed order: upsert the Clocks row to learn its reference,
' rewrite its song and link category rules under that reference, then delete its ClockItems lines
' and, for advanced clocks, insert them again. The read side maps ClockAssignmentSetItems rows
' into ClockAssignmentItem objects through one shared row mapper, either for a single hour or for
' a whole assignment set chosen by reference or by the station's default flag. Failures are
' reported and turned into False, 0, -1 or Nothing rather than thrown.
Imports GaldeLio.Common5
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadDatabaseCore5.Schedule.Rules
Imports GaldeLio.MyriadMediaEngineCore5

Imports System
Imports System.Runtime.CompilerServices
Imports System.Collections.Generic
Imports System.Collections.Concurrent
Imports System.Data.SqlClient
Imports System.Data.Common
Imports System.Transactions
Imports System.Globalization
Imports System.Xml.Linq
Imports Newtonsoft.Json

Imports GaldeLio.Common5.DebugFunctions

Namespace Schedule

Partial Public Class Storage
   Implements System.ComponentModel.INotifyPropertyChanged


#Region "Clock and Clock assignment Functions"
   ''' <summary>
   ''' Returns True only after the clock row, its rule sets and, for advanced clocks, all its lines
   ''' are written. Any early return gives False after reporting, and this method itself undoes none
   ''' of the steps already done.
   ''' </summary>
   Friend Function WriteClockInternal(clock As Clock, tnScope As TransactionScope, silentMode As Boolean) As Boolean
      EnterMethod2(DebugMode.Normal, $"Writing Clock '{clock?.ClockName}'")

      ' Missing inputs are rejected before any connection is opened.
      If _MyriadDatabase Is Nothing Then
         ExitMethod2(DebugMode.Normal, "No database object")
         Return False
      End If
      If clock Is Nothing Then
         ExitMethod2(DebugMode.Normal, "No Clock object")
         Return False
      End If
      If tnScope Is Nothing Then
         ExitMethod2(DebugMode.Normal, "No Transaction object")
         Return False
      End If


      With clock
         ' A blank or whitespace name is refused, so every clock saved here has a name.
         If String.IsNullOrWhiteSpace(clock.ClockName) Then
            ExitMethod2(DebugMode.Normal, "Clock has no Name")
            Return False
         End If

         Try
            Using sqlConnection As SqlConnection = _MyriadDatabase.GetNewDbConnection(False)
               Dim sqlText As New XElement("sql")
               ' One batch does the upsert and hands back the reference: a new row returns its
               ' identity, and an existing one echoes @ClockReference. A clock with reference 0
               ' normally matches no row, so it is inserted.
               sqlText.Add("
IF NOT EXISTS(SELECT TOP 1 1 FROM [Clocks] 
  WHERE ClockReference=@ClockReference  )
   BEGIN 
      INSERT INTO [Clocks] (StationId,  ClockName, Mode, Type, StationRulesReference, BackColor, TextColor, Settings)
             VALUES        (@StationId,@ClockName,@Mode,@Type,@StationRulesReference,@BackColor,@TextColor,@Settings)
      SELECT CAST(SCOPE_IDENTITY() AS int)
   END
ELSE
   BEGIN
      UPDATE [Clocks]
             SET Stationid=@StationId,ClockName=@ClockName,Mode=@Mode,Type=@Type,StationRulesReference=@StationRulesReference,BackColor=@BackColor,TextColor=@TextColor, [Settings] = @Settings
             WHERE ClockReference=@ClockReference 
      SELECT @ClockReference
   END
")

               ___BRDebug.Append($"Trying to update Clock '{ .ClockName}'", DebugMode.Normal, DebugIndent.None)
               Using sqlCommand As New SqlCommand(sqlText.Value, sqlConnection)
                  sqlCommand.Parameters.Add("@ClockReference", SqlDbType.Int).Value = .ClockReference
                  sqlCommand.Parameters.Add("@StationId", SqlDbType.Int).Value = .StationId
                  sqlCommand.Parameters.Add("@ClockName", SqlDbType.NVarChar).Value = .ClockName
                  sqlCommand.Parameters.Add("@Mode", SqlDbType.Int).Value = .HourMode
                  sqlCommand.Parameters.Add("@Type", SqlDbType.Int).Value = .ClockType
                  sqlCommand.Parameters.Add("@StationRulesReference", SqlDbType.Int).Value = .StationRulesReference
                  ' BackColor is written as an invariant-culture string so the stored text does
                  ' not depend on the machine's locale, and a missing colour becomes NULL.
                  sqlCommand.Parameters.Add("@BackColor", SqlDbType.NVarChar).Value = If(Not .BackColor.HasValue, DBNull.Value, .BackColor.Value.ToString(CultureInfo.InvariantCulture))
                  sqlCommand.Parameters.Add("@TextColor", SqlDbType.NVarChar).Value = DBNull.Value
                  ' Settings is stored as a JSON string of the whole settings object.
                  sqlCommand.Parameters.Add("@Settings", SqlDbType.NVarChar).Value = JsonConvert.SerializeObject(clock.Settings)

                  Try
                     ' A result of 0 is treated as failure. A NULL scalar would make CInt throw
                     ' and land in the outer catch below.
                     Dim result As Integer = CInt(ExecuteScalarRetry(sqlCommand, 5, 10))
                     If result = 0 Then
                        ___BRDebug.Append("failed to update/insert Clock somehow", DebugMode.Normal, DebugIndent.None)
                        ReportError($"adding the new Clock {.ClockName} to the database", Nothing, silentMode)
                        ExitMethod2(DebugMode.Normal, "Failed to write")
                        Return False
                     End If
                     ' Example: a new clock with reference 0 whose insert returns 42 gets
                     ' ClockReference 42, and every song and link rule set gets SetReference 42.
                     ' This must happen before the rule and line writes below, which all key on
                     ' .ClockReference.
                     If clock.ClockReference = 0 Then
                        clock.ClockReference = result
                        For Each ruleSet As RuleSet In clock.SongCategoryRules.Values
                           ruleSet.SetReference = result
                        Next
                        For Each ruleSet As RuleSet In clock.LinkCategoryRules.Values
                           ruleSet.SetReference = result
                        Next
                     End If

                     ' Song rules are handled before link rules. For each, the old rows for this
                     ' station, clock and item type are deleted and the current rule sets are
                     ' written in their place.
                     For Each itemType As MyriadItemTypes In {MyriadItemTypes.Song, MyriadItemTypes.Link}
                        'Remove the existing Clock Category RuleItems for this clock
                        Using sqlCommandDeleteCategoryRuleItems As New SqlCommand("DELETE FROM ScheduleRules WHERE StationId=@stationId AND SetType=@SetType AND SetReference=@SetReference AND ItemType=@ItemType", sqlConnection)
                           sqlCommandDeleteCategoryRuleItems.Parameters.AddWithValue("@StationId", .StationId)
                           sqlCommandDeleteCategoryRuleItems.Parameters.AddWithValue("@SetType", CInt(RuleSet.SetTypeEnum.ClockItemRules))
                           sqlCommandDeleteCategoryRuleItems.Parameters.AddWithValue("@SetReference", .ClockReference)
                           sqlCommandDeleteCategoryRuleItems.Parameters.AddWithValue("@ItemType", CInt(itemType))

                           ' A failed delete is only reported; the method still goes on to write
                           ' the rule sets.
                           Try
                              ExecuteNonQueryRetry(sqlCommandDeleteCategoryRuleItems, 5, 250)
                           Catch ex As Exception
                              ReportError($"removing the existing Clock Category Rules for Clock {.ClockReference}", ex, silentMode)
                           End Try
                        End Using

                        'Add or update the Clock Category ruleItems
                        Dim ruleSetLists As List(Of RuleSet) = Nothing
                        ' ruleSetLists would stay Nothing for any other item type, but the loop
                        ' only yields Song and Link.
                        Select Case itemType
                           Case MyriadItemTypes.Link
                              ruleSetLists = clock.LinkCategoryRules.Values.ToList
                           Case MyriadItemTypes.Song
                              ruleSetLists = clock.SongCategoryRules.Values.ToList
                        End Select

                        ' A failure here ends the save with False before the clock lines are
                        ' touched.
                        If Not WriteRuleSetsToConnection(clock.StationId, ruleSetLists, sqlConnection, silentMode) Then
                           ExitMethod2(DebugMode.Normal, "Failed to write Rule Sets")
                           Return False
                        End If
                     Next

                     'Remove the existing clockitems
                     Using sqlCommandDeleteAllClockItems As New SqlCommand("DELETE FROM ClockItems WHERE ClockReference=@ClockReference", sqlConnection)
                        sqlCommandDeleteAllClockItems.Parameters.AddWithValue("@ClockReference", .ClockReference)

                        Try
                           sqlCommandDeleteAllClockItems.ExecuteScalar()
                        Catch ex As Exception
                           ReportError($"removing the existing Clock lines for '{ .ClockName}'", ex, silentMode)
                           ExitMethod2(DebugMode.Normal, "Failed")
                           Return False
                        End Try
                     End Using
                     If .ClockType = Clock.ClockTypeEnum.AdvancedClock Then
                        'Add or update the new clock lines
                        Dim sqlTextLines As String = "INSERT INTO [dbo].[ClockItems]
           ([ClockReference]
           ,[LineNumber]
           ,[Type]
           ,[MediaID]
           ,[ItemReference]
           ,[ReferenceDateUtc]
           ,[ReferenceLength]
           ,[Information1]
           ,[Information2]
           ,[Information3]
           ,[Information4]
           ,[Information5]
           ,[Information6]
           ,[InformationString1]
           ,[InformationString2]
           ,[InformationString3]
           ,[InformationString4]
           ,[InformationString5]
           ,[InformationString6]
           ,[Settings]
           ,[ChainType])
     VALUES
           (@ClockReference
           ,@LineNumber
           ,@Type
           ,@MediaID
           ,@ItemReference
           ,@ReferenceDateUtc
           ,@ReferenceLength
           ,@Information1
           ,@Information2
           ,@Information3
           ,@Information4
           ,@Information5
           ,@Information6
           ,@InformationString1
           ,@InformationString2
           ,@InformationString3
           ,@InformationString4
           ,@InformationString5
           ,@InformationString6
           ,@Settings
           ,@ChainType)
"
                        ' One command is prepared once with typed parameters and reused for every
                        ' line. Only the values change per line, and each parameter starts at NULL
                        ' or a neutral value.
                        Using sqlCommandLines As New SqlCommand(sqlTextLines, sqlConnection)
                           sqlCommandLines.Parameters.Add("@ClockReference", SqlDbType.Int).Value = .ClockReference
                           sqlCommandLines.Parameters.Add("@LineNumber", SqlDbType.Int).Value = 0
                           sqlCommandLines.Parameters.Add("@Type", SqlDbType.Int).Value = 0
                           sqlCommandLines.Parameters.Add("@MediaID", SqlDbType.Int).Value = DBNull.Value
                           sqlCommandLines.Parameters.Add("@ItemReference", SqlDbType.NVarChar).Value = DBNull.Value
                           sqlCommandLines.Parameters.Add("@ReferenceDateUtc", SqlDbType.DateTime2).Value = DBNull.Value
                           sqlCommandLines.Parameters.Add("@ReferenceLength", SqlDbType.Float).Value = DBNull.Value

                           For i As Integer = 1 To 6
                              sqlCommandLines.Parameters.Add("@Information" & ToInvariantString(i), SqlDbType.Float).Value = DBNull.Value
                              sqlCommandLines.Parameters.Add("@InformationString" & ToInvariantString(i), SqlDbType.NVarChar).Value = DBNull.Value
                           Next

                           ' Settings and ChainType get placeholders here; both are overwritten
                           ' for every line.
                           sqlCommandLines.Parameters.Add("@Settings", SqlDbType.NVarChar).Value = ""

                           sqlCommandLines.Parameters.Add("@ChainType", SqlDbType.Int).Value = 0 'no chain


                           Dim lineCount As Integer = .ClockItems.Count

                           For lineIndex As Integer = 1 To lineCount

                              Dim logItem As LogItem = .ClockItems(lineIndex - 1)


                              With logItem
                                 sqlCommandLines.Parameters("@LineNumber").Value = lineIndex
                                 sqlCommandLines.Parameters("@Type").Value = .ItemType
                                 ' Non-positive media ids, blank references and the default Date
                                 ' are stored as NULL.
                                 sqlCommandLines.Parameters("@MediaID").Value = If(.MediaId <= 0, DBNull.Value, .MediaId)
                                 sqlCommandLines.Parameters("@ItemReference").Value = If(String.IsNullOrWhiteSpace(.ItemReference), DBNull.Value, .ItemReference)
                                 sqlCommandLines.Parameters("@ReferenceDateUtc").Value = If(.ReferenceDateTimeUtc = Nothing, DBNull.Value, .ReferenceDateTimeUtc)
                                 Dim p As ClockItemSettings
                                 sqlCommandLines.Parameters("@ReferenceLength").Value = DBNull.Value

                                 ' For scheduled item types, the chosen attributes are copied into
                                 ' the item's own Information slots before they are written, so
                                 ' this step changes the LogItem in memory.
                                 Select Case .ItemType
                                    Case MyriadItemTypes.Link, MyriadItemTypes.SongFromPlaylist, MyriadItemTypes.Song, MyriadItemTypes.Stopset, MyriadItemTypes.CartPlay
                                       'Write the attributes back
                                       If .SchedulerSettings?.ItemAttributes IsNot Nothing Then
                                          ' Each attribute type from Category to Era maps to
                                          ' Information(1 + its enum value); for example, a type
                                          ' with value 2 fills Information(3). Only the first
                                          ' matching attribute is used.
                                          For attributeType As AttributeTypeInfo.AttributesTypeEnum = AttributeTypeInfo.AttributesTypeEnum.Category To AttributeTypeInfo.AttributesTypeEnum.Era
                                             Dim currentAttributeType As AttributeTypeInfo.AttributesTypeEnum = attributeType
                                             Dim selectedAttribute = .SchedulerSettings.ItemAttributes.
                                               Where(Function(w) w.AttributeType = currentAttributeType).
                                               FirstOrDefault
                                             ' A missing or non-positive attribute is stored as
                                             ' -1, not 0, so the zero-to-NULL rule below still
                                             ' writes it as a value.
                                             If selectedAttribute Is Nothing OrElse selectedAttribute.AttributeNumber <= 0 Then
                                                .Information(1 + CInt(currentAttributeType)) = -1
                                             Else
                                                .Information(1 + CInt(currentAttributeType)) = selectedAttribute.AttributeNumber
                                             End If
                                          Next
                                       End If
                                 End Select

                                 For i As Integer = 1 To 6
                                    ' Numeric slots equal to zero and blank string slots are
                                    ' written as NULL.
                                    sqlCommandLines.Parameters("@Information" & ToInvariantString(i)).Value = If(.Information(i).Equals(0.0F), DBNull.Value, .Information(i))
                                    sqlCommandLines.Parameters("@InformationString" & ToInvariantString(i)).Value = If(String.IsNullOrWhiteSpace(.InformationString(i)), DBNull.Value, .InformationString(i))
                                 Next

                                 ' Per-line settings are captured from the item and serialized
                                 ' with default values left out, which keeps the stored JSON
                                 ' short.
                                 p = New ClockItemSettings
                                 p.ReadFromLogItem(logItem)
                                 sqlCommandLines.Parameters("@Settings").Value = JsonConvert.SerializeObject(p, New JsonSerializerSettings With {.DefaultValueHandling = DefaultValueHandling.Ignore})
                                 sqlCommandLines.Parameters("@ChainType").Value = .ChainType
                                 ' A failed line insert is reported and the save ends with False.
                                 ' Lines already written are left as they are.
                                 Try
                                    ExecuteNonQueryRetry(sqlCommandLines, 5, 250)
                                 Catch ex As Exception
                                    ReportError($"adding Clock line {lineIndex} for '{ clock.ClockName}'", ex, silentMode)
                                    ExitMethod2(DebugMode.Normal, "Failed to write Clock lines")
                                    Return False
                                 End Try

                              End With
                           Next
                        End Using
                     End If

                     ExitMethod2(DebugMode.Normal, "Success")
                     Return True

                  Catch ex As Exception
                     ' Catches failures from the upsert, the scalar conversion, and the rule and
                     ' line steps that are not caught locally.
                     ReportError($"adding the new Clock {.ClockName} to the database", ex, silentMode)
                     ExitMethod2(DebugMode.Normal, "Failed to write (with exception)")
                     Return False
                  End Try
               End Using
            End Using
         Catch ex As Exception
            ' Reached when the connection or the command cannot be created.
            ReportError($"getting a connection to the database to save the Clock {.ClockName}", ex, silentMode)
            ExitMethod2(DebugMode.Normal, "Failed to connect (with exception)")
            Return False
         End Try
      End With

   End Function

   ''' <summary>
   ''' Returns the assignment row of a set for one hour. It returns Nothing when there is no
   ''' database, the hour is the default Date, no row matches or a step fails.
   ''' </summary>
   Public Function ReadClockAssignmentForHour(setReference As Integer, hourDateTimeUtc As Date, silentMode As Boolean) As ClockAssignmentItem
      If _MyriadDatabase Is Nothing Then
         Return Nothing
      End If
      If hourDateTimeUtc = Nothing Then Return Nothing
      Dim loadDateTimeUtc As Date = hourDateTimeUtc
      ' The UTC hour is converted to local time and passed through
      ' ConvertHourDateTimeToDefaultBaseHourDateTime. That result, not the caller's value, is what
      ' the query matches against the HourDateTimeUtc column.
      Dim useDateTime As Date = ConvertHourDateTimeToDefaultBaseHourDateTime(loadDateTimeUtc.ToLocalTime)
      Try
         Using sqlConnection As SqlConnection = _MyriadDatabase.GetNewDbConnection(False)
            Using sqlCommand = New SqlCommand("SELECT * FROM ClockAssignmentSetItems WHERE SetReference=@setReference AND HourDateTimeUtc=@hourDateTimeUtc ", sqlConnection)
               sqlCommand.Parameters.AddWithValue("@setReference", setReference)
               sqlCommand.Parameters.AddWithValue("@hourDateTimeUtc", useDateTime)

               Try
                  Using sqlReader As SqlDataReader = ExecuteReaderRetry(sqlCommand, 5, 250)
                     ' Only the first matching row is used.
                     If sqlReader.Read Then
                        Return FillClockAssignmentItemFromReader(sqlReader)
                     End If
                  End Using
               Catch ex As Exception
                  ' Read errors are reported and then fall through to return Nothing.
                  ReportError($"reading the Clock Assignment for {hourDateTimeUtc.ToLocalTime}", ex, silentMode)
               End Try
               Return Nothing
            End Using
         End Using
      Catch ex As Exception
         ReportError($"getting a connection to the database to read the Clock Assignment for {hourDateTimeUtc.ToLocalTime}", ex, silentMode)
         Return Nothing
      End Try
   End Function

   ''' <summary>
   ''' Maps the reader's current row. Both the single-hour read and the whole-set read use it, so
   ''' both fill items the same way. The ClockInfo carries only the clock reference, copied from the
   ''' same column, and SafeItem is given the fallback value for each column.
   ''' </summary>
   Private Function FillClockAssignmentItemFromReader(reader As SqlDataReader) As ClockAssignmentItem
      Return New ClockAssignmentItem With {
         .SetReference = SafeItem(Of Integer)(reader, "SetReference", 0),
         .HourDateTimeUtc = SafeItem(Of Date)(reader, "HourDateTimeUtc", Nothing),
         .ClockReference = SafeItem(Of Integer)(reader, "ClockReference", 0),
         .ClockInfo = New ClockInfo With {
            .ClockReference = SafeItem(Of Integer)(reader, "ClockReference", 0)
         }
      }
   End Function

   ''' <summary>
   ''' Return values: 0 when there is no database object or the connection fails (False converts to
   ''' 0), -1 for a negative station id, and 0 when the query fails.
   ''' </summary>
   Public Function ReadDefaultClockAssignmentSetReference(stationId As Integer, silentMode As Boolean) As Integer
      If _MyriadDatabase Is Nothing Then
         Return False
      End If

      ' A negative station id is rejected before any connection is opened.
      If stationId < 0 Then Return -1
      Dim result As Integer
      Try
         Using sqlConnection As SqlConnection = _MyriadDatabase.GetNewDbConnection(False)
            ' If several sets are flagged default for the station, the scalar comes from the first
            ' row returned.
            Using sqlCommand As New SqlCommand("SELECT SetReference FROM ClockAssignmentSets WHERE StationId=@StationId AND IsDefault=@IsDefault", sqlConnection)
               sqlCommand.Parameters.AddWithValue("@StationId", stationId)
               sqlCommand.Parameters.AddWithValue("@IsDefault", True)
               Try
                  ' If no set is flagged default and the scalar comes back as Nothing, CInt yields
                  ' 0.
                  result = CInt(ExecuteScalarRetry(sqlCommand, 5, 250))
                  Return result
               Catch ex As Exception
                  ReportError($"reading the default Clock Assignment Set for station {stationId}", ex, silentMode)
                  Return 0
               End Try

            End Using

         End Using
      Catch ex As Exception
         ReportError($"getting a connection to the database to read the default Clock Assignment Set for station {stationId}", ex, silentMode)
         Return False
      End Try
   End Function

   ''' <summary>
   ''' Loads a set header and its hourly items. A non-zero setReference selects by reference; the
   ''' Integer is read as a Boolean, so negative values count too. A setReference of 0 selects the
   ''' station's default set: for example, setReference 0 and stationId 3 loads the default set of
   ''' station 3.
   ''' </summary>
   Function ReadClockAssignmentSet(setReference As Integer, stationId As Integer, silentMode As Boolean) As ClockAssignmentSet
      Try
         Using sqlConnection As SqlConnection = _MyriadDatabase.GetNewDbConnection(False)

            If sqlConnection Is Nothing Then
               Return Nothing
            End If
            Try
               ' The set is created before querying, so when no header row is found it is returned
               ' empty with SetReference 0 rather than as Nothing.
               Dim result As New ClockAssignmentSet
               With result

                  Dim sqlText As String = "SELECT * FROM ClockAssignmentSets"
                  If setReference Then
                     sqlText &= " WHERE SetReference=@SetReference"
                  Else
                     sqlText &= " WHERE StationId=@StationId AND IsDefault=@IsDefault"
                  End If
                  Using sqlCommand As New SqlCommand(sqlText, sqlConnection)
                     If setReference Then
                        sqlCommand.Parameters.AddWithValue("@SetReference", setReference)
                     Else
                        sqlCommand.Parameters.AddWithValue("@StationId", stationId)
                        sqlCommand.Parameters.AddWithValue("@IsDefault", True)
                     End If

                     Try
                        ' The Using block closes this reader before the items query runs on the
                        ' same connection. A SqlConnection allows only one open reader at a time
                        ' by default.
                        Using sqlReader As SqlDataReader = ExecuteReaderRetry(sqlCommand, 5, 250)
                           If sqlReader.Read Then
                              .SetReference = SafeItem(Of Integer)(sqlReader, "SetReference", 0)
                              .StationId = SafeItem(Of Integer)(sqlReader, "StationId", 0)
                              .SetName = SafeItem(sqlReader, "SetName", "")
                              .IsDefault = SafeItem(Of Boolean)(sqlReader, "IsDefault", False)

                           End If
                        End Using
                     Catch ex As Exception
                        ' A failed header read is reported but the method continues, and the
                        ' SetReference check below then skips the items.
                        ReportError($"reading the Clock Assignment set {setReference} from the database", ex, silentMode)
                     End Try
                  End Using
                  If .SetReference > 0 Then
                     ' Items come back in hour order, so ClockAssignmentItems ends up sorted by
                     ' HourDateTimeUtc.
                     Dim sqlText2 As String = "SELECT * FROM ClockAssignmentSetItems WHERE SetReference=@SetReference ORDER BY HourDateTimeUtc"
                     Using sqlCommand As New SqlCommand(sqlText2, sqlConnection)
                        sqlCommand.Parameters.AddWithValue("@SetReference", .SetReference)
                        Try
                           Using sqlReader As SqlDataReader = ExecuteReaderRetry(sqlCommand, 5, 250)
                              While sqlReader.Read
                                 Dim clockAssignmentItem As ClockAssignmentItem = FillClockAssignmentItemFromReader(sqlReader)
                                 .ClockAssignmentItems.Add(clockAssignmentItem)
                              End While
                           End Using
                        Catch ex As Exception
                           ' Items read before a failure stay in the list.
                           ReportError($"reading the Clock Assignmentitems for '{ .SetName}' from the database", ex, silentMode)
                        End Try
                     End Using
                  End If
               End With
               ' The edited flag is cleared after all filling is done, so the returned set starts
               ' unedited.
               result.IsEdited = False
               Return result
            Catch ex As Exception
               ReportError($"creating a SQL Command to read Clock Assignment set {setReference} from the database", ex, silentMode)
               Return Nothing
            End Try
         End Using
      Catch ex As Exception
         ReportError($"opening a connection to the database to read Clock Assignment set {setReference}", ex, silentMode)
         Return Nothing

      End Try

   End Function

#End Region

End Class

End Namespace
