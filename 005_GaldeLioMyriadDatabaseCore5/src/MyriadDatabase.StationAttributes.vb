' Seeds, colours, saves and counts the station attributes (categories and station-level
' attributes) that the database keeps per item type in the StationAttributes table.
' CreateDefaultStationAttributes builds default lists for music, interstitials, bulletins and
' commercials, gives each a colour from GetCategoryDefaultColours keyed on its attribute number,
' and writes them all through WriteStationAttributeByCn on one shared connection.
' WriteStationAttribute is the single-attribute entry point and opens its own connection for the
' same write. Writes are upserts keyed on station, item type, attribute type and attribute number,
' so running the seeding again overwrites description, aliases and colour rather than adding rows.
' ReadItemCountUsingStationAttribute counts the media rows that use one attribute.
Imports System.Data.SqlClient
Imports Newtonsoft.Json.Linq
Imports GaldeLio.Common5.CommonFn
Imports GaldeLio.MyriadMediaEngineCore5
Imports System.Xml.Linq
Imports GaldeLio.MyriadCore5.DebugSupport
Imports Newtonsoft.Json
Imports CsvHelper
Imports System.Windows

Partial Public Class MyriadDatabase
    Inherits MyriadDatabaseBase

#Region "Station Attributes"
    ''' <summary>
    ''' Create the basic categories, schedule types, topic categories and so on to get a new database going
    ''' </summary>
    ''' <param name="silentMode">When true, logs errors to calling thread, else shows modal dialogs</param>
    Public Function CreateDefaultStationAttributes(ByVal silentMode As Boolean) As Boolean
        ' EnterMethod is matched by an ExitMethod call on both the success and the failure return,
        ' so any new exit path needs one as well.
        EnterMethod()
        Try
            ' One connection is opened for the whole seeding run and handed to every write, rather
            ' than one connection per attribute as WriteStationAttribute would open.
            Using cn = GetNewDbConnection(False)
                ' Only these four item types are seeded; the attribute list is built fresh on each
                ' pass of the loop, so numbering starts again for each item type.
                Dim ItemTypes() As MediaItemTypes = {MediaItemTypes.Music, MediaItemTypes.Interstitials, MediaItemTypes.Bulletins, MediaItemTypes.Commercials}
                For Each itemType As MediaItemTypes In ItemTypes
                    Dim attributes As New List(Of StationAttribute)
                    Select Case itemType
                        Case MediaItemTypes.Music
                            ' Music category numbers come from attributes.Count + 1, i.e. the
                            ' position in the list, so they run 1 to 19 in the order written:
                            ' A-List is 1, Pop 6, Xmas 18, Filler 19. Inserting or reordering a
                            ' line renumbers every category after it, which changes both the
                            ' colour it gets and the existing row it overwrites.
                            attributes.Add(New StationAttribute(0, itemType, AttributeTypeInfo.AttributesTypeEnum.Category, attributes.Count + 1, "A-List"))
                            attributes.Add(New StationAttribute(0, itemType, AttributeTypeInfo.AttributesTypeEnum.Category, attributes.Count + 1, "B-List"))
                            attributes.Add(New StationAttribute(0, itemType, AttributeTypeInfo.AttributesTypeEnum.Category, attributes.Count + 1, "C-List"))
                            attributes.Add(New StationAttribute(0, itemType, AttributeTypeInfo.AttributesTypeEnum.Category, attributes.Count + 1, "Image"))
                            attributes.Add(New StationAttribute(0, itemType, AttributeTypeInfo.AttributesTypeEnum.Category, attributes.Count + 1, "Recurrent"))

                            attributes.Add(New StationAttribute(0, itemType, AttributeTypeInfo.AttributesTypeEnum.Category, attributes.Count + 1, "Pop", New String() {"Reggae", "Vocal", "Pop-Folk", "Top 40", "Pop/Funk", "Easy Listening", "Acoustic", "Ballad", "Power Ballad", "Duet", "A capella", "Britpop", "Crossover", "JPop", "SynthPop"}))
                            attributes.Add(New StationAttribute(0, itemType, AttributeTypeInfo.AttributesTypeEnum.Category, attributes.Count + 1, "Gold", New String() {"Disco", "Funk", "Oldies", "Psychedelic", "Retro", "Rock & Roll", "Bebop"}))
                            attributes.Add(New StationAttribute(0, itemType, AttributeTypeInfo.AttributesTypeEnum.Category, attributes.Count + 1, "Dance", New String() {"Techno", "Euro-Techno", "Ambient", "Trip-Hop", "Fusion", "Trance", "Acid", "House", "Bass", "Techno-Industrial", "Electronic", "Eurodance", "Jungle", "Rave", "Club", "Euro-House", "Drum & Bass", "Club-House", "Hardcore"}))
                            attributes.Add(New StationAttribute(0, itemType, AttributeTypeInfo.AttributesTypeEnum.Category, attributes.Count + 1, "Rock", New String() {"Classic Rock", "Metal", "Rock", "Industrial", "Death Metal", "Pranks", "AlternRock", "Alternative Rock", "Punk", "Gothic", "Southern Rock", "Hard Rock", "Folk-Rock", "Gothic Rock", "Progressive Rock", "Psychedelic Rock", "Symphonic Rock", "Slow Rock", "Punk Rock", "Heavy Metal", "Black Metal", "Christian Rock", "Thrash Metal"}))
                            attributes.Add(New StationAttribute(0, itemType, AttributeTypeInfo.AttributesTypeEnum.Category, attributes.Count + 1, "RnB", New String() {"Hip-Hop", "R&B", "Rap", "Gangsta", "Christian Rap", "Booty Bass", "Slow Jam", "Freestyle"}))
                            attributes.Add(New StationAttribute(0, itemType, AttributeTypeInfo.AttributesTypeEnum.Category, attributes.Count + 1, "Jazz", New String() {"Jazz+Funk", "Acid Jazz"}))
                            attributes.Add(New StationAttribute(0, itemType, AttributeTypeInfo.AttributesTypeEnum.Category, attributes.Count + 1, "Blues"))
                            attributes.Add(New StationAttribute(0, itemType, AttributeTypeInfo.AttributesTypeEnum.Category, attributes.Count + 1, "Soul", New String() {"Ska", "Gospel", "Soul", "Porn Groove", "Rhythmic Soul"}))
                            attributes.Add(New StationAttribute(0, itemType, AttributeTypeInfo.AttributesTypeEnum.Category, attributes.Count + 1, "Indie", New String() {"Grunge", "New Age", "Alternative", "Indie"}))
                            attributes.Add(New StationAttribute(0, itemType, AttributeTypeInfo.AttributesTypeEnum.Category, attributes.Count + 1, "Classical", New String() {"Classical", "Opera", "Chamber Music", "Sonata", "Symphony"}))
                            attributes.Add(New StationAttribute(0, itemType, AttributeTypeInfo.AttributesTypeEnum.Category, attributes.Count + 1, "Country", New String() {"Bluegrass"}))
                            attributes.Add(New StationAttribute(0, itemType, AttributeTypeInfo.AttributesTypeEnum.Category, attributes.Count + 1, "Instrumental", New String() {"Instrumental Pop", "Instrumental Rock"}))

                            attributes.Add(New StationAttribute(0, itemType, AttributeTypeInfo.AttributesTypeEnum.Category, attributes.Count + 1, "Xmas"))
                            attributes.Add(New StationAttribute(0, itemType, AttributeTypeInfo.AttributesTypeEnum.Category, attributes.Count + 1, "Filler"))
                            ' Station-level attributes use fixed numbers 1 and 2 instead of
                            ' attributes.Count + 1 (which would give 20 and 21). They share
                            ' numbers with A-List and B-List, but AttributeType is part of the
                            ' upsert key, so they land in separate rows.
                            attributes.Add(New StationAttribute(0, itemType, AttributeTypeInfo.AttributesTypeEnum.StationLevel, 1, "Hour Opener"))
                            attributes.Add(New StationAttribute(0, itemType, AttributeTypeInfo.AttributesTypeEnum.StationLevel, 2, "Weekend Party"))
                        Case MediaItemTypes.Interstitials
                            ' Interstitial numbers are written out explicitly and skip 5, 7 and
                            ' 10, so the stored number is exactly the one here; e.g. Beds is 8 and
                            ' gets colour 8, (255,192,192).
                            attributes.Add(New StationAttribute(0, itemType, AttributeTypeInfo.AttributesTypeEnum.Category, 1, "Station Ids"))
                            attributes.Add(New StationAttribute(0, itemType, AttributeTypeInfo.AttributesTypeEnum.Category, 2, "Contact Us"))
                            attributes.Add(New StationAttribute(0, itemType, AttributeTypeInfo.AttributesTypeEnum.Category, 3, "Sweepers"))
                            attributes.Add(New StationAttribute(0, itemType, AttributeTypeInfo.AttributesTypeEnum.Category, 4, "DJ/Show specific"))
                            attributes.Add(New StationAttribute(0, itemType, AttributeTypeInfo.AttributesTypeEnum.Category, 6, "Music demonstrator"))
                            attributes.Add(New StationAttribute(0, itemType, AttributeTypeInfo.AttributesTypeEnum.Category, 8, "Beds"))
                            attributes.Add(New StationAttribute(0, itemType, AttributeTypeInfo.AttributesTypeEnum.Category, 9, "Show Promos"))
                            attributes.Add(New StationAttribute(0, itemType, AttributeTypeInfo.AttributesTypeEnum.Category, 11, "Social Posts"))
                        Case MediaItemTypes.Bulletins
                            attributes.Add(New StationAttribute(0, itemType, AttributeTypeInfo.AttributesTypeEnum.Category, 1, "Bulletin"))
                            attributes.Add(New StationAttribute(0, itemType, AttributeTypeInfo.AttributesTypeEnum.Category, 2, "Preparation"))
                            attributes.Add(New StationAttribute(0, itemType, AttributeTypeInfo.AttributesTypeEnum.Category, 3, "Interviews"))
                            attributes.Add(New StationAttribute(0, itemType, AttributeTypeInfo.AttributesTypeEnum.Category, 4, "Sport"))
                            attributes.Add(New StationAttribute(0, itemType, AttributeTypeInfo.AttributesTypeEnum.Category, 5, "Entertainment"))
                            attributes.Add(New StationAttribute(0, itemType, AttributeTypeInfo.AttributesTypeEnum.Category, 6, "Weekend"))
                        Case MediaItemTypes.Commercials
                            attributes.Add(New StationAttribute(0, itemType, AttributeTypeInfo.AttributesTypeEnum.Category, 1, "General"))
                            attributes.Add(New StationAttribute(0, itemType, AttributeTypeInfo.AttributesTypeEnum.Category, 2, "News Sponsor"))
                            attributes.Add(New StationAttribute(0, itemType, AttributeTypeInfo.AttributesTypeEnum.Category, 3, "Travel Sponsor"))
                            attributes.Add(New StationAttribute(0, itemType, AttributeTypeInfo.AttributesTypeEnum.Category, 4, "Weather Sponsor"))
                            ' Commercial station-level numbers 1 to 8 are a separate series from
                            ' the category numbers 1 to 4 above them.
                            attributes.Add(New StationAttribute(0, itemType, AttributeTypeInfo.AttributesTypeEnum.StationLevel, 1, "Food and Drink"))
                            attributes.Add(New StationAttribute(0, itemType, AttributeTypeInfo.AttributesTypeEnum.StationLevel, 2, "Automotive"))
                            attributes.Add(New StationAttribute(0, itemType, AttributeTypeInfo.AttributesTypeEnum.StationLevel, 3, "Entertainment"))
                            attributes.Add(New StationAttribute(0, itemType, AttributeTypeInfo.AttributesTypeEnum.StationLevel, 4, "Shopping"))
                            attributes.Add(New StationAttribute(0, itemType, AttributeTypeInfo.AttributesTypeEnum.StationLevel, 5, "Financial Services"))
                            attributes.Add(New StationAttribute(0, itemType, AttributeTypeInfo.AttributesTypeEnum.StationLevel, 6, "Building Services"))
                            attributes.Add(New StationAttribute(0, itemType, AttributeTypeInfo.AttributesTypeEnum.StationLevel, 7, "Insurance"))
                            attributes.Add(New StationAttribute(0, itemType, AttributeTypeInfo.AttributesTypeEnum.StationLevel, 8, "Local Services"))
                        Case MediaItemTypes.Sweepers
                        Case MediaItemTypes.SocialPosts
                    End Select
                    For Each attribute In attributes
                        ' The colour depends on AttributeNumber alone, not on AttributeType, so
                        ' station-level attribute 1 gets the same colour as category 1; e.g. Music
                        ' Pop (6) gets (255,64,64).
                        attribute.BackColor = GetCategoryDefaultColours(itemType, attribute.AttributeNumber)
                        ' The Boolean result is discarded: a failed row is reported inside
                        ' WriteStationAttributeByCn and the loop carries on, so the method still
                        ' returns True.
                        WriteStationAttributeByCn(cn, attribute, silentMode)
                    Next
                Next
                ExitMethod("success")
                Return True
            End Using
        Catch ex As Exception
            ' Reached for exceptions from opening the connection or any that escape a write; rows
            ' already written stay in the database, since the writes are not wrapped in a
            ' transaction.
            ReportError("getting a database connection to create the default station attributes (e.g. Categories etc.)", ex, silentMode)
            ExitMethod("failed")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Maps an attribute number to a default background colour for music, interstitials and
    ''' commercials. Numbers 1 to 24 are six hue groups of four, each going from dark to light (1-4
    ''' blue, 5-8 red, 9-12 green, 13-16 magenta, 17-20 orange, 21-24 cyan), 25 to 32 are greys and
    ''' 33 to 64 reuse 1 to 32 at half brightness. Any other item type, or a number outside 1 to 64
    ''' (including 0 and negatives), gets MediaItem.DefaultBackColor. Shared, so it needs no
    ''' instance or database.
    ''' </summary>
    Public Shared Function GetCategoryDefaultColours(ByVal itemType As MyriadItemTypes, ByVal categoryNumber As Integer) As System.Windows.Media.Color
        Select Case itemType
            Case MyriadItemTypes.Music, MyriadItemTypes.Interstitials, MyriadItemTypes.Commercials
                Select Case categoryNumber
                    Case 1
                        Return System.Windows.Media.Color.FromRgb(0, 0, 160)
                    Case 2
                        Return System.Windows.Media.Color.FromRgb(64, 64, 255)
                    Case 3
                        Return System.Windows.Media.Color.FromRgb(128, 128, 255)
                    Case 4
                        Return System.Windows.Media.Color.FromRgb(192, 192, 255)
                    Case 5
                        Return System.Windows.Media.Color.FromRgb(160, 00, 00)
                    Case 6
                        Return System.Windows.Media.Color.FromRgb(255, 64, 64)
                    Case 7
                        Return System.Windows.Media.Color.FromRgb(255, 128, 128)
                    Case 8
                        Return System.Windows.Media.Color.FromRgb(255, 192, 192)
                    Case 9
                        Return System.Windows.Media.Color.FromRgb(00, 160, 00)
                    Case 10
                        Return System.Windows.Media.Color.FromRgb(64, 255, 64)
                    Case 11
                        Return System.Windows.Media.Color.FromRgb(128, 255, 128)
                    Case 12
                        Return System.Windows.Media.Color.FromRgb(192, 255, 192)
                    Case 13
                        Return System.Windows.Media.Color.FromRgb(160, 0, 160)
                    Case 14
                        Return System.Windows.Media.Color.FromRgb(255, 64, 255)
                    Case 15
                        Return System.Windows.Media.Color.FromRgb(255, 128, 255)
                    Case 16
                        Return System.Windows.Media.Color.FromRgb(255, 192, 255)
                    Case 17
                        Return System.Windows.Media.Color.FromRgb(160, 64, 0)
                    Case 18
                        Return System.Windows.Media.Color.FromRgb(255, 128, 0)
                    Case 19
                        Return System.Windows.Media.Color.FromRgb(255, 160, 64)
                    Case 20
                        Return System.Windows.Media.Color.FromRgb(255, 192, 128)
                    Case 21
                        Return System.Windows.Media.Color.FromRgb(0, 160, 160)
                    Case 22
                        Return System.Windows.Media.Color.FromRgb(64, 255, 255)
                    Case 23
                        Return System.Windows.Media.Color.FromRgb(128, 255, 255)
                    Case 24
                        Return System.Windows.Media.Color.FromRgb(192, 255, 255)
                    Case 25 ' greyscale
                        ' ConvertFromString returns Object, which is converted to Color implicitly
                        ' on return; the strings are fully opaque ARGB hex, stepping from dark
                        ' grey at 25 to white at 32.
                        Return ColorConverter.ConvertFromString("#FF202020")
                    Case 26
                        Return ColorConverter.ConvertFromString("#FF404040")
                    Case 27
                        Return ColorConverter.ConvertFromString("#FF606060")
                    Case 28
                        Return ColorConverter.ConvertFromString("#FF808080")
                    Case 29
                        Return ColorConverter.ConvertFromString("#FFA0A0A0")
                    Case 30
                        Return ColorConverter.ConvertFromString("#FFC0C0C0")
                    Case 31
                        Return ColorConverter.ConvertFromString("#FFE0E0E0")
                    Case 32
                        Return ColorConverter.ConvertFromString("#FFFFFFFF")
                    Case 33 To 64
                        ' The recursion is only one level deep: subtracting 32 from 33 to 64
                        ' always lands in 1 to 32, which the cases above handle directly. E.g. 37
                        ' maps to 5, (160,0,0), which halves to (80,0,0).
                        Dim origColour = GetCategoryDefaultColours(itemType, categoryNumber - 32)
                        ' The / operator yields a Double that is rounded back to a byte on its way
                        ' into FromRgb, with halves going to the even value: 38 maps to 6,
                        ' (255,64,64), and 255/2 = 127.5 becomes 128, giving (128,32,32).
                        Return System.Windows.Media.Color.FromRgb(origColour.R / 2, origColour.G / 2, origColour.B / 2)
                End Select
        End Select
        ' Fallback for item types not listed above and for numbers outside 1 to 64.
        Return MediaItem.DefaultBackColor
    End Function

    ''' <summary>
    ''' Saves one attribute on a connection of its own; to write many, pass a shared connection to
    ''' WriteStationAttributeByCn instead, as CreateDefaultStationAttributes does.
    ''' </summary>
    Public Function WriteStationAttribute(ByVal attribute As StationAttribute, ByVal silentMode As Boolean) As Boolean
        EnterMethod()
        ' Nothing is rejected here because WriteStationAttributeByCn calls ToString on the
        ' attribute and reads its fields outside any Try, and would throw.
        If attribute Is Nothing Then
            ExitMethod("no attribute supplied")
            Return False
        End If
        Try
            Using cn = GetNewDbConnection(False)
                Dim res = WriteStationAttributeByCn(cn, attribute, silentMode)
                ExitMethod("result: " & res.ToString)
                Return res
            End Using
        Catch ex As Exception
            ReportError($"getting a database connection to write the station attribute {attribute.ToString}", ex, silentMode)
            ExitMethod("failed")
            ' Nothing becomes False in a Boolean function, so callers get the same result as for a
            ' failed write.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Upserts one attribute row identified by StationId, ItemType, AttributeType and
    ''' AttributeNumber. The caller supplies and owns the connection; it is not disposed here. Zero
    ''' rows written or a failed execute is reported and returns False, but exceptions thrown while
    ''' the parameters are built are not caught here and reach the caller.
    ''' </summary>
    Public Function WriteStationAttributeByCn(ByVal cn As SqlConnection, ByVal attribute As StationAttribute, ByVal silentMode As Boolean) As Boolean
        With attribute
            ' The SQL is an XML literal so it can span lines, and sql.Value yields its text; a '<'
            ' or '&' added to it would need XML escaping. The UPDATE sets the four key columns to
            ' the values it already matched on, so for an existing row only Description, Aliases
            ' and BackColor actually change.
            Dim sql As XElement = <sql>
