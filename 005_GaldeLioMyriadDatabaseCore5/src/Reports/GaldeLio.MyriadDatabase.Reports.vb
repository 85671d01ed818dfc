' These are three reports nested in Database, each a ReportBase subclass whose
' DoCreateReportWorkAsync override appends items to the shared results list. Two of them query SQL
' Server system views with ExecuteReaderRetryAsync(cmd, 5, 250) and map each row through SafeItem
' into a typed item. The third reads location records through ReadLocationInfosAsync and builds
' one summary item per network name. Each override returns False when its source field is unset,
' when cancellation is seen mid-read, or when the outer step fails. A failure inside the reader is
' reported, but the override still returns True with whatever rows were already added.
Imports System.Data.SqlClient
Imports GaldeLio.Common5
Imports System.Threading

Namespace Reports

    Public Class Database

        ''' <summary>
        ''' Fragmentation threshold in percent. It is used both in the notes text and, together with
        ''' REPORT_PAGE_COUNT, to decide the rebuild recommendation.
        ''' </summary>
        Const REPORT_PAGE_FRAGMENTATION_PERCENTAGE As Double = 30
        ''' <summary>
        ''' Minimum page count an index must reach, alongside the fragmentation threshold, before it
        ''' is flagged for rebuilding.
        ''' </summary>
        Const REPORT_PAGE_COUNT As Integer = 200

        ''' <summary>
        ''' Lists fragmentation and page count for the indexes of the database behind
        ''' StationDatabase, marking those worth rebuilding.
        ''' </summary>
        Public Class DatabaseFileStatsReport
            Inherits ReportBase

            Private _UsesRunDates As Boolean = False
            Public Overrides ReadOnly Property UsesRunDates() As Boolean
                Get
                    Return _UsesRunDates
                End Get
            End Property

            ''' <summary>
            ''' Supplies the connection for the query. It must be set before the report runs,
            ''' otherwise the work returns False without adding items.
            ''' </summary>
            Public StationDatabase As MyriadDatabase

            Public Sub New()
                TitlePrefix = "Database File Statistics Report"
                ' The thresholds are interpolated so the notes always match the constants used by
                ' the recommendation test. ToInvariantString keeps the percentage format
                ' independent of the current culture.
                NotesText = $"Information: You should consider using the SQL 'Rebuild Index' option for any database indexes that show more than {ToInvariantString(REPORT_PAGE_FRAGMENTATION_PERCENTAGE)}% 'Fragmentation' and have over {REPORT_PAGE_COUNT} 'Pages'.
                    
This report will only show tables that have at least 2 'Pages', so it's perfectly normal for there to be little or no entries here even with full database access permissions

