' Provides the SQL Server access for attribute types, stations and station attributes. Attribute
' types are seeded so that every value of AttributesTypeEnum has a row whose description matches
' the enum's description. Stations are read with optional filters, upserted one at a time, and
' cached in the Stations dictionary keyed by StationId. GetStationAttributesId maps a station to
' the family id that attribute rows are stored under, filling that cache on first use, and
' ReadStationAttributes uses it before it queries. Most failures are caught and passed to
' ReportError, and the method then returns Nothing, 0 or False.
Imports System.Windows.Media
Imports System.Data.SqlClient 'Needed for all the lovely SQL stuff
Imports System.Text 'Needed for the StringBuilder functions
Imports System.IO
Imports System.Transactions
Imports System.Drawing.Printing
Imports System.Device
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadDatabaseCore5.SharedSettings
Imports System.ComponentModel
Imports System.Collections.Concurrent
Imports GaldeLio.MyriadDatabaseCore5.Messages
Imports GaldeLio.MyriadDatabaseCore5.Stations

Partial Public Class MyriadDatabase
  Inherits MyriadDatabaseBase

#Region "Private"
#End Region

#Region "AttributeTypes"
  ''' <summary>
  ''' Brings the AttributeTypes table in line with AttributesTypeEnum on the supplied connection.
  ''' Existing rows are read first, then each enum value is inserted if it is missing or has its
  ''' description overwritten if it is present. A failed insert or update is reported and the loop
  ''' carries on, so True only means the pass finished, not that every row was written.
  ''' </summary>
  Private Function CheckAttributeTypesTable(connection As SqlConnection, silentMode As Boolean) As Boolean
    EnterMethod()

    If IsNothing(connection) Then
      ExitMethod("No Connection supplied")
      Return False
    End If

    ' If the initial read fails, the list stays empty, so every enum value is attempted as an
    ' insert and rows that already exist will fail and be reported one by one.
    Try
      Dim AttributeTypes As New List(Of AttributeTypeInfo)
      Using sqlReadAttributeTypeCmd As New SqlCommand("Select AttributeType,Description FROM AttributeTypes ORDER BY AttributeType ASC", connection)
        Try
          Using myReader As SqlDataReader = sqlReadAttributeTypeCmd.ExecuteReader()
            While (myReader.Read())
              Dim ati As AttributeTypeInfo
              ati = New AttributeTypeInfo(CType(SafeItem(Of Integer)(myReader, "AttributeType", 0), AttributeTypeInfo.AttributesTypeEnum),
                                          SafeItem(myReader, "Description", ""))
              AttributeTypes.Add(ati)
            End While
            myReader.Close()
          End Using
        Catch ex As Exception
          ReportError("reading the AttributeTypes from the database", ex, silentMode)
        End Try
      End Using
      ' One parameterised command is built for inserts and one for updates, and both are reused
      ' for every enum value; the placeholder values are replaced inside the loop before each
      ' execution.
      Dim sqlCheckAttributeTypeCmd As New SqlCommand("INSERT INTO [AttributeTypes] ([AttributeType],[Description]) VALUES(@AttributeType,@Description)", connection)
      sqlCheckAttributeTypeCmd.Parameters.Add("@AttributeType", SqlDbType.Int).Value = 0
      sqlCheckAttributeTypeCmd.Parameters.Add("@Description", SqlDbType.NVarChar).Value = ""

      Dim sqlUpdateAttributeTypeCmd As New SqlCommand("UPDATE [dbo].[AttributeTypes] Set [Description]=@Description WHERE [AttributeType]=@AttributeType", connection)
      sqlUpdateAttributeTypeCmd.Parameters.Add("@AttributeType", SqlDbType.Int).Value = 0
      sqlUpdateAttributeTypeCmd.Parameters.Add("@Description", SqlDbType.NVarChar).Value = ""

      ' The enum description, not the stored text, is treated as authoritative, so any description
      ' edited in the database is reset here.
      For Each st As AttributeTypeInfo.AttributesTypeEnum In System.Enum.GetValues(GetType(AttributeTypeInfo.AttributesTypeEnum))
        If AttributeTypes.Where(Function(x) x.AttributeType.Equals(st)).Select(Function(sew) sew).FirstOrDefault Is Nothing = True Then
          sqlCheckAttributeTypeCmd.Parameters("@AttributeType").Value = st
          sqlCheckAttributeTypeCmd.Parameters("@Description").Value = EnumFunctions.GetEnumDescription(st)
          Try
            sqlCheckAttributeTypeCmd.ExecuteNonQuery()
          Catch ex As Exception
            ReportError(String.Format("adding the Attribute type {0} To the database", EnumFunctions.GetEnumDescription(st)), ex, silentMode)
          End Try
        Else
          If AttributeTypes.Where(Function(x) x.AttributeType.Equals(st)).Select(Function(sew) sew).FirstOrDefault Is Nothing = False Then
            sqlUpdateAttributeTypeCmd.Parameters("@AttributeType").Value = st
            sqlUpdateAttributeTypeCmd.Parameters("@Description").Value = EnumFunctions.GetEnumDescription(st)
            Try
              sqlUpdateAttributeTypeCmd.ExecuteNonQuery()
            Catch ex As Exception
              ReportError(String.Format("updating the Attribute type {0} In the database", EnumFunctions.GetEnumDescription(st)), ex, silentMode)
            End Try
          End If
        End If
      Next
      sqlCheckAttributeTypeCmd.Dispose()
      sqlCheckAttributeTypeCmd = Nothing

      sqlUpdateAttributeTypeCmd.Dispose()
      sqlUpdateAttributeTypeCmd = Nothing
      ExitMethod("Success")
      Return True
    Catch ex As System.Exception
      ReportError("creating a query To read the AttributeTypes from the database", ex, silentMode)
      ExitMethod("Failed To read")
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Returns every attribute type ordered by its number, or Nothing on any failure. The outer catch
  ''' returns Nothing without reporting, which covers a failure to get the connection.
  ''' </summary>
  Public Overrides Function ReadAttributeTypes() As List(Of AttributeTypeInfo)
    Try
      Using connection As SqlConnection = GetNewDbConnection(False)

        Dim AttributeTypes As New List(Of AttributeTypeInfo)
        Dim sSQL As String
        sSQL = "SELECT * FROM AttributeTypes ORDER BY AttributeType ASC"
        Using sqlReadAttributeTypeCmd As New SqlCommand(sSQL.ToString, connection)
          Try
            ' The read goes through ExecuteReaderRetry with arguments 5 and 250, unlike
            ' CheckAttributeTypesTable, which calls ExecuteReader directly.
            Using myReader As SqlDataReader = ExecuteReaderRetry(sqlReadAttributeTypeCmd, 5, 250)
              While (myReader.Read())
                Dim ati As AttributeTypeInfo
                ati = New AttributeTypeInfo(SafeItem(Of AttributeTypeInfo.AttributesTypeEnum)(myReader, "AttributeType", CType(0, AttributeTypeInfo.AttributesTypeEnum)),
                                          SafeItem(myReader, "Description", ""))
                AttributeTypes.Add(ati)
              End While
            End Using
          Catch ex As Exception
            ReportError("reading the AttributeTypes from the database", ex, False)
            Return Nothing
          End Try
        End Using
        Return AttributeTypes
      End Using

    Catch ex As Exception
      Return Nothing
    End Try
  End Function
