' Registers this computer in the Locations table, turns location rows into objects, lists and
' reads live-read script files, keeps split group range titles in database settings, reads split
' groups, inserts scheduler rejected items, and lazily creates the storage objects for schedules,
' importer groups, adverts and advert breaks. The location and split group methods open their own
' connection with GetNewDbConnection. WriteRejectedItems instead runs inside a connection and
' transaction that its caller owns and passes in. Most failures are reported through
' ___BRDebug.ReportError and come back as 0, Nothing or a failed BooleanResult rather than as an
' exception. Each storage property builds its object on first read and hands it this instance.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Diagnostics.CodeAnalysis
Imports System.IO
Imports System.Linq
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Xml.Linq
Imports GaldeLio.Common5
Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.MyriadCore5.Events
Imports GaldeLio.MyriadCore5.Live
Imports GaldeLio.MyriadCore5.Splits
Imports GaldeLio.MyriadDatabaseCore5.AdLibrary
Imports CsvHelper
Imports FluentFTP
Imports PushoverDotNet

Partial Public Class MyriadDatabase
    Inherits MyriadDatabaseBase


#Region "Locations"

    ''' <summary>
    ''' Returns the LocationId of this computer's Locations row, creating the row if none exists, or
    ''' returns 0 when any step fails. It first looks the row up by network name and software type;
    ''' on a match it refreshes the addresses, type, version and LastUsedUTC, otherwise it inserts a
    ''' new row. silentMode is passed on to every ReportError call.
    ''' </summary>
    Public Function GetLocationId(
            machineName As String,
            softwareType As LocationInfo.SoftwareTypeEnum,
            appVersionString As String,
            profileName As String,
            silentMode As Boolean
            ) As Integer

#If DEBUG Then
        Const DebugLevel = 5
#Else
        Const DebugLevel = 5