Please contact Fabrikam Support for information on scripts that can do this automatically."
            End Sub

            Public Class DatabaseFileStatsReportItem
                Inherits ReportItem

                Public Property TableName As String
                Public Property IndexName As String
                Public Property Fragmentation As Double

                ''' <summary>
                ''' Excluded from CSV export, so the raw numeric Fragmentation is what gets
                ''' exported.
                ''' </summary>
                <CsvHelper.Configuration.Attributes.Ignore>
                Public ReadOnly Property FragmentationPercentage As String
                    Get
                        ' "F0" rounds to a whole number, so a fragmentation of 37.6 is shown as
                        ' "38%".
                        Return Fragmentation.ToString("F0") + "%"
                    End Get
                End Property

                Public Property PageCount As Integer
                ''' <summary>
                ''' Left Nothing unless both thresholds are met.
                ''' </summary>
                Public Property Recommendation As String
            End Class

            Protected Overrides Async Function DoCreateReportWorkAsync(results As IList(Of ReportItem),
                                             progress As ProgressClass,
                                             props As Generic.Dictionary(Of String, String),
                                             metrics As Generic.Dictionary(Of String, Double),
                                             ct As CancellationToken
                                             ) As Task(Of Boolean)

                If StationDatabase Is Nothing Then Return False
                Dim db As MyriadDatabase = StationDatabase
                Try

                    Using dbc As SqlConnection = Await db.GetNewDbConnectionAsync(False)
                        ' dm_db_index_physical_stats is called for DB_ID() with NULL for object,
                        ' index, partition and mode, so it covers every index in the current
                        ' database. The join to sys.tables limits rows to user tables. Joining
                        ' sys.indexes on both object_id and index_id supplies the index name. Rows
                        ' are ordered by descending fragmentation, so the most fragmented indexes
                        ' are added first.
                        Using cmd As New SqlCommand("SELECT dbtables.[name] as 'TableName', dbindexes.[name] as 'IndexName',indexstats.avg_fragmentation_in_percent as 'Fragmentation',indexstats.page_count as 'PageCount'
FROM sys.dm_db_index_physical_stats (DB_ID(), NULL, NULL, NULL, NULL) AS indexstats
INNER JOIN sys.tables dbtables on dbtables.[object_id] = indexstats.[object_id]
INNER JOIN sys.schemas dbschemas on dbtables.[schema_id] = dbschemas.[schema_id]
INNER JOIN sys.indexes AS dbindexes ON dbindexes.[object_id] = indexstats.[object_id]
AND indexstats.index_id = dbindexes.index_id
WHERE indexstats.database_id = DB_ID() AND indexstats.page_count>2 
ORDER BY indexstats.avg_fragmentation_in_percent desc", dbc)

                            ' Execution and reading errors are caught here, and the usual cause is
                            ' missing permission on the system views. The outer method still
                            ' returns True with any rows read before the failure.
                            Try
                                Using dr = Await ExecuteReaderRetryAsync(cmd, 5, 250)
                                    Do While Await dr.ReadAsync()
                                        ' Checked after each row is fetched. Returning from inside
                                        ' the Using blocks still disposes the reader, command and
                                        ' connection.
                                        If ct.IsCancellationRequested Then Return False
                                        Dim item As New DatabaseFileStatsReportItem
                                        With item
                                            .TableName = SafeItem(dr, "TableName", "")
                                            .IndexName = SafeItem(dr, "IndexName", "")
                                            .Fragmentation = SafeItem(dr, "Fragmentation", 0.0)
                                            .PageCount = SafeItem(dr, "PageCount", 0.0)
                                            ' Both conditions are inclusive and both are required.
                                            ' For example, 250 pages at 31.5% gets "Rebuild
                                            ' Index", while 150 pages at 90% gets nothing because
                                            ' the page count is below 200.
                                            If .PageCount >= REPORT_PAGE_COUNT AndAlso .Fragmentation >= REPORT_PAGE_FRAGMENTATION_PERCENTAGE Then .Recommendation = "Rebuild Index"
                                        End With
                                        results.Add(item)
                                    Loop
                                End Using
                            Catch ex As Exception
                                ReportError("reading the statistics from the database - this may be because you do not have the correct permissions to read the information from the database", ex, SilentMode)
                            End Try

                        End Using
                    End Using

                    Return True
                Catch ex As Exception
                    ' Reached when obtaining the connection or building the command throws. Unlike
                    ' a read failure, this makes the report return False.
                    ReportError("getting a connection to the database to read the database statistics", ex, SilentMode)
                    Return False
                End Try

            End Function

        End Class

        ''' <summary>
        ''' Lists each file of each database on the server with its type and size. It uses a
        ''' server-level connection from ConnectionSettings rather than a specific database.
        ''' </summary>
        Public Class DatabaseFilesInformationReport
            Inherits ReportBase

            Private _UsesRunDates As Boolean = True
            Public Overrides ReadOnly Property UsesRunDates() As Boolean
                Get
                    Return _UsesRunDates
                End Get
            End Property

            ''' <summary>
            ''' Must be set before running, otherwise the work returns False.
            ''' </summary>
            Public ConnectionSettings As SqlConnectionSettings

            Public Sub New()
                TitlePrefix = "Database Files Information Report"
                NotesText = "Information: If there are no results shown below, then it is likely that the credentials you are using to connect to your SQL Server do not have enough permissions to analyse the database files. "
            End Sub

            Public Class DatabaseFilesInformationReportItem
                Inherits ReportItem

                Public Property DatabaseName As String

                ''' <summary>
                ''' The numeric code is hidden from CSV export, and DatabaseFileTypeCaption is
                ''' exported in its place.
                ''' </summary>
                <CsvHelper.Configuration.Attributes.Ignore>
                Public Property DatabaseFileType As Integer
                Public ReadOnly Property DatabaseFileTypeCaption As String
                    Get
                        ' The codes follow sys.master_files.type, where 0 is the data file and 1
                        ' is the log. Any other code is shown with its number, so 2 becomes "File
                        ' Type (2)".
                        Select Case DatabaseFileType
                            Case 0
                                Return "Database"
                            Case 1
                                Return "Transaction Log"
                            Case Else
                                Return "File Type (" & DatabaseFileType & ")"
                        End Select
                    End Get
                End Property

                ''' <summary>
                ''' Holds megabytes, already converted from pages by the report. It is hidden from
                ''' CSV export in favour of SizeCaption.
                ''' </summary>
                <CsvHelper.Configuration.Attributes.Ignore>
                Public Property Size As Integer
                Public ReadOnly Property SizeCaption As String
                    Get
                        Return Size.ToString & " MB"
                    End Get
                End Property
            End Class

            Protected Overrides Async Function DoCreateReportWorkAsync(results As IList(Of ReportItem),
                                             progress As ProgressClass,
                                             props As Generic.Dictionary(Of String, String),
                                             metrics As Generic.Dictionary(Of String, Double),
                                             ct As CancellationToken
                                             ) As Task(Of Boolean)

                If ConnectionSettings Is Nothing Then Return False
                Try

                    Using dbc As SqlConnection = Await ConnectionSettings.GetServerConnectionAsync(False, SilentMode)
                        ' sys.master_files has one row per file, so a database with a data file
                        ' and a log file yields two rows. The size column counts 8 KB pages. Rows
                        ' are sorted by database name, which keeps each database's files together.
                        Using cmd As New SqlCommand("SELECT      sys.databases.name as [DatabaseName],sys.master_files.type as [FileType], size as [DatabaseSize]
FROM        sys.databases   
  JOIN        sys.master_files  ON  sys.databases.database_id=sys.master_files.database_id  
ORDER BY    sys.databases.name ", dbc)

                            Try
                                Using dr = Await ExecuteReaderRetryAsync(cmd, 5, 250)
                                    Do While Await dr.ReadAsync()
                                        If ct.IsCancellationRequested Then Return False
                                        Dim item As New DatabaseFilesInformationReportItem
                                        item.DatabaseName = SafeItem(dr, "DatabaseName", "")
                                        item.DatabaseFileType = SafeItem(dr, "FileType", 0)
                                        ' Converts 8 KB pages to megabytes. The "/" operator
                                        ' produces a fractional value, which is rounded when
                                        ' stored in the Integer Size, so 1000 pages gives 7.8125
                                        ' and is stored as 8.
                                        item.Size = SafeItem(dr, "DatabaseSize", 0) * 8 / 1024
                                        results.Add(item)

                                    Loop
                                End Using
                            Catch ex As Exception
                                ' Read failures are reported without failing the report, which
                                ' then shows no or partial rows, as the notes text warns.
                                ReportError("reading the database file information from the database - this may be because you do not have the correct permissions to read the information from the SQL Server", ex, SilentMode)
                            End Try


                        End Using
                    End Using

                    Return True
                Catch ex As Exception
                    ' Only a failure to connect or build the command makes this report return
                    ' False.
                    ReportError("getting a connection to the database to read the database file information", ex, SilentMode)
                    Return False
                End Try
            End Function

        End Class

        ''' <summary>
        ''' Groups locations used in roughly the last 30 days by network name and summarizes their
        ''' software types and versions, one item per network.
        ''' </summary>
        Public Class SoftwareVersionSummaryReport
            Inherits ReportBase

            Private _UsesRunDates As Boolean = False
            Public Overrides ReadOnly Property UsesRunDates() As Boolean
                Get
                    Return _UsesRunDates
                End Get
            End Property

            Private _ShowGroupBy As Boolean = False
            Public Overrides ReadOnly Property ShowGroupBy() As Boolean
                Get
                    Return _ShowGroupBy
                End Get
            End Property

            Private _ShowAlternatingRowColors As Boolean = True
            Public Overrides ReadOnly Property ShowAlternatingRowColors() As Boolean
                Get
                    Return _ShowAlternatingRowColors
                End Get
            End Property

            ''' <summary>
            ''' Declared as the base type but cast to MyriadDatabase before use. Any other subtype
            ''' makes CType throw, which is caught below and returns False.
            ''' </summary>
            Public MyriadDatabase As MyriadDatabaseBase

            Public Class SoftwareVersionSummaryReportItem
                Inherits ReportItem

                Public Sub New()
                End Sub

                ''' <summary>
                ''' Appending "" turns a Nothing argument into an empty string, so Reference and
                ''' NetworkName are never Nothing when built this way.
                ''' </summary>
                Public Sub New(networkName As String)
                    Me.Reference = networkName & ""
                    Me.NetworkName = networkName & ""
                End Sub

                Public Property NetworkName As String

                Public Property LocationName As String
                Public Property SoftwareInformation As List(Of LocationInfo)
                Public Property SoftwareSummary As String
                Public Property VersionSummary As String

                Public Overrides Function ToString() As String
                    ' Produces a single-line description of the item, but SoftwareSummary may span
                    ' several lines because it is joined with vbCrLf.
                    Return $"{LocationName} ({NetworkName}) : {SoftwareSummary}"
                End Function
            End Class

            Protected Overrides Async Function DoCreateReportWorkAsync(results As IList(Of ReportItem),
                                             progress As ProgressClass,
                                             props As Generic.Dictionary(Of String, String),
                                             metrics As Generic.Dictionary(Of String, Double),
                                             ct As CancellationToken
                                             ) As Task(Of Boolean)

                If MyriadDatabase Is Nothing Then Return False
                Try

                    ' ConfigureAwait(False) lets the rest of the method continue off the caller's
                    ' synchronization context.
                    Dim availableLocations = Await (CType(MyriadDatabase, MyriadDatabase)).ReadLocationInfosAsync(Nothing, Nothing, SilentMode).ConfigureAwait(False)
                    ' With no locations, no items are added but the report still succeeds.
                    If availableLocations IsNot Nothing AndAlso availableLocations.Any Then

                        ' The cutoff is local midnight 30 days before today, converted to UTC to
                        ' match LastUsedUtc, so a location last used 31 days ago is dropped.
                        ' Sorting by software description before grouping fixes the order of
                        ' entries inside each network.
                        Dim LastMonth = (From l In availableLocations Where l.LastUsedUtc > DateTime.Now.Date.AddDays(-30).ToUniversalTime).OrderBy(Function(l) EnumDescription(l.SoftwareType))
                        ' Produces one group per distinct NetworkName, with the groups ordered
                        ' alphabetically by that name.
                        Dim networks = (From l In LastMonth Group l By l.NetworkName Into Group Select NetworkName, locationSoftware = Group).OrderBy(Function(a) a.NetworkName)

                        For Each network In networks

                            Dim item As New SoftwareVersionSummaryReportItem(network.NetworkName)
                            With item
                                .SoftwareInformation = network.locationSoftware.ToList
                                If network.locationSoftware.Any Then
                                    ' Because of the earlier sort, this is the location whose
                                    ' software description comes first alphabetically.
                                    .LocationName = network.locationSoftware.First.LocationName
                                End If
                                Dim softlist As New List(Of String)
                                Dim verlist As New List(Of String)
                                For Each loc As LocationInfo In network.locationSoftware
                                    Dim summary = EnumDescription(loc.SoftwareType)
                                    ' Visual Basic string comparison treats Nothing as "", so both
                                    ' a missing and an empty version fall through to "?".
                                    If loc.ApplicationVersion > "" Then
                                        verlist.Add($"v{loc.ApplicationVersion}")
                                    Else
                                        verlist.Add("?")
                                    End If
                                    ' softlist and verlist grow in step, one entry per location,
                                    ' so line n of each summary describes the same location.
                                    softlist.Add(summary)

                                Next
                                ' Joining with vbCrLf puts one software type per line, and Trim
                                ' strips any leading or trailing whitespace.
                                .SoftwareSummary = String.Join(vbCrLf, softlist).Trim
                                .VersionSummary = String.Join(vbCrLf, verlist).Trim
                            End With
                            results.Add(item)
                        Next

                    End If

                    ' Reached whether or not any items were added.
                    Return True
                Catch ex As Exception
                    ' The error is reported and the caller sees False.
                    ReportError("reading the location information from the database to create the software version summary", ex, SilentMode)
                    Return False
                End Try

            End Function

        End Class

    End Class

End Namespace
