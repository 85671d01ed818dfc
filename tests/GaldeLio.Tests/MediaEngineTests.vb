Imports System.Text
Imports GaldeLio.MyriadMediaEngineCore5

' The media engine's MediaItem, players and settings hold WPF types and so cannot load under
' Mono; these tests cover the engine's WPF-free jobs.

Public Class RadioHostFileReaderTests

    ''' <summary>
    ''' A file whose last 1024 bytes hold a RadioHost timing block: END 1200 (60 s), extro 100
    ''' (5 s before the end) and the given cue records after the 128128 marker.
    ''' </summary>
    Private Shared Function WriteRadioHostFile(cueRecords As String, cueCount As Integer) As String
        ' Every byte of the block that the lines below do not overwrite stays 'x'. The offsets are
        ' relative to head, so "HEAD" starts at byte 100, the end value at 108, the extro at 120
        ' and the cue text at 122.
        Dim block(1023) As Byte
        For i As Integer = 0 To block.Length - 1 : block(i) = AscW("x"c) : Next
        Dim head As Integer = 100
        Encoding.ASCII.GetBytes("HEAD").CopyTo(block, head)
        ' The end is written as an unsigned little-endian 16-bit value. The test expects 1200 to
        ' read back as 60 s, which is 20 units per second.
        BitConverter.GetBytes(CUShort(1200)).CopyTo(block, head + 8)
        ' The extro is a signed 16-bit value placed directly before the cue text. At 20 units per
        ' second, 100 is the 5 s that the test expects back as -5 s, measured from the end.
        BitConverter.GetBytes(CShort(100)).CopyTo(block, head + 20)
        ' The cue count is written as three digits, so 2 becomes "002" after the marker. The text
        ' "TCH" follows the last record.
        Encoding.ASCII.GetBytes("128128" & cueCount.ToString("000") & cueRecords & "TCH").CopyTo(block, head + 22)
        Dim file As String = Path.GetTempFileName()
        ' The 4000 zero bytes go in front of the block, so the block is exactly the last 1024
        ' bytes of the file.
        IO.File.WriteAllBytes(file, Enumerable.Repeat(CByte(0), 4000).Concat(block).ToArray)
        Return file
    End Function

    <Fact>
    Public Sub ReadsEndExtroAndCuePoints()
        ' Each cue is 6 filler characters, 4 for its time and 3 for its type: 0021 is 1 s.
        Dim file = WriteRadioHostFile("------0021001------0201002", 2)
        Try
            Dim reader As New RadioHostFileReader
            ' ReadFromFile returns True only when it finds the block. Info then carries the end,
            ' the extro and the cue points.
            Assert.True(reader.ReadFromFile(file))
            Assert.Equal(TimeSpan.FromSeconds(60), reader.Info.End)
            Assert.Equal(TimeSpan.FromSeconds(-5), reader.Info.ExtroOffset)
            Assert.Equal(2, reader.Info.CuePoints.Count)
            ' The first record's type code 001 gives TalkTimeStart and the second's 002 gives
            ' TalkTimeEnd. The second record's time "0201" reads back as 10 s, in line with "0021"
            ' being 1 s.
            Assert.Equal(RadioHostFileReader.CuePoint.CuePointTypeEnum.TalkTimeStart, reader.Info.CuePoints(0).Type)
            Assert.Equal(TimeSpan.FromSeconds(1), reader.Info.CuePoints(0).CueTime)
            Assert.Equal(RadioHostFileReader.CuePoint.CuePointTypeEnum.TalkTimeEnd, reader.Info.CuePoints(1).Type)
            Assert.Equal(TimeSpan.FromSeconds(10), reader.Info.CuePoints(1).CueTime)
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub FileWithoutBlockGivesNoInfo()
        Dim file = Path.GetTempFileName()
        ' The last 1024 bytes of this 2048-byte file are all zero, so there is no block to find.
        ' ReadFromFile returns False and Info stays Nothing rather than being set to an empty
        ' value.
        IO.File.WriteAllBytes(file, New Byte(2047) {})
        Try
            Dim reader As New RadioHostFileReader
            Assert.False(reader.ReadFromFile(file))
            Assert.Null(reader.Info)
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub FileShorterThanTheBlockThrows()
        Dim file = Path.GetTempFileName()
        ' The file is 100 bytes, fewer than the 1024 the reader takes from its end. The read fails
        ' with an IOException, or a type derived from it, instead of returning False.
        IO.File.WriteAllBytes(file, New Byte(99) {})
        Try
            Assert.ThrowsAny(Of IOException)(Sub() Call New RadioHostFileReader().ReadFromFile(file))
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

End Class