#End Region

#Region "Stations"

  ''' <summary>
  ''' Counts the rows in Stations with a scalar query. Every failure returns 0, so a caller cannot
  ''' tell an empty table from an error. The Finally block runs ExitMethod2 on each return path,
  ''' including the early returns inside the nested Try blocks.
  ''' </summary>
  Public Function ReadTotalNumberStations(silentMode As Boolean) As Integer
    EnterMethod2()
    Try
      Using connection As SqlConnection = GetNewDbConnection(False)
        Try
          Using sqlReadAttributeTypeCmd As New SqlCommand("SELECT Count(StationId) FROM Stations", connection)
            Try

              Dim result = sqlReadAttributeTypeCmd.ExecuteScalar

              Append(String.Format("Result: {0}", result))
              Return CInt(result)
            Catch ex As Exception
              ReportError("reading the total number of stations in  the database", ex, silentMode)
              Return 0
            End Try
          End Using
        Catch ex As System.Exception
          ReportError("creating a SQL Command to read the total number of stations in the database", ex, silentMode)
          Return 0
        End Try
      End Using
    Catch ex As Exception
      ReportError("opening a connection to the database to read the total number of stations", ex, silentMode)
      Return 0
    Finally
      ExitMethod2()
    End Try
  End Function

  ''' <summary>
  ''' Reads stations, adding a filter only for each nullable argument that has a value. Passing
  ''' Nothing for both returns all rows with StationId of 0 or more, ordered by id. A failure while
  ''' reading rows is reported but still returns the rows collected so far, possibly an empty list.
  ''' Nothing is returned only if the command or the connection could not be created.
  ''' </summary>
  Public Overrides Function ReadStationInfos(stationType As StationInfo.StationTypeEnum?, isEnabledState As Boolean?, silentMode As Boolean) As List(Of StationInfo)
    EnterMethod2()
    Try
      Using connection As SqlConnection = GetNewDbConnection(False)
        Try

          Dim Stations As New List(Of StationInfo)
          Dim sSQL As String
          sSQL = "SELECT * FROM Stations WHERE StationId>=0"
          If stationType.HasValue Then sSQL &= " AND StationType=@StationType"
          If isEnabledState.HasValue Then sSQL &= " AND IsEnabled=@IsEnabled"
          Using sqlReadStationCmd As New SqlCommand(sSQL & " ORDER BY Stationid ASC", connection)
            If stationType.HasValue Then sqlReadStationCmd.Parameters.AddWithValue("@StationType", CInt(stationType.Value))
            ' The Boolean filter is sent as 1 or 0 to match the bit column.
            If isEnabledState.HasValue Then sqlReadStationCmd.Parameters.AddWithValue("@IsEnabled", If(isEnabledState.Value, 1, 0))
            Try
              Using myReader As SqlDataReader = sqlReadStationCmd.ExecuteReader()
                While (myReader.Read())
                  ' Columns that are missing or null fall back to defaults: a Playout type,
                  ' enabled, and not a training station.
                  Dim si As New StationInfo() With {.StationId = SafeItem(Of Integer)(myReader, "StationId", 0),
                  .StationName = SafeItem(myReader, "StationName", ""),
                  .StationType = SafeItem(Of StationInfo.StationTypeEnum)(myReader, "StationType", StationInfo.StationTypeEnum.Playout),
                  .StationReference = SafeItem(myReader, "StationReference", ""),
                  .IsEnabled = SafeItem(Of Boolean)(myReader, "IsEnabled", True),
                  .IsTrainingStation = SafeItem(Of Boolean)(myReader, "IsTrainingStation", False)
                  }
                  ' ParentStationId is first probed as a string only to test for null. The parent
                  ' fields are set only when a parent exists, so a station without a parent keeps
                  ' the defaults of the StationInfo constructor.
                  If SafeItem(myReader, "ParentStationId", CType(Nothing, String)) IsNot Nothing Then
                    si.ParentStationId = SafeItem(Of Integer)(myReader, "ParentStationId", 0)
                    si.UseParentStationSettings = SafeItem(Of Boolean)(myReader, "UseParentStationSettings", True)
                  End If

                  Stations.Add(si)
                End While
              End Using
            Catch ex As Exception
              ReportError("reading the Station Information from the database", ex, silentMode)
            End Try
          End Using
          Return Stations
        Catch ex As System.Exception
          ReportError("creating a SQL Command to read the Station Information from the database", ex, silentMode)
          Return Nothing
        End Try
      End Using
    Catch ex As Exception
      ReportError("opening a connection to the database to read the Station Information ", ex, silentMode)
      Return Nothing
    Finally
      ExitMethod2()
    End Try

  End Function

  ''' <summary>
  ''' Write the name of the Station to the database
  ''' </summary>
  ''' <param name="station">The station to write</param>
  ''' <param name="silentMode"></param>
  ''' <returns></returns>
  Public Function WriteStationInfo(station As StationInfo, silentMode As Boolean) As Boolean
    ' Opens a dedicated connection and delegates to WriteStationInfoInternal. A null station
    ' returns False before any connection is made.
    EnterMethod()
    If IsNothing(station) Then
      ExitMethod("no station information supplied")
      Return False
    End If
    Try

      Using cn As SqlConnection = GetNewDbConnection(False)
        Dim Result = WriteStationInfoInternal(cn, station, silentMode)
        ExitMethod("result: " & Result.ToString)
        Return Result
      End Using
    Catch ex As Exception
      ReportError(String.Format("getting a database connection to write the station information {0}", station.ToString), ex, silentMode)
      ExitMethod("failed")
      Return False
    End Try
  End Function

    ''' <summary>
    ''' Upserts one station in a single batch: the row is inserted if its StationId is absent,
    ''' otherwise every other column is overwritten. Taking the connection as an argument lets
    ''' callers reuse one they already hold. A row count of 0 is treated as failure and reported
    ''' with no exception.
    ''' </summary>
    Friend Function WriteStationInfoInternal(cn As SqlConnection, station As StationInfo, silentMode As Boolean) As Boolean
        Dim s = station
    Dim AddSql As String = "IF NOT EXISTS(SELECT TOP 1 1 FROM [Stations] WHERE StationId=@StationId )
  BEGIN 
    INSERT INTO [dbo].[Stations]
           ([StationID],[StationName],[ParentStationId],[UseParentStationSettings],[StationType],[IsEnabled],[IsTrainingStation],[StationReference])
     VALUES
           (@StationID ,@StationName, @ParentStationId, @UseParentStationSettings, @StationType, @IsEnabled, @IsTrainingStation, @StationReference)
  END
ELSE
  BEGIN
    UPDATE [dbo].[Stations]
      SET [StationName] = @StationName
        ,[ParentStationId] = @ParentStationId
        ,[UseParentStationSettings]=@UseParentStationSettings
        ,[StationType] = @StationType
        ,[IsEnabled] = @IsEnabled
        ,[IsTrainingStation] = @IsTrainingStation
        ,[StationReference] = @StationReference
      WHERE StationId=@StationId 
  END"
    Append(String.Format("Trying to update Station '{0}'", s.ToString))
    Using SqlAddCmd As New SqlCommand(AddSql, cn)
      SqlAddCmd.Parameters.Add("@StationId", SqlDbType.Int).Value = s.StationId
      SqlAddCmd.Parameters.Add("@StationName", SqlDbType.NVarChar).Value = s.StationName
      ' A station with no parent is written as SQL NULL rather than a number.
      SqlAddCmd.Parameters.Add("@ParentStationId", SqlDbType.Int).Value = If(s.ParentStationId.HasValue, CObj(s.ParentStationId), DBNull.Value)
      SqlAddCmd.Parameters.Add("@UseParentStationSettings", SqlDbType.Bit).Value = s.UseParentStationSettings
      SqlAddCmd.Parameters.Add("@StationType", SqlDbType.Int).Value = s.StationType
      SqlAddCmd.Parameters.Add("@IsEnabled", SqlDbType.Bit).Value = s.IsEnabled
      SqlAddCmd.Parameters.Add("@IsTrainingStation", SqlDbType.Bit).Value = s.IsTrainingStation
      SqlAddCmd.Parameters.Add("@StationReference", SqlDbType.NVarChar).Value = s.StationReference
      Try
        ' Runs through ExecuteNonQueryRetry with arguments 5 and 10. Either branch of the batch
        ' affects one row when it succeeds.
        Dim rows As Integer = ExecuteNonQueryRetry(SqlAddCmd, 5, 10)
        If rows = 0 Then
          Append("failed to update/insert station information somehow")
          ReportError(String.Format("adding the new station information {0} to the database", s.ToString), Nothing, silentMode)
          Return False
        Else
          Return True
        End If
      Catch ex As Exception
        ReportError(String.Format("adding the new station information {0} to the database", s.ToString), ex, silentMode)
        Return False
      End Try
    End Using
  End Function


  ''' <summary>
  ''' Cache of stations keyed by StationId. It is filled by FillStations and read by the lookup
  ''' methods below, which do not fill it themselves except GetStationAttributesId.
  ''' </summary>
  Public ReadOnly Property Stations As Dictionary(Of Integer, StationInfo)
    Get
      Return _Stations
    End Get
  End Property
  Public Function GetStationInfo(stationId As Integer) As StationInfo
    If Stations.ContainsKey(stationId) Then
      Return Stations.Item(stationId)
    Else
      Return Nothing
    End If
  End Function

  ''' <summary>
  ''' Rebuilds the cache from the database. It is cleared before the null check, so a failed read
  ''' leaves it empty. A duplicate StationId makes Add throw; this is reported, and the first entry
  ''' stays.
  ''' </summary>
  Public Sub FillStations(silentMode As Boolean)
    Dim ss = ReadStationInfos(Nothing, Nothing, silentMode)
    Stations.Clear()
    If ss Is Nothing Then Exit Sub
    For Each s As StationInfo In ss
      Try
        Stations.Add(s.StationId, s)
      Catch ex As Exception
        ReportError(String.Format("Couldn't add the information about station {0} to the Station Cache", s.ToString), ex, silentMode)
      End Try
    Next
  End Sub

  ''' <summary>
  ''' Wraps the cached station in a view model and adds its logo path. An id that is not cached
  ''' returns Nothing and does not trigger a database read.
  ''' </summary>
  Public Function GetStationInfoViewModel(stationId As Integer) As StationInfoViewModel
    If Stations.ContainsKey(stationId) Then
      Dim s = New StationInfoViewModel(Stations.Item(stationId))
      s.StationLogoFilename = GetStationLogoFilename(stationId)
      Return s
    Else
      Return Nothing
    End If
  End Function

  ''' <summary>
  ''' Maps a real station id to the id that its attribute rows are stored under. When per-station
  ''' attributes are disabled, every station shares id 0. Otherwise the cache is filled if it is
  ''' empty, an unknown id gives -1, and a known one gives its FamilyStationId.
  ''' </summary>
  Public Overrides Function GetStationAttributesId(actualStationId As Integer) As Integer
    If DatabaseSettings.Media.EnablePerStationAttributes = False Then
      Return 0 'No Station id for this Media Extensions
    End If

    If Stations.Count = 0 Then FillStations(True)
    Dim s As StationInfo = Nothing

    If Stations.TryGetValue(actualStationId, s) = False Then Return -1
    Return s.FamilyStationId
  End Function

  ''' <summary>
  ''' Returns the logo file title joined to the stations folder, or the bare title when no file
  ''' locations are configured.
  ''' </summary>
  Public Overrides Function GetStationLogoFilename(stationId As Integer) As String
    If FileLocations Is Nothing Then
      Return GetStationLogoFileTitle(stationId)
    Else
      Return System.IO.Path.Combine(FileLocations.Stations, GetStationLogoFileTitle(stationId))
    End If
  End Function

  Public Sub ClearStationEnablerCodeCache()
    _StationEnablerCodeCache.Clear()
  End Sub

  ''' <summary>
  ''' Removing an id that is not in the cache has no effect, and the removed entry is discarded.
  ''' </summary>
  Public Sub RemoveStationEnablerCodeFromCache(stationid As Integer)
    Dim sec As StationEnablerCodeInfo = Nothing
    _StationEnablerCodeCache.TryRemove(stationid, sec)
  End Sub

  ''' <summary>
  ''' Reads station attributes whose AttributeNumber is above 0. Each argument left at -1 applies no
  ''' filter for that column. A positive stationId is first converted by GetStationAttributesId, so
  ''' with per-station attributes disabled, asking for station 7 queries StationId=0. If it is
  ''' enabled and station 7 is not cached, the result is Nothing.
  ''' </summary>
  Public Overrides Function ReadStationAttributes(Optional stationId As Integer = -1, Optional itemType As MediaItemTypes = CType(-1, MediaItemTypes), Optional attributeType As AttributeTypeInfo.AttributesTypeEnum = CType(-1, AttributeTypeInfo.AttributesTypeEnum), Optional silentMode As Boolean = False) As List(Of StationAttribute)
    If stationId > 0 Then
      'we have a real actual stationId..convert it to the family station ID
      stationId = GetStationAttributesId(stationId)
      ' Only positive ids are translated; 0 is used as given and -1 means all stations.
      If stationId < 0 Then Return Nothing
    End If
    Try
      Using connection As SqlConnection = GetNewDbConnection(False)
        Try

          Dim StationAttributes As New List(Of StationAttribute)
          Dim sSQL As New StringBuilder
          sSQL.Append("SELECT * FROM StationAttributes WHERE StationId>=0 AND AttributeNumber>0 ")
          If stationId <> -1 Then sSQL.Append(" AND StationId=@stationId")
          If itemType <> CType(-1, MediaItemTypes) Then sSQL.Append(" AND ItemType=@itemType")
          If attributeType <> CType(-1, AttributeTypeInfo.AttributesTypeEnum) Then sSQL.Append(" AND AttributeType=@attributeType")
          sSQL.Append(" ORDER BY StationId ASC, AttributeType ASC, AttributeNumber ASC")
          Using sqlReadStationAttributesCmd As New SqlCommand(sSQL.ToString, connection)
            If stationId <> -1 Then sqlReadStationAttributesCmd.Parameters.AddWithValue("@stationid", stationId)
            If itemType <> CType(-1, MediaItemTypes) Then sqlReadStationAttributesCmd.Parameters.AddWithValue("@itemType", itemType)
            If attributeType <> CType(-1, AttributeTypeInfo.AttributesTypeEnum) Then sqlReadStationAttributesCmd.Parameters.AddWithValue("@attributeType", attributeType)
            Try
              Using myReader As SqlDataReader = sqlReadStationAttributesCmd.ExecuteReader()
                While (myReader.Read())
                  Dim sa As New StationAttribute() With {.StationId = SafeItem(Of Integer)(myReader, "StationId", 0),
                  .ItemType = SafeItem(Of MediaItemTypes)(myReader, "ItemType", MediaItemTypes.BasicMediaItem),
                  .AttributeType = SafeItem(Of AttributeTypeInfo.AttributesTypeEnum)(myReader, "AttributeType", CType(0, AttributeTypeInfo.AttributesTypeEnum)),
                  .AttributeNumber = SafeItem(Of Integer)(myReader, "AttributeNumber", 0),
                  .Description = SafeItem(myReader, "Description", ""),
                  .AliasesAsString = SafeItem(myReader, "Aliases", "")
                  }
                  Dim col2 = SafeItem(myReader, "BackColor", "")
                  ' BackColor is stored as text and converted only when the column yields some
                  ' text.
                  If col2 > "" Then
                    Try
                      ' Text that ColorConverter cannot parse is ignored, and BackColor keeps its
                      ' default instead of failing the whole read.
                      sa.BackColor = CType(ColorConverter.ConvertFromString(col2), Color?)
                    Catch ex As Exception

                    End Try
                  End If

                  StationAttributes.Add(sa)
                End While
              End Using
            Catch ex As Exception
              ReportError("reading the Station Attributes from the database", ex, silentMode)
            End Try
          End Using
          Return StationAttributes
        Catch ex As System.Exception
          ReportError("creating a SQL Command to read the Station Attributes from the database", ex, silentMode)
          Return Nothing
        End Try
      End Using
    Catch ex As Exception
      ReportError("opening a connection to the database to read the Station Attributes ", ex, silentMode)
      Return Nothing
    End Try

  End Function

#End Region

End Class