IF NOT EXISTS(SELECT TOP 1 1 FROM [StationAttributes] 
WHERE StationId=@StationId AND ItemType=@ItemType 
		AND AttributeType=@AttributeType AND AttributeNumber=@AttributeNumber)
BEGIN 
    INSERT INTO [StationAttributes] (StationId,ItemType,AttributeType,AttributeNumber,Description,Aliases,BackColor)
    VALUES (@StationId,@ItemType,@AttributeType,@AttributeNumber,@Description,@Aliases,@BackColor)
END
ELSE
BEGIN
    UPDATE [StationAttributes]
        SET [StationId] = @StationId
            ,[ItemType] = @ItemType
            ,[AttributeType] = @AttributeType
            ,[AttributeNumber] = @AttributeNumber
            ,[Description] = @Description
            ,[Aliases]=@Aliases
            ,[BackColor] = @BackColor
        WHERE StationId=@StationId AND ItemType=@ItemType 
            AND AttributeType=@AttributeType AND AttributeNumber=@AttributeNumber
END
</sql>
            Append($"Trying to update StationAttribute '{attribute.ToString}'", DebugMode.Normal, DebugIndent.None)
            Using cmd As New SqlCommand(sql.Value, cn)
                cmd.Parameters.Add("@StationId", SqlDbType.Int).Value = .StationId
                cmd.Parameters.Add("@ItemType", SqlDbType.Int).Value = .ItemType
                cmd.Parameters.Add("@AttributeType", SqlDbType.Int).Value = .AttributeType
                cmd.Parameters.Add("@AttributeNumber", SqlDbType.Int).Value = .AttributeNumber
                cmd.Parameters.Add("@Description", SqlDbType.NVarChar).Value = .Description
                cmd.Parameters.Add("@Aliases", SqlDbType.NVarChar).Value = .AliasesAsString
                ' A missing BackColor is stored as NULL; otherwise the string form of the WPF
                ' Color, an '#AARRGGBB' hex string, is stored, the same format ColorConverter
                ' parses.
                cmd.Parameters.Add("@BackColor", SqlDbType.NVarChar).Value = If(.BackColor.HasValue, .BackColor.ToString, DBNull.Value)
                Try
                    ' The INSERT or the UPDATE reports the rows it touched, so zero means no row
                    ' was written; that case is reported without an exception object.
                    If ExecuteNonQueryRetry(cmd, 5, 10) = 0 Then
                        Append("failed to update/insert station attribute somehow", DebugMode.Normal, DebugIndent.None)
                        ReportError($"adding the new station attribute {attribute.ToString} to the database", Nothing, silentMode)
                        Return False
                    End If
                    Return True
                Catch ex As Exception
                    ReportError($"adding the new station attribute {attribute.ToString} to the database", ex, silentMode)
                    Return False
                End Try
            End Using
        End With
    End Function
    ''' <summary>
    ''' Counts MediaAttributes rows for one station with the given attribute type and number whose
    ''' joined Media row has the given item type. The item type filter applies to Media.ItemType,
    ''' not to the attribute row.
    ''' </summary>
    Public Function ReadItemCountUsingStationAttribute(ByVal stationId As Integer, ByVal itemType As MediaItemTypes, ByVal attributeType As AttributeTypeInfo.AttributesTypeEnum, ByVal attributeNumber As Integer, ByVal silentMode As Boolean) As Integer
        ' The nested Try blocks let ReportError name the stage that failed: opening the connection
        ' (outer), building the command (middle) or running the query (inner).
        Try
            Using cn = GetNewDbConnection(False)
                Try
                    ' The query text is made only of fixed fragments; every value goes in as a
                    ' parameter, none is concatenated into the text.
                    Dim sql As New System.Text.StringBuilder("SELECT count(MediaAttributes.MediaId) FROM [MediaAttributes] INNER JOIN Media ON MediaAttributes.MediaId=Media.MediaId")
                    sql.Append(" WHERE MediaAttributes.StationId=@StationId")
                    sql.Append(" AND Media.ItemType=@itemType")
                    sql.Append(" AND MediaAttributes.AttributeType=@attributeType")
                    sql.Append(" AND MediaAttributes.AttributeNumber=@attributeNumber")
                    Using cmd As New SqlCommand(sql.ToString, cn)
                        cmd.Parameters.AddWithValue("@stationid", stationId)
                        cmd.Parameters.AddWithValue("@itemType", itemType)
                        cmd.Parameters.AddWithValue("@attributeType", attributeType)
                        cmd.Parameters.AddWithValue("@attributeNumber", attributeNumber)
                        Try
                            ' COUNT returns a single non-null integer, so a station attribute that
                            ' no item uses gives 0, not Nothing; CInt only converts that value.
                            Return CInt(ExecuteScalarRetry(cmd, 5, 250))
                        Catch ex As Exception
                            ReportError("reading the number of Media Items using a Station Attribute from the database", ex, silentMode)
                        End Try
                    End Using
                    ' Returns -1 when the query fails. Failures while building the command or
                    ' opening the connection also return -1, never the 0 of a category that no
                    ' item uses.
                    Return -1
                Catch ex As Exception
                    ReportError("creating a SQL Command to read the number of Media Items using a Station Attribute from the database", ex, silentMode)
                    Return -1
                End Try
            End Using
        Catch ex As Exception
            ReportError("opening a connection to the database to read the number of Media Items using a Station Attribute", ex, silentMode)
            Return -1
        End Try
    End Function
#End Region

End Class