Public Class AppLogTests

    <Fact>
    Public Sub AddWritesTimedLineToTodaysFile()
        ' Each run gets a new folder, so the Single call below can find the one day file that this
        ' test creates.
        Dim folder = Path.Combine(Path.GetTempPath(), "applog-" & Guid.NewGuid().ToString("N"))
        Try
            Dim log As New AppLog(False)
            Assert.True(log.SetupLogging(folder, AppLog.FileFlags.UseFilePerDay))
            log.Add(AppLogItemStruct.SourceTypeEnum.MediaPlayer, "2", "played")
            Dim text = IO.File.ReadAllText(Directory.GetFiles(folder).Single)
            ' Setting up logging writes its own "Logfile created" line before any Add. That line
            ' has the Internal source and an empty source-info field.
            Assert.Contains("|Internal||Logfile created", text)
            ' Each line is written as time|source|source info|details, with the source enum
            ' written by name.
            Assert.Matches("\d\d:\d\d:\d\d\|MediaPlayer\|2\|played", text)
        Finally
            If Directory.Exists(folder) Then Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub ReadsOldAndNewStyleLines()
        Dim file = Path.GetTempFileName()
        ' The first line has a leading time and a bar inside its details. The empty line between
        ' the two is expected to produce no item. The last line has no time field.
        IO.File.WriteAllText(file, "12:34:56|MediaEngine|host|details|with bar" & vbCrLf & vbCrLf & "Ocp|studio|new style" & vbCrLf)
        Try
            Dim items = AppLog.ReadLogItems(file, True)
            Assert.Equal(2, items.Count)
            ' Only the time of day is compared, because the line itself carries no date.
            Assert.Equal(New TimeSpan(12, 34, 56), items(0).ItemDateTime.TimeOfDay)
            Assert.Equal(AppLogItemStruct.SourceTypeEnum.MediaEngine, items(0).SourceType)
            Assert.Equal("host", items(0).SourceInfo)
            ' Everything after the third field stays in Details, bars included, so the split stops
            ' at the fourth part.
            Assert.Equal("details|with bar", items(0).Details)
            ' A line without a leading time is still read, as source|source info|details.
            Assert.Equal(AppLogItemStruct.SourceTypeEnum.Ocp, items(1).SourceType)
            Assert.Equal("studio", items(1).SourceInfo)
            Assert.Equal("new style", items(1).Details)
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub AShortLineDoesNotStopTheRead()
        Dim file = Path.GetTempFileName()
        ' "ab" has none of the bar-separated fields. The read must still carry on past it to the
        ' line after.
        IO.File.WriteAllText(file, "Ocp|studio|first" & vbCrLf & "ab" & vbCrLf & "Ocp|studio|second" & vbCrLf)
        Try
            Dim items = AppLog.ReadLogItems(file, True)
            Assert.NotNull(items)
            ' The count of three shows that the short line becomes an item of its own rather than
            ' being dropped.
            Assert.Equal(3, items.Count)
            Assert.Equal("second", items(2).Details)
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

End Class

Public Class ItemAttributeTests

    <Fact>
    Public Sub AttributeIdTellsEachSlotOfAnItemApart()
        Dim category As AttributeTypeInfo.AttributesTypeEnum = AttributeTypeInfo.AttributesTypeEnum.Category
        ' Each of the last three attributes differs from the first in one of the first three
        ' constructor arguments. The second also differs in its fourth argument. All four ids must
        ' differ.
        Dim slots = {New ItemAttribute(3, category, 1, 12), New ItemAttribute(3, category, 2, 14),
                     New ItemAttribute(3, AttributeTypeInfo.AttributesTypeEnum.Type, 1, 12), New ItemAttribute(4, category, 1, 12)}
        Assert.Equal(4, slots.Select(Function(a) a.AttributeId).Distinct.Count)
        Dim read As New ItemAttribute
        ' The attribute is round-tripped through GetXml and SetXml. It shares the first three
        ' arguments with slots(0) but has other later values, and its id comes back equal to that
        ' of slots(0).
        Assert.True(read.SetXml(New ItemAttribute(3, category, 1, 20, 2).GetXml))
        Assert.Equal(slots(0).AttributeId, read.AttributeId)
    End Sub

    <Fact>
    Public Sub ContentExistsHasTheValuesItsCallersTest()
        ' These lines pin the enum's numbers: No is -1 and the value 10 is named Yes.
        Assert.Equal(-1, CInt(MediaItem.ContentExistsEnum.No))
        Assert.Equal("Yes", CType(10, MediaItem.ContentExistsEnum).ToString)
    End Sub

End Class

Public Class DayHourRestrictionTests

    <Fact>
    Public Sub ReadingBackNoAllowedHoursGivesAnEmptyMask()
        ' A mask of 0 is left out when saved, so nothing sets the hours while reading it back.
        Dim serializer As New Runtime.Serialization.DataContractSerializer(GetType(DayHourRestriction))
        Using stream As New MemoryStream
            ' Only DayOfWeek is set, so the hour mask keeps its default of 0 when the object is
            ' written.
            serializer.WriteObject(stream, New DayHourRestriction With {.DayOfWeek = 2})
            ' The stream is rewound so that ReadObject reads from the start of what WriteObject
            ' wrote.
            stream.Position = 0
            Dim read = CType(serializer.ReadObject(stream), DayHourRestriction)
            Assert.Equal(0, read.GetDayHourRestrictionValue)
        End Using
    End Sub

End Class

Public Class ILikeMusicCsvTests

    <Fact>
    Public Sub ReadsThePublishersColumn()
        ' Read as the media import reads the catalogue file.
        Dim csv = "Album ID,Track No,Song Title,Artist Name,Composer(s),Publisher(s),Label,ISRC,PRS TuneCode,ISWC Number,Album Title,Duration,Product Artist,TrackNoB,Work Title,Track Release Year,Product Release Year" & vbLf &
                  "7,1,Song,Artist,Writer,Music Publishing Ltd,Label,GBAAA0000001,T1,W1,Album,00:03:30,Artist,1,Work,2020,2020" & vbLf
        ' Setting MissingFieldFound to Nothing means a mapped field that has no matching column is
        ' left unset instead of raising an error.
        Using reader As New CsvHelper.CsvReader(New StringReader(csv), New CsvHelper.Configuration.CsvConfiguration(Globalization.CultureInfo.InvariantCulture) With {.MissingFieldFound = Nothing, .Delimiter = ","})
            ' The first Read followed by ReadHeader takes the header row. The next Read moves to
            ' the data row and returns True because that row exists.
            reader.Read()
            reader.ReadHeader()
            Assert.True(reader.Read())
            ' The "Publisher(s)" column must map onto the Publishers property.
            Assert.Equal("Music Publishing Ltd", reader.GetRecord(Of ILikeMusicCSV).Publishers)
        End Using
    End Sub

End Class
