Imports System.IO
Imports GaldeLio.Common5
Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.MyriadCore5.PlayHistory
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadMediaEngineCore5.PlayHistory
Imports System.Reflection
Imports System.Threading.Tasks
Imports System.Windows
Imports System.Xml.XPath
Imports GaldeLio.MyriadCore5

Namespace PlayHistory

    ''' <summary>
    ''' Holds only shared members and keeps no state between calls; the media item cache is created
    ''' inside each RunCopyrightReportAsync call.
    ''' </summary>
    Public Class PlayHistoryShared

        Public Shared Function ReadAvailableCopyrightReportFormats(database As MyriadDatabase) As List(Of CopyrightReportFormat)

            EnterMethod2(DebugMode.Normal, "", "ReadAvailableCopyrightReportFormats", "D:\Developer\Repos\MyriadPlayout5\MyriadDatabaseCore5\PlayHistory\PlayHistoryShared.vb", 18)

            Dim result As New List(Of CopyrightReportFormat)

            Try

                Dim folder As String = Path.Combine(database.FileLocations.Reports, "Copyright", "Templates")

                ' Each matching file is handled on its own, so a bad template only loses that one
                ' format.
                For Each filename As String In My.Computer.FileSystem.GetFiles(folder, FileIO.SearchOption.SearchAllSubDirectories, "*.xml")

                    ' XDocument.Load throws on a malformed file rather than returning Nothing.
                    ' That throw is caught here, so the file is logged and skipped and the
                    ' scan goes on with the remaining templates.
                    Dim xmlDocument As Xml.Linq.XDocument = Nothing
                    Try
                        xmlDocument = Xml.Linq.XDocument.Load(filename)
                    Catch ex As Exception
                        AppendException2(ex)
                    End Try

                    ' Nothing here means the load threw and the exception has already been logged.
                    If xmlDocument Is Nothing Then
                        Append($"The report file {filename} could not be loaded.", DebugMode.Normal, DebugIndent.None)
                        Continue For
                    End If

                    Dim rootElement As Xml.Linq.XElement = xmlDocument.XPathSelectElement("copyrightReport")
                    If rootElement Is Nothing Then
                        Append($"The report file {filename} has no <copyrightReport> element.", DebugMode.Normal, DebugIndent.None)
                        Continue For
                    End If

                    Dim settingsElement As Xml.Linq.XElement = rootElement.XPathSelectElement("settings")
                    If settingsElement Is Nothing Then
                        Append($"The report file {filename} has no <settings> element.", DebugMode.Normal, DebugIndent.None)
                        Continue For
                    End If

                    Dim reportFormat As New CopyrightReportFormat
                    ' Defaults apply when a setting is absent: no collation, a comma separator and
                    ' preview plays excluded.
                    reportFormat.CollateResults = ReadSettingFromXml(rootElement, "./settings/collateResults", False)
                    reportFormat.CsvExportSeparator = RestoreTypographics2(ReadSettingFromXml(rootElement, "./settings/csvExportSeparator", ","))
                    reportFormat.IncludePreview = ReadSettingFromXml(rootElement, "./settings/includePreview", False)

                    'Read the version
                    Dim parsedVersion As Version = Nothing
                    ' VersionString is set only when appVersion parses as a Version such as
                    ' "5.1.2"; otherwise the format keeps whatever its own default is.
                    Dim attribute As Xml.Linq.XAttribute = rootElement.Attribute("appVersion")
                    If attribute IsNot Nothing AndAlso System.Version.TryParse(attribute.Value, parsedVersion) Then
                        reportFormat.VersionString = parsedVersion.ToString
                    End If

                    'Read the name
                    Dim nameElement As Xml.Linq.XElement = rootElement.Element("name")
                    ' Without a name element the file name minus its extension is used, so
                    ' "Monthly.xml" gives "Monthly".
                    If nameElement Is Nothing Then
                        Dim info As New FileInfo(filename)
                        reportFormat.Name = info.Name.Replace(info.Extension, "")
                    Else
                        reportFormat.Name = nameElement.Value
                    End If

                    'Remember the filename
                    reportFormat.Filename = filename

                    ' Each column child of settings is validated separately, so one bad definition
                    ' is logged and dropped while the rest of the format still loads.
                    Dim columnElements As IEnumerable(Of Xml.Linq.XElement) = rootElement.Element("settings").Elements("column")
                    Dim columns As New List(Of CopyrightReportColumn)
                    For i As Integer = 0 To columnElements.Count - 1

                        Try

                            Dim columnElement As Xml.Linq.XElement = columnElements(i)

                            nameElement = columnElement.Element("key")
                            ' key, title, fieldSource and fieldName must be present and non-blank;
                            ' position and width must parse as integers; fieldFormat is optional.
                            If String.IsNullOrWhiteSpace(nameElement?.Value) Then
                                Throw New FormatException($"The <key> for column definition {i + 1} is undefined.")
                            End If
                            Dim col As New CopyrightReportColumn With {.Key = nameElement.Value}

                            nameElement = columnElement.Element("title")
                            If String.IsNullOrWhiteSpace(nameElement?.Value) Then
                                Throw New FormatException($"The <title> for column definition {i + 1} is undefined.")
                            End If
                            col.Title = nameElement.Value

                            nameElement = columnElement.Element("position")
                            ' A missing element yields Nothing, which TryParse rejects; on success
                            ' the parsed number is written into the column.
                            If Not Integer.TryParse(nameElement?.Value, col.Position) Then
                                Throw New FormatException($"The <position> for column definition {i + 1} could not be parsed.")
                            End If

                            nameElement = columnElement.Element("width")
                            If Not Integer.TryParse(nameElement?.Value, col.Width) Then
                                Throw New FormatException($"The <width> for column definition {i + 1} could not be parsed.")
                            End If

                            nameElement = columnElement.Element("fieldSource")
                            If String.IsNullOrWhiteSpace(nameElement?.Value) Then
                                Throw New FormatException($"The <fieldSource> for column definition {i + 1} is undefined.")
                            End If
                            col.FieldSource = nameElement.Value

                            nameElement = columnElement.Element("fieldName")
                            If String.IsNullOrWhiteSpace(nameElement?.Value) Then
                                Throw New FormatException($"The <fieldName> for column definition {i + 1} is undefined.")
                            End If
                            col.FieldName = nameElement.Value

                            nameElement = columnElement.Element("fieldFormat")
                            ' For "other"/"literal" columns the report run outputs fieldFormat
                            ' itself as the cell text, so the element doubles as literal content
                            ' there.
                            If nameElement IsNot Nothing Then
                                col.FieldFormat = nameElement.Value
                            End If

                            'Configuration parsed OK
                            columns.Add(col)

                        Catch ex As Exception
                            Append($"Error parsing copyright report file {filename} : {ex.Message}", DebugMode.Normal, DebugIndent.None)
                        End Try

                    Next

                    'Add columns
                    columns.Sort(Function(a As CopyrightReportColumn, b As CopyrightReportColumn) As Integer
                                     Return a.Position.CompareTo(b.Position)
                                 End Function)
                    ' Columns are ordered by ascending position, so cell order follows position
                    ' and not file order; List.Sort is not stable, so columns sharing a position
                    ' may come out in either order.
                    reportFormat.Columns.AddRange(columns)

                    ' A format is still added when every column failed to parse; it then yields
                    ' rows with no cells.
                    result.Add(reportFormat)

                Next

            Catch ex As Exception
                AppendException2(ex)
            Finally
                ExitMethod2(DebugMode.Normal, "", "ReadAvailableCopyrightReportFormats", "D:\Developer\Repos\MyriadPlayout5\MyriadDatabaseCore5\PlayHistory\PlayHistoryShared.vb", 156)
            End Try

            Return result

        End Function

        ''' <summary>
        ''' Calls the getter by late binding on the object's runtime type, so propertyInfo supplies
        ''' only the name. A Nothing object returns Nothing, and an exception from the call is
        ''' logged at maximum debug level and also returns Nothing.
        ''' </summary>
        Public Shared Function GetOutputValueFromProperty(propertyInfo As PropertyInfo, inputObject As Object) As Object

            If inputObject Is Nothing Then Return Nothing

            'Exception can leak out of routine.
            Dim result As Object = Nothing
            Try
                result = inputObject.GetType.InvokeMember(propertyInfo.Name, BindingFlags.GetProperty, Nothing, inputObject, Nothing)
            Catch ex As Exception
                AppendException(DebugMode.Maximum, ex)
            End Try
            Return result

        End Function

        ''' <summary>
        ''' Inputs for RunCopyrightReportAsync: database, play logs and format are required;
        ''' Progress is optional and receives a 0 to 100 percentage as rows are built.
        ''' </summary>
        Public Class RunCopyrightParams

            Public MyriadDatabase As MyriadDatabase
            Public PlayLogs As List(Of PlayLogItemViewModel)
            Public Format As CopyrightReportFormat
            Public Progress As ProgressItem

        End Class

        ''' <summary>
        ''' Source plays for one report row: a single play when not collating, or every included
        ''' play of one media id when collating.
        ''' </summary>
        Private Class PlayLogReportItem

            Public Property PlayLogs As New List(Of PlayLogItemViewModel)

        End Class

        ''' <summary>
        ''' Produces one result item per row, each holding exactly one string per format column, in
        ''' column order; a cell stays "" when its source gives nothing. Any exception abandons the
        ''' whole run, including a FormatException for an unknown field name on any row. The
        ''' returned result then carries the exception and the message from ReportError.
        ''' </summary>
        Public Shared Async Function RunCopyrightReportAsync([params] As RunCopyrightParams) As Task(Of ObjectResult(Of List(Of CopyrightReportResultItem)))

            EnterMethod2(DebugMode.Normal, "", "RunCopyrightReportAsync", "D:\Developer\Repos\MyriadPlayout5\MyriadDatabaseCore5\PlayHistory\PlayHistoryShared.vb", 176)

            ' The null-conditional checks make a Nothing params fail with a message instead of
            ' throwing.
            If [params]?.MyriadDatabase Is Nothing OrElse [params]?.PlayLogs Is Nothing OrElse [params]?.Format Is Nothing Then
                ExitMethod2(DebugMode.Normal, "Invalid Params", "RunCopyrightReportAsync", "D:\Developer\Repos\MyriadPlayout5\MyriadDatabaseCore5\PlayHistory\PlayHistoryShared.vb", 179)
                Return New ObjectResult(Of List(Of CopyrightReportResultItem)) With {.FailMessage = "Invalid/no parameters supplied"}
            End If

            Try

                Dim materialType As Type = GetType(MediaItem)
                Dim copyrightType As Type = GetType(MediaCopyright)
                Dim playLogType As Type = GetType(PlayLogItem)
                Dim result As New List(Of CopyrightReportResultItem)
                ' Keyed by media id and shared by all rows and columns of this run, so each found
                ' item is read from the database at most once.
                Dim mediaItemsCache As New Dictionary(Of Integer, MediaItem)

                'Create a set of play log items 
                Dim playLogReportItems As New List(Of PlayLogReportItem)
                ' In collated mode plays are bucketed by MediaId; for example, three plays of
                ' media 42 and one of media 7 give two rows with play counts 3 and 1.
                If [params].Format.CollateResults Then

                    Dim collatedItems As New Dictionary(Of Integer, List(Of PlayLogItemViewModel))
                    For Each playlog As PlayLogItemViewModel In [params].PlayLogs
                        'Omit preview plays unless "Include Preview" is set in the report format
                        If playlog.PlayLog.PreviewMode AndAlso Not [params].Format.IncludePreview Then Continue For
                        'Group together same media id.

                        If Not collatedItems.ContainsKey(playlog.PlayLog.MediaId) Then
                            collatedItems.Add(playlog.PlayLog.MediaId, New List(Of PlayLogItemViewModel))
                        End If
                        ' Plays keep their input order inside a bucket, so PlayLogs(0), which
                        ' later supplies title, artist and the media item, is that media's first
                        ' play in the input.
                        collatedItems(playlog.PlayLog.MediaId).Add(playlog)

                    Next

                    'Add each collated list.
                    For Each mediaId As Integer In collatedItems.Keys
                        Dim item As New PlayLogReportItem With {.PlayLogs = collatedItems(mediaId)}
                        playLogReportItems.Add(item)
                    Next

                Else

                    For Each pl As PlayLogItemViewModel In [params].PlayLogs
                        'Omit preview plays unless "Include Preview" is set in the report format
                        If pl.PlayLog.PreviewMode AndAlso Not [params].Format.IncludePreview Then Continue For
                        Dim item As New PlayLogReportItem()
                        item.PlayLogs.Add(pl)
                        playLogReportItems.Add(item)
                    Next

                End If

                'Report on each playlog
                For playLogCount As Integer = 0 To playLogReportItems.Count - 1

                    If [params].Progress IsNot Nothing Then
                        ' VB "/" on integers returns a Double; with four rows progress is set to
                        ' 0, 25, 50 and 75 before each row, so 100 is not reached inside this
                        ' loop.
                        [params].Progress.Progress = 100.0# * (playLogCount / playLogReportItems.Count)
                    End If

                    Dim playLogReportItem As PlayLogReportItem = playLogReportItems(playLogCount)

                    'Create the result
                    Dim resultItem As New CopyrightReportResultItem With
                    {
                        .PlayLog = playLogReportItem?.PlayLogs.FirstOrDefault
                    }

                    'Display on each column
                    For colCounter As Integer = 0 To [params].Format.Columns.Count - 1

                        Dim col As CopyrightReportColumn = [params].Format.Columns(colCounter)
                        Dim value As Object = Nothing
                        Dim dealWith As Boolean = False
                        ' A placeholder is added first so that Values(colCounter) exists for the
                        ' formatting step and unresolved columns stay as "".
                        resultItem.Values.Add("")

                        ' The source matches case-insensitively after trimming; an unrecognised
                        ' source leaves value Nothing and the cell empty.
                        Select Case col.FieldSource.ToLower.Trim

                            Case "playlog"

                                ' Names in this branch are lowercased but not trimmed, so
                                ' surrounding spaces make a name fall through to the reflection
                                ' case.
                                Select Case col.FieldName.ToLower

                                    Case "playdate"
                                        ' Per-play fields (date, hour, time, duration, computer)
                                        ' have no single value for a group, so when collating
                                        ' dealWith is set and the cell is left blank.
                                        dealWith = [params].Format.CollateResults
                                        If Not dealWith Then value = playLogReportItem.PlayLogs(0).PlayLog.StartDateTimeUtc.ToLocalTime

                                    Case "playdatehour"
                                        dealWith = [params].Format.CollateResults
                                        If Not dealWith Then
                                            Dim localStart As DateTime = playLogReportItem.PlayLogs(0).PlayLog.StartDateTimeUtc.ToLocalTime
                                            ' A play starting locally at 14:40 gives the date
                                            ' followed by " 14-15"; one at 23:15 gives " 23-00"
                                            ' because only the hour of the next hour is printed.
                                            value = localStart.ToString("dd-MM-yyyy HH") & "-" & localStart.AddHours(1).ToString("HH")
                                        End If

                                    Case "playtime"
                                        dealWith = [params].Format.CollateResults
                                        If Not dealWith Then value = playLogReportItem.PlayLogs(0).PlayLog.StartDateTimeUtc.ToLocalTime.TimeOfDay

                                    Case "duration"
                                        'Format as a time span.
                                        dealWith = [params].Format.CollateResults
                                        If Not dealWith Then value = playLogReportItem.PlayLogs(0).PlayLog.PlayedDuration.RoundUpToSecond

                                    Case "computerid"
                                        dealWith = [params].Format.CollateResults
                                        If Not dealWith Then value = playLogReportItem.PlayLogs(0).PlayLog.PlayedLocationId

                                    Case "computername"
                                        dealWith = [params].Format.CollateResults
                                        If Not dealWith Then value = playLogReportItem.PlayLogs(0).LocationName

                                    Case "musictitle", "producttitle"
                                        ' Title, artist and station name come from the first play
                                        ' and are filled in both modes, since every play in a
                                        ' group shares one media id.
                                        value = playLogReportItem.PlayLogs(0).ItemTitle

                                    Case "artistname"
                                        value = playLogReportItem.PlayLogs(0).FirstArtistName

                                    Case "stationname"
                                        value = playLogReportItem.PlayLogs(0).StationName

                                    ' Without collation this is always 1; with it, the number of
                                    ' plays in the group.
                                    Case "playcount"
                                        'This is the play count. The collated value will be the number of items.
                                        value = playLogReportItem.PlayLogs.Count

                                    Case "medialength"
                                        'TEMP - just round up to the next second.
                                        value = playLogReportItem.PlayLogs(0).PlayLog.MediaLength.RoundUpToSecond


                                    ' Any other name is looked up as a public property of
                                    ' PlayLogItem, using the template's exact casing because
                                    ' GetProperty is case-sensitive by default; no match throws
                                    ' and fails the whole report.
                                    Case Else
                                        'Assume it is a real PlayLog field
                                        'Column field name not present or misspelled
                                        Dim propInfo As PropertyInfo = playLogType.GetProperty(col.FieldName)
                                        If propInfo Is Nothing Then
                                            Throw New FormatException($"Column {colCounter + 1}: could not find the <fieldName> '{col.FieldName}' on PlayLog, or it is inaccessible.")
                                        Else
                                            value = GetOutputValueFromProperty(propInfo, playLogReportItem.PlayLogs(0).PlayLog)
                                        End If

                                End Select

                            ' These values do not depend on the media item; a literal is a string,
                            ' so the formatting step below only passes it through ToString.
                            Case "other"

                                'Get literal, user-supplied information
                                Select Case col.FieldName.ToLower.Trim

                                    Case "literal"
                                        value = col.FieldFormat

                                    Case "stationname"
                                        dealWith = [params].Format.CollateResults
                                        If Not dealWith Then
                                            ' The station is found by the play's StationId in the
                                            ' database's station table; an unknown id gives "".
                                            If [params].MyriadDatabase.Stations.ContainsKey(playLogReportItem.PlayLogs(0).PlayLog.StationId) Then
                                                value = [params].MyriadDatabase.Stations(playLogReportItem.PlayLogs(0).PlayLog.StationId).StationName
                                            Else
                                                value = ""
                                            End If
                                        End If

                                    Case "stationcallletters"

                                        dealWith = [params].Format.CollateResults
                                        If Not dealWith Then
                                            ' Call letters and location are database-wide settings
                                            ' with "" as the default, and are blanked when
                                            ' collating.
                                            value = [params].MyriadDatabase.DatabaseSettings("StationCallLetters", "")
                                        End If

                                    Case "stationlocation"

                                        dealWith = [params].Format.CollateResults
                                        If Not dealWith Then
                                            value = [params].MyriadDatabase.DatabaseSettings("StationLocation", "")
                                        End If

                                End Select

                            Case "mediaitem"

                                ' The property is checked before the item is read, so a bad field
                                ' name fails the report even when the media item is missing.
                                Dim propInfo As PropertyInfo = materialType.GetProperty(col.FieldName)
                                If propInfo Is Nothing Then
                                    Throw New FormatException($"Column {colCounter + 1}: could not find the <fieldName> '{col.FieldName}' on MediaItem, or it is inaccessible.")
                                End If

                                'Read the media item.
                                Dim mi As MediaItem = Await ReadMediaItemFromPlayLogAsync([params].MyriadDatabase, playLogReportItem.PlayLogs(0), mediaItemsCache, True)
                                ' A missing media item writes error text into the cell instead of
                                ' failing the report.
                                If mi Is Nothing Then
                                    value = $"Error: Media Item {playLogReportItem.PlayLogs(0).PlayLog.MediaId} not found."
                                Else
                                    value = GetOutputValueFromProperty(propInfo, mi)
                                End If

                            Case "mediaitem.copyright"

                                'Read the media item.
                                Dim mi As MediaItem = Await ReadMediaItemFromPlayLogAsync([params].MyriadDatabase, playLogReportItem.PlayLogs(0), mediaItemsCache, True)
                                Dim gotOutput As Boolean = False
                                If mi IsNot Nothing Then
                                    Select Case col.FieldName.ToLower

                                        Case "MusicDuration".ToLower
                                            If mi.Copyright.HasMusicDurationOverride Then
                                                value = mi.Copyright.MusicDuration.RoundUpToSecond
                                            Else
                                                ' With no music duration override the item's own
                                                ' length is used, rounded up to a whole second.
                                                value = mi.MediaLength.Length.RoundUpToSecond
                                            End If
                                            gotOutput = True

                                        Case "TotalDuration".ToLower
                                            If mi.Copyright.HasTotalDurationOverride Then
                                                value = mi.Copyright.TotalDuration.RoundUpToSecond
                                            Else
                                                value = mi.MediaLength.Length.RoundUpToSecond
                                            End If
                                            gotOutput = True

                                        Case "CopyrightTitle".ToLower
                                            ' A string compared with > "" is True only when
                                            ' non-empty; Nothing compares equal to "" in VB, so it
                                            ' also selects the fallback.
                                            If mi.Copyright.CopyrightTitle > "" Then
                                                value = mi.Copyright.CopyrightTitle
                                            Else
                                                value = mi.ItemTitle
                                            End If
                                            gotOutput = True

                                        Case "Performer".ToLower
                                            If mi.Copyright.Performer > "" Then
                                                value = mi.Copyright.Performer
                                            Else
                                                value = mi.ArtistNames
                                            End If
                                            gotOutput = True

                                    End Select
                                End If

                                If Not gotOutput Then
                                    Dim propInfo As PropertyInfo = copyrightType.GetProperty(col.FieldName)
                                    If propInfo Is Nothing Then
                                        Throw New FormatException($"Column {colCounter + 1}: could not find the <fieldName> '{col.FieldName}' on MediaItem.Copyright, or it is inaccessible.")
                                    End If

                                    If mi Is Nothing Then
                                        value = $"Error: Media Item {playLogReportItem.PlayLogs(0).PlayLog.MediaId} not found."
                                    Else
                                        value = GetOutputValueFromProperty(propInfo, mi.Copyright)
                                    End If
                                End If

                            Case "mediaitem.customfields"

                                'Read the media item.
                                Dim mi As MediaItem = Await ReadMediaItemFromPlayLogAsync([params].MyriadDatabase, playLogReportItem.PlayLogs(0), mediaItemsCache, True)
                                If mi Is Nothing Then
                                    'Just leave it empty
                                Else
                                    ' Val reads the leading number of the field name: "3" gives 3
                                    ' and "abc" gives 0. Positions from 1 up to the field count
                                    ' are accepted; anything else leaves the cell empty.
                                    Dim position As Double = Val(col.FieldName)
                                    If position >= 1 AndAlso position <= mi.CustomFields.Count Then
                                        value = mi.CustomFields(CInt(position))
                                    End If
                                End If

                            Case "mediaitem.artists"

                                'Read the media item.
                                Dim mi As MediaItem = Await ReadMediaItemFromPlayLogAsync([params].MyriadDatabase, playLogReportItem.PlayLogs(0), mediaItemsCache, True)
                                If mi Is Nothing Then
                                    'Just leave it empty
                                Else
                                    'Find the right artist
                                    Dim position As Double = Val(col.FieldName)
                                    ' Artist positions start at 0, so "0" is the first artist; a
                                    ' non-numeric name gives 0 and so also the first artist, and
                                    ' an out-of-range number leaves the cell empty.
                                    If position >= 0 AndAlso position <= mi.Artists.Count - 1 Then
                                        value = mi.Artists(CInt(position)).ArtistName
                                    End If
                                End If

                        End Select

                        ' Formatting is skipped for cells blanked by collation and for Nothing
                        ' values, which leaves those cells as "".
                        If Not dealWith AndAlso value IsNot Nothing Then
                            'Format the output based on the field format.
                            If Not String.IsNullOrWhiteSpace(col.FieldFormat) Then
                                ' Only TimeSpan and DateTime values use fieldFormat; any other
                                ' type is converted with ToString even when a format is set.
                                If TypeOf value Is TimeSpan Then
                                    'Format as time
                                    Dim ts As TimeSpan = DirectCast(value, TimeSpan)
                                    Select Case col.FieldFormat
                                        ' "0" outputs whole elapsed seconds, so a duration of 1
                                        ' minute 31 seconds gives "91".
                                        Case "0"
                                            'This is a special case. It just returns the number of seconds.

                                            'This is notionally a time span without hours, eg, "91" = 91 seconds. 
                                            'Excel seems to misinterpret this (as times less than one day). Return it as a number
                                            resultItem.Values(colCounter) = CStr(ts.TotalSeconds)
                                        Case Else
                                            ' Colons are escaped because TimeSpan custom formats
                                            ' reject unescaped literal characters; "hh:mm:ss"
                                            ' becomes "hh\:mm\:ss".
                                            resultItem.Values(colCounter) = ts.ToString(col.FieldFormat.Replace(":", "\:"))
                                    End Select

                                ElseIf TypeOf value Is DateTime Then
                                    'Format as date
                                    Dim thisDate As DateTime = DirectCast(value, DateTime)
                                    Select Case col.FieldFormat
                                        Case "yyyyq"
                                            'This is year and quarter ('2014q1')
                                            resultItem.Values(colCounter) = thisDate.ToString("yyyy") & ToQuarter(thisDate)
                                        Case Else
                                            ' Any other value is passed to DateTime.ToString, so
                                            ' standard and custom date formats both work; playdate
                                            ' values are already in local time.
                                            resultItem.Values(colCounter) = thisDate.ToString(col.FieldFormat)
                                    End Select

                                Else
                                    'Just convert to a string
                                    resultItem.Values(colCounter) = value.ToString
                                End If
                            Else
                                'Just convert to a string
                                resultItem.Values(colCounter) = value.ToString
                            End If
                        End If

                    Next colCounter

                    result.Add(resultItem)

                Next playLogCount

                ' The list holds one item per row, in row order.
                Return New ObjectResult(Of List(Of CopyrightReportResultItem))(result)

            Catch ex As Exception
                ' The message names the format being run, and ReportError's return becomes the
                ' FailMessage shown to the caller.
                Dim msg As String = ReportError($"displaying the Copyright Report '{[params].Format.Name}'", ex, True)
                Return New ObjectResult(Of List(Of CopyrightReportResultItem))(ex) With {.FailMessage = msg}
            Finally
                ExitMethod2(DebugMode.Normal, "", "RunCopyrightReportAsync", "D:\Developer\Repos\MyriadPlayout5\MyriadDatabaseCore5\PlayHistory\PlayHistoryShared.vb", 527)
            End Try

        End Function

        Private Shared Async Function ReadMediaItemFromPlayLogAsync(database As MyriadDatabase, pl As PlayLogItemViewModel, mediaItemsCache As Dictionary(Of Integer, MediaItem), silentMode As Boolean) As Task(Of MediaItem)

            Try

                Dim result As MediaItem = Nothing

                If pl.PlayLog.MediaItem IsNot Nothing Then
                    'Yay. Use what is in the playlog. Add it to the cache for reuse later.
                    result = pl.PlayLog.MediaItem
                    ' An attached item replaces any cached entry, so later plays of the same id
                    ' without an attachment reuse the most recent attached one.
                    If Not mediaItemsCache.ContainsKey(pl.PlayLog.MediaId) Then
                        mediaItemsCache.Add(pl.PlayLog.MediaId, result)
                    Else
                        mediaItemsCache(pl.PlayLog.MediaId) = result
                    End If
                ElseIf mediaItemsCache.ContainsKey(pl.PlayLog.MediaId) Then
                    'Just get it from the cache.
                    result = mediaItemsCache(pl.PlayLog.MediaId)
                Else
                    'Need to retrieve from the database itself. This will be slow.
                    'Need to use attributes of the computer
                    Dim attrId As Integer = database.GetStationAttributesId(pl.PlayLog.StationId)
                    Dim response As ObjectResult(Of MediaItem) = Await database.Media.ReadItemAsync(pl.PlayLog.MediaId, attrId, MediaItem.AdditionalInfoEnum.Copyright Or MediaItem.AdditionalInfoEnum.CustomFields, True)
                    result = response?.Result

                    ' The message box appears only when silentMode is off; every call in this
                    ' class passes True, so a missing item only produces the error text in the
                    ' cell.
                    If response IsNot Nothing AndAlso response.Result Is Nothing Then
                        'The media item was not found.
                        If Not silentMode Then MessageBox.Show($"{response.FailOrExceptionMessage}", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    End If

                    ' Only found items are cached; a Nothing response or result is returned as
                    ' Nothing.
                    If result IsNot Nothing Then
                        'Add it to the cache for reuse later.
                        mediaItemsCache.Add(pl.PlayLog.MediaId, result)
                    End If
                End If

                Return result

            Catch ex As Exception
                ' The error is reported and then rethrown, so the caller's handler fails the whole
                ' report run.
                ReportError("reading a media item from a play log item", ex, True)
                Throw
            End Try

        End Function

    End Class

End Namespace