#End If
        Dim Message = String.Format("machineName: {0}, suffix: {1}", softwareType & "", softwareType & "")
        ___BRDebug.EnterMethod(DebugLevel, Message)

        Try
            Using _Connection = GetNewDbConnection(False)

                ' if we have a valid Location mapped to this computer name, then use it.
                If String.IsNullOrWhiteSpace(machineName) Then machineName = Environment.MachineName
                ' Only IPv4 addresses of the local host are kept; IPv6 entries are filtered out
                ' before the list is turned into strings.
                Dim hostName = Dns.GetHostName()
                Dim ips = Dns.GetHostEntry(hostName)
                Dim ipsV4 = From i In ips.AddressList Where i.AddressFamily = AddressFamily.InterNetwork
                Dim ipsSt = (From i In ipsV4 Select ip = i.ToString).ToArray
                Dim selectSql = "SELECT LocationId,IPAddresses FROM [Locations] WHERE NetworkName=@NetworkName"
                ' Playout also matches rows whose SoftwareType is NULL. Any other type must match
                ' exactly, so the same machine seen with a different type gets a row of its own.
                If softwareType = LocationInfo.SoftwareTypeEnum.Playout Then
                    selectSql &= "  AND (SoftwareType=@SoftwareType OR SoftwareType IS NULL)"
                Else
                    selectSql &= "  AND SoftwareType=@SoftwareType "
                End If


                Using cmLocation As New SqlCommand(selectSql, _Connection)
                    ' The lookup key is always Environment.MachineName; the machineName argument
                    ' is used only as the LocationName of a newly inserted row.
                    cmLocation.Parameters.Add("@NetworkName", SqlDbType.NVarChar).Value = Environment.MachineName
                    cmLocation.Parameters.Add("@SoftwareType", SqlDbType.Int).Value = softwareType
                    Try
                        Dim locationId = 0
                        ' Only the first row is read, and the query has no ORDER BY, so if a
                        ' Playout lookup matches both a typed row and a NULL-typed row, whichever
                        ' the server returns first is used.
                        Using rdr = DatabaseFn.ExecuteReaderRetry(cmLocation, 5, 250)
                            If rdr.Read Then
                                locationId = rdr.SafeItem("LocationId", 0)
                                Message = String.Format("Found location id: '{0}'", locationId)
                                ___BRDebug.Append(Message, DebugMode.Normal, DebugIndent.None)
                            End If
                        End Using
                        ' A match overwrites SoftwareType, so a NULL-typed row found by a Playout
                        ' lookup becomes a Playout row from then on.
                        If locationId > 0 Then
                            Using cmdUpdate As SqlCommand = New SqlClient.SqlCommand("UPDATE Locations SET IPAddresses=@IPAddresses,SoftwareType=@SoftwareType,ApplicationVersion=@ApplicationVersion, LastUsedUTC=GETUTCDATE() WHERE LocationId=@LocationId", _Connection)
                                cmdUpdate.Parameters.Add("@IPAddresses", SqlDbType.NVarChar).Value = "{" & String.Join("},{", ipsSt) & "}"
                                cmdUpdate.Parameters.Add("@LocationId", SqlDbType.Int).Value = locationId
                                cmdUpdate.Parameters.Add("@SoftwareType", SqlDbType.Int).Value = softwareType
                                cmdUpdate.Parameters.Add("@ApplicationVersion", SqlDbType.NVarChar).Value = If(String.IsNullOrWhiteSpace(appVersionString), DBNull.Value, appVersionString)
                                ' A failed update is only reported; the id that was found is still
                                ' returned.
                                Try
                                    cmdUpdate.ExecuteNonQuery()

                                Catch ex As Exception
                                    Dim err = ___BRDebug.ReportError("updating our Location information in the database", ex, silentMode)
                                End Try
                            End Using
                            ___BRDebug.ExitMethod()
                            Return locationId
                        End If

                    Catch ex As Exception
                        Dim err = ___BRDebug.ReportError("reading this computers Location ID from the database", ex, silentMode)
                        Dim Message2 = "Failed to open read command"
                        ___BRDebug.ExitMethod(Message2)
                        Return 0

                    End Try

                End Using

                ' location not found in our database, so add it 
                Dim insertElement As XElement
                Dim cmdInsert As XElement
                ' The insert and SELECT CAST(SCOPE_IDENTITY() AS int) run as one batch, so
                ' ExecuteScalar yields the identity of the row just inserted; the XML literal only
                ' holds the multi-line SQL, and its Value gives the text.
                cmdInsert = <sql>BEGIN 
                                        INSERT INTO [Locations] (LocationName, SoftwareType, ApplicationVersion, NetworkName, IPAddresses, LegacyComputerID, LastUsedUtc)
                                                         VALUES (@LocationName,@SoftwareType,@ApplicationVersion,@NetworkName,@IPAddresses,@LegacyComputerId,GETUTCDATE())
                                        SELECT CAST(SCOPE_IDENTITY() AS int)
                                        END
                                    </sql>
                insertElement = cmdInsert

                Using cmdInsert2 = New SqlClient.SqlCommand(insertElement.Value, _Connection)

                    cmdInsert2.Parameters.Add("@LocationName", SqlDbType.NVarChar).Value = machineName
                    cmdInsert2.Parameters.Add("@NetworkName", SqlDbType.NVarChar).Value = Environment.MachineName
                    ' The legacy ID is read from the first profile key with 0 as default, then the
                    ' second key is read with that result as its default, so a value under the
                    ' second key takes precedence and 0 remains only when neither key supplies
                    ' one.
                    Dim legacyComputerId = BRRegistry.ReadDWord(BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE, "Software\PrinoVik\Myriad v3\Profiles\" & profileName & "\General", "ComputerID", 0)
                    legacyComputerId = BRRegistry.ReadDWord(BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE, "SOFTWARE\PrinoVik\AudioWall\Profiles\" & profileName, "ComputerID", legacyComputerId)
                    cmdInsert2.Parameters.Add("@LegacyComputerId", SqlDbType.Int).Value = legacyComputerId
                    cmdInsert2.Parameters.Add("@IPAddresses", SqlDbType.NVarChar).Value = "{" & String.Join("},{", ipsSt) & "}"
                    cmdInsert2.Parameters.Add("@SoftwareType", SqlDbType.Int).Value = softwareType
                    cmdInsert2.Parameters.Add("@ApplicationVersion", SqlDbType.NVarChar).Value = If(String.IsNullOrWhiteSpace(appVersionString), DBNull.Value, appVersionString)
                    Try
                        Dim id = cmdInsert2.ExecuteScalar
                        Message = "new location ID:" & id.ToString
                        ___BRDebug.ExitMethod(Message)
                        Return CType(id, Integer)
                    Catch ex1 As Exception
                        ' An insert failure also returns 0, the same value as every other failure
                        ' path of this method.
                        Dim err1 = ___BRDebug.ReportError("adding this computer to the Locations in the database", ex1, silentMode)
                        Return 0
                    End Try

                End Using

            End Using
        Catch ex As Exception
            ' This outer handler also covers failures of the DNS lookups above, not just of
            ' opening the connection.
            Dim err = ___BRDebug.ReportError("opening a connection to the database to look for this computers Location ID", ex, silentMode)
            Dim Message2 = "Failed to open connection"
            ___BRDebug.ExitMethod(Message2)
            Return 0

        End Try

    End Function

    ''' <summary>
    ''' Builds a LocationInfo from the reader's current row, using the SafeItem default for each
    ''' column; the caller must have positioned the reader on a row.
    ''' </summary>
    Private Function FillLocationInfo(reader As SqlDataReader) As LocationInfo
        Dim info As New LocationInfo() With {
            .LocationId = reader.SafeItem("locationId", 0),
            .LocationName = reader.SafeItem("locationName", ""),
            .NetworkName = reader.SafeItem("NetworkName", ""),
            .ConnectionAddressOverride = reader.SafeItem("ConnectionAddressOverride", CStr(Nothing)),
            .SoftwareType = reader.SafeItem("SoftwareType", 0),
            .ApplicationVersion = reader.SafeItem("ApplicationVersion", CStr(Nothing)),
            .SmartTransferMode = reader.SafeItem("SmartTransferMode", LocationInfo.SmartTransferModeFlags.None),
                .VisibilityFlags = reader.SafeItem("VisibilityFlags", LocationInfo.LocationVisibilityFlags.Normal),
            .LegacyComputerId = reader.SafeItem("LegacyComputerId", 0),
            .LastUsedUtc = reader.SafeItem("LastUsedUtc", Date.MinValue),
            .LiveRoomId = reader.SafeItem("LiveRoomID", CStr(Nothing)),
            .LiveStudioKey = reader.SafeItem("LiveStudioKey", CStr(Nothing))
        }

        Try
            Dim txt = reader.SafeItem("IPAddresses", "").Replace("{", "").Replace("}", "")
            ' Any non-empty text compares greater than "", so an empty or "{}" value adds no
            ' addresses.
            If txt > "" Then
                ' An entry that IPAddress.Parse rejects raises an exception that is swallowed
                ' below, so the location is still returned, possibly without all of its addresses.
                info.IPAddresses.AddRange(From t In txt.Split(CChar(","))
                                          Select IPAddress.Parse(t))
            End If
        Catch ex As Exception
            ' do nothing
        End Try

        ' Called only after LiveRoomId and LiveStudioKey are assigned, so it works from this row's
        ' values.
        info.UpdateHasLiveRoom()


        Return info

    End Function


#Region "Live Read Scripts"

    ''' <summary>
    ''' Lists script files in the top level of the Scripts folder. Each entry's Header is the file
    ''' name without its extension, and its Reference is the full file name that ReadLiveReadScript
    ''' accepts. Returns Nothing when FileLocations is unset; any error is swallowed and the entries
    ''' gathered so far are returned.
    ''' </summary>
    Public Overrides Function ReadLiveReadScripts() As List(Of LiveReadScriptInfo)
        If FileLocations Is Nothing Then Return Nothing
        Dim info As New List(Of LiveReadScriptInfo)

        Try
            For Each file As String In Directory.EnumerateFiles(FileLocations.Scripts, "*.*", SearchOption.TopDirectoryOnly)
                ' Lower-casing makes the extension test case-insensitive, so "News.TXT" is listed
                ' with header "News".
                Dim ext As String = Path.GetExtension(file).ToLower
                If ext = ".txt" OrElse ext = ".htm" OrElse ext = ".html" Then
                    Dim itm As New LiveReadScriptInfo() With {.Header = Path.GetFileNameWithoutExtension(file), .Reference = Path.GetFileName(file)}
                    info.Add(itm)
                End If
            Next

            ' The metrics call takes numeric properties, so the count is passed as a Double.
            Dim properties As New Dictionary(Of String, Double)
            properties("count") = info.Count
            MetricsWatcher.TrackEvent("ReadLiveReadScripts", Nothing, properties)
        Catch ex As Exception

        End Try

        Return info
    End Function

    ''' <summary>
    ''' Reads the whole script named by a Reference from ReadLiveReadScripts, resolved against the
    ''' Scripts folder; a missing file or any other read error returns Nothing, just as an unset
    ''' FileLocations does.
    ''' </summary>
    Public Overrides Function ReadLiveReadScript(reference As String) As String
        If Me.FileLocations Is Nothing Then Return Nothing
        Try
            Return File.ReadAllText(Path.Combine(Me.FileLocations.Scripts, reference))
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

#End Region

#End Region


#Region "Split Group Ranges"

    ''' <summary>
    ''' Setting key per range number, e.g. range 3 uses "SplitRangeTitle3".
    ''' </summary>
    Private Const SplitRangeTitleSettingFormat = "SplitRangeTitle{0}"

    ''' <summary>
    ''' Returns one SplitGroupRange for each number from 1 to NUM_GROUP_RANGES, each covering 20
    ''' groups. Its title comes from database settings, or falls back to a generated default.
    ''' </summary>
    Public Function ReadSplitGroupRanges(silentMode As Boolean) As List(Of SplitGroupRange)
#If DEBUG Then
        Const DebugLevel = 5
#Else
        Const debugLevel = 5
#End If
        Const Me_Name = "ReadSplitGroupRanges"
        ___BRDebug.EnterMethod(DebugLevel, "", Me_Name)
        Dim ranges As New List(Of SplitGroupRange)
        For i = 1 To NUM_GROUP_RANGES
            Dim range As New SplitGroupRange With {.RangeNumber = i}
            ' Range i covers groups (i-1)*20+1 to i*20; for i = 3 that is 41 to 60, giving the
            ' default title "Groups 41 to 60".
            Dim fromGroupNum = (i - 1) * 20 + 1
            Dim toGroupNum = i * 20
            Dim defaultTitle = "Groups " & fromGroupNum.ToString & " to " & toGroupNum.ToString
            range.RangeTitle = DatabaseSettings(String.Format(SplitRangeTitleSettingFormat, i), defaultTitle)
            ranges.Add(range)
        Next
        ___BRDebug.ExitMethod(DebugLevel, "", Me_Name)
        Return ranges
    End Function

    ''' <summary>
    ''' Stores each range's title under its numbered setting key and always returns success;
    ''' RangeNumber decides the key, so ranges may arrive in any order.
    ''' </summary>
    Public Function WriteSplitGroupRanges(ranges As List(Of SplitGroupRange)) As BooleanResult
#If DEBUG Then
        Const DebugLevel = 5
#Else
        Const debugLevel = 5
#End If
        Const Me_Name = "WriteSplitGroupRanges"
        ___BRDebug.EnterMethod(DebugLevel, "", Me_Name)
        For Each range In ranges
            With range
                Dim fromGroupNum = (.RangeNumber - 1) * 20 + 1
                Dim toGroupNum = .RangeNumber * 20
                Dim defaultTitle = "Groups " & fromGroupNum.ToString & " to " & toGroupNum.ToString
                ' The same key and default as ReadSplitGroupRanges are used, so a title written
                ' here is the one read back there.
                DatabaseSettings(String.Format(SplitRangeTitleSettingFormat, range.RangeNumber), defaultTitle) = range.RangeTitle
            End With
        Next
        ___BRDebug.ExitMethod(DebugLevel, "", Me_Name)
        Return New BooleanResult(True)

    End Function

    ''' <summary>
    ''' Returns split groups with GroupId above 0, ordered by GroupId and limited to one station
    ''' when stationId has a value. If the query fails while executing or reading, the error is
    ''' reported and the rows read so far are returned. Returns Nothing only when building the
    ''' command or opening the connection fails.
    ''' </summary>
    Public Function ReadSplitGroups(stationId As Integer?, silentMode As Boolean) As List(Of SplitGroup)

        Try
            Using cn = GetNewDbConnection(False)
                Try

                    Dim groups = New List(Of SplitGroup)
                    ' The station filter is appended only when a station is given, and the
                    ' parameter is added under the same condition so the SQL and its parameters
                    ' stay in step.
                    Dim sSql = New StringBuilder("SELECT * FROM SplitGroups WHERE GroupId>0 ")
                    If stationId IsNot Nothing Then
                        sSql.Append(" AND StationId=@stationId")
                    End If

                    sSql.Append(" ORDER BY GroupId ASC")

                    Using cmSelect = New SqlCommand(sSql.ToString, cn)
                        If stationId IsNot Nothing Then
                            cmSelect.Parameters.AddWithValue("@stationid", CInt(stationId))
                        End If
                        Try
                            Using rdr As SqlDataReader = cmSelect.ExecuteReader
                                While rdr.Read
                                    Dim group = New SplitGroup With {.GroupId = rdr.SafeItem("GroupId", 0),
                                        .GroupTitle = rdr.SafeItem("GroupTitle", ""),
                                        .IsSweeper = rdr.SafeItem("IsSweeper", False),
                                        .MediaId = rdr.SafeItem("MediaId", 0),
                                        .PriorityLength = TimeSpan.FromSeconds(rdr.SafeItem("PriorityLength", -1.0R)),
                                        .ShortestLength = TimeSpan.FromSeconds(rdr.SafeItem("ShortestLength", -1.0R)),
                                        .LongestLength = TimeSpan.FromSeconds(rdr.SafeItem("LongestLength", -1.0R))
                                        }
                                    groups.Add(group)
                                End While
                            End Using
                        Catch ex As Exception
                            Dim err = ___BRDebug.ReportError("reading the Split Groups from the database", ex, silentMode)
                        End Try

                    End Using
                    Return groups
                Catch ex As Exception
                    ' failed to construct command
                    Dim err = ___BRDebug.ReportError("creating a SQL Command to read the Split Groups from the database", ex, silentMode)
                    Return Nothing
                End Try

            End Using


        Catch ex As Exception
            ' failed to open connection
            Dim err = ___BRDebug.ReportError("opening a connection to the database to read the Split Groups ", ex, silentMode)
            Return Nothing
        End Try


    End Function


#End Region

#Region "Remote TTS voices"



#End Region

#Region "Scheduler"

    ''' <summary>
    ''' Where information about schedules is stored.
    ''' </summary>
    Public Property ScheduleStorage As GaldeLio.MyriadDatabaseCore5.Schedule.Storage
        Get
            ' Created on first read with this instance, so later reads share one storage object.
            If _ScheduleStorage Is Nothing Then _ScheduleStorage = New GaldeLio.MyriadDatabaseCore5.Schedule.Storage(Me)
            Return _ScheduleStorage
        End Get
        Private Set(value As GaldeLio.MyriadDatabaseCore5.Schedule.Storage)
            ' The change notification fires only when the stored object actually changes, judged
            ' by Equals; while the field is still Nothing, any assignment, even Nothing, raises
            ' it.
            If _ScheduleStorage Is Nothing OrElse Not _ScheduleStorage.Equals(value) Then
                _ScheduleStorage = value
                NotifyPropertyChanged("ScheduleStorage")
            End If
        End Set
    End Property

#Region "Log"


    ''' <summary>
    ''' Inserts each rejected item into ScheduledRejectedItems using the caller's connection and
    ''' transaction. A null or empty list succeeds without touching the database, while a missing
    ''' connection fails at once. The first failed insert stops the loop and returns a failed result
    ''' carrying the reported message. Rows already inserted stay in the caller's transaction, so
    ''' committing or rolling back is left to the caller.
    ''' </summary>
    Friend Function WriteRejectedItems(items As List(Of GaldeLio.MyriadDatabaseCore5.Schedule.RejectedItem), connection As SqlClient.SqlConnection, transaction As SqlClient.SqlTransaction) As BooleanResult
#If DEBUG Then
        Const DebugLevel = DebugMode.Maximum
#Else
        Const debugLevel = DebugMode.Maximum
#End If
        Const Me_Name = "WriteRejectedItems"
        ___BRDebug.EnterMethod2(DebugLevel, "", Me_Name)
        If items Is Nothing OrElse items.Count = 0 Then
            ___BRDebug.ExitMethod2(DebugLevel, "Completed - LogItem has no RejectedItems", Me_Name)
            Return New BooleanResult(True)
        End If
        If connection Is Nothing Then
            ___BRDebug.ExitMethod2(DebugLevel, "No connection supplied", Me_Name)
            Return New BooleanResult(False, "No connection supplied")
        End If

        Dim cmdInsert = "INSERT INTO [ScheduledRejectedItems]
            ([StationId],[LogReference],[LogSequenceBase],[ReferenceDateUtc],[RuleNumber],[RuleReason],[PassNumber],[MediaId],[ItemType],[RelatedItemId1],[RelatedItemId2],[RelatedDateUtc])
     VALUES
            (@StationId, @LogReference, @LogSequenceBase, @ReferenceDateUtc, @RuleNumber, @RuleReason, @PassNumber, @MediaId, @ItemType, @RelatedItemId1, @RelatedItemId2, @RelatedDateUtc)"

        ' Passing the transaction is required when the caller's connection has one open, so every
        ' insert here joins that transaction.
        Using cmdInsertRejectedItem As New SqlCommand(cmdInsert, connection, transaction)
            ' Add the parameters outside the loop for performance
            cmdInsertRejectedItem.Parameters.Add("@StationId", SqlDbType.Int)
            cmdInsertRejectedItem.Parameters.Add("@LogReference", SqlDbType.Int)
            cmdInsertRejectedItem.Parameters.Add("@LogSequenceBase", SqlDbType.Int)
            cmdInsertRejectedItem.Parameters.Add("@ReferenceDateUtc", SqlDbType.DateTime2)
            cmdInsertRejectedItem.Parameters.Add("@RuleNumber", SqlDbType.Int)
            cmdInsertRejectedItem.Parameters.Add("@RuleReason", SqlDbType.Int)
            cmdInsertRejectedItem.Parameters.Add("@PassNumber", SqlDbType.Int)
            cmdInsertRejectedItem.Parameters.Add("@MediaId", SqlDbType.Int)
            cmdInsertRejectedItem.Parameters.Add("@ItemType", SqlDbType.Int)
            cmdInsertRejectedItem.Parameters.Add("@RelatedItemId1", SqlDbType.Int)
            cmdInsertRejectedItem.Parameters.Add("@RelatedItemId2", SqlDbType.Int)
            cmdInsertRejectedItem.Parameters.Add("@RelatedDateUtc", SqlDbType.DateTime2)

            ' Assign values inside the loop
            For Each itm In items
                With itm
                    cmdInsertRejectedItem.Parameters("@StationId").Value = .StationId
                    cmdInsertRejectedItem.Parameters("@LogReference").Value = .LogReference
                    cmdInsertRejectedItem.Parameters("@LogSequenceBase").Value = .LogSequenceBase
                    ' Optional values that are Nothing are stored as DBNull so the column is NULL
                    ' rather than failing the conversion.
                    cmdInsertRejectedItem.Parameters("@ReferenceDateUtc").Value = If(.ReferenceDateUtc Is Nothing, DBNull.Value, CObj(.ReferenceDateUtc))
                    cmdInsertRejectedItem.Parameters("@RuleNumber").Value = .RuleNumber
                    cmdInsertRejectedItem.Parameters("@RuleReason").Value = If(.RuleReason Is Nothing, DBNull.Value, CObj(.RuleReason))
                    cmdInsertRejectedItem.Parameters("@PassNumber").Value = .PassNumber
                    cmdInsertRejectedItem.Parameters("@MediaId").Value = .MediaId
                    ' ItemType is an enum and is stored as its integer value.
                    cmdInsertRejectedItem.Parameters("@ItemType").Value = CInt(.ItemType)
                    cmdInsertRejectedItem.Parameters("@RelatedItemId1").Value = If(.RelatedItemId1 Is Nothing, DBNull.Value, CObj(.RelatedItemId1))
                    cmdInsertRejectedItem.Parameters("@RelatedItemId2").Value = If(.RelatedItemId2 Is Nothing, DBNull.Value, CObj(.RelatedItemId2))
                    ' Besides Nothing, a date at or below Date.MinValue is also stored as NULL.
                    cmdInsertRejectedItem.Parameters("@RelatedDateUtc").Value = If(.RelatedDateUtc Is Nothing OrElse .RelatedDateUtc <= Date.MinValue, DBNull.Value, CObj(.RelatedDateUtc))

                    Try
                        ExecuteNonQueryRetry(cmdInsertRejectedItem, 5, 250)
                    Catch ex As Exception
                        ' The error is reported with silent mode on regardless of caller, and its
                        ' message is kept in FailMessage of the returned result.
                        Dim failMessage = ___BRDebug.ReportError(String.Format("adding the Rejected item '{0}' for Log item {1}", itm.ToString, .LogReference), ex, True)
                        ___BRDebug.ExitMethod2(DebugLevel, "failed to insert into ScheduledRejectedItems", Me_Name)
                        Return New BooleanResult(False, ex) With {.FailMessage = failMessage}
                    End Try
                End With
            Next
        End Using
        ___BRDebug.ExitMethod2(DebugLevel, "", Me_Name)
        Return New BooleanResult(True)
    End Function



#End Region

#Region "Clocks"


#End Region

#End Region

#Region "Multicast"


#End Region

#Region "Metrics"

#End Region


#Region "Import Groups"

    ''' <summary>
    ''' Where information about Importer Groups is stored.
    ''' </summary>
    Public Property ImporterGroupStorage As GaldeLio.MyriadDatabaseCore5.ImporterGroups.Storage
        Get
            ' Built on first read with this instance; unlike the schedule and advert storages,
            ' this setter is public, so callers may replace the object.
            If _ImporterGroupStorage Is Nothing Then _ImporterGroupStorage = New GaldeLio.MyriadDatabaseCore5.ImporterGroups.Storage(Me)
            Return _ImporterGroupStorage
        End Get
        Set(value As GaldeLio.MyriadDatabaseCore5.ImporterGroups.Storage)
            If _ImporterGroupStorage Is Nothing OrElse Not _ImporterGroupStorage.Equals(value) Then
                _ImporterGroupStorage = value
                NotifyPropertyChanged("ImporterGroupStorage")
            End If

        End Set
    End Property


#End Region

#Region "Adverts"


    ''' <summary>
    ''' Where information about Accounts and Standing orders is stored.
    ''' </summary>
    Public Property AdvertsStorage As GaldeLio.MyriadDatabaseCore5.Adverts.Storage
        Get
            ' Built on first read with this instance; the private setter raises a change
            ' notification only when the object changes.
            If _AdvertsStorage Is Nothing Then _AdvertsStorage = New GaldeLio.MyriadDatabaseCore5.Adverts.Storage(Me)
            Return _AdvertsStorage
        End Get
        Private Set(value As GaldeLio.MyriadDatabaseCore5.Adverts.Storage)
            If _AdvertsStorage Is Nothing OrElse Not _AdvertsStorage.Equals(value) Then
                _AdvertsStorage = value
                NotifyPropertyChanged("AdvertsStorage")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Where information about Advert Breaks is stored.
    ''' </summary>
    Public Property AdvertBreaksStorage As GaldeLio.MyriadDatabaseCore5.AdvertBreaks.Storage
        Get
            ' Built on first read with this instance; replacing it notifies listeners only when
            ' the new object differs by Equals.
            If _AdvertBreaksStorage Is Nothing Then _AdvertBreaksStorage = New GaldeLio.MyriadDatabaseCore5.AdvertBreaks.Storage(Me)
            Return _AdvertBreaksStorage
        End Get
        Private Set(value As GaldeLio.MyriadDatabaseCore5.AdvertBreaks.Storage)
            If _AdvertBreaksStorage Is Nothing OrElse Not _AdvertBreaksStorage.Equals(value) Then
                _AdvertBreaksStorage = value
                NotifyPropertyChanged("AdvertBreaksStorage")
            End If
        End Set
    End Property

#End Region


End Class
