Imports System.ComponentModel
Imports System.IO
Imports GaldeLio.Multimedia5
Imports Newtonsoft.Json
Imports GaldeLio.Common5

Partial Public Class MediaItem
   Implements INotifyPropertyChanged

#Region "File and metadata reading"


   ''' <summary>
   ''' The result rises from Failed as sources supply data. Any value not above BasicOnly, including
   ''' Failed left by the video branch or by readMetadata being False, is returned as BasicOnly.
   ''' Only an early exit returns Failed. silentMode is passed to the picture error report only.
   ''' </summary>
   Public Function ReadFromFile(filename As String, readMetadata As Boolean, silentMode As Boolean) As ReadFromFileResultEnum

#Region "SCOT id and rotator stuff"

      ' A length of zero or less stops the read before any field of the item is touched.
      Dim checkLength As Int64 = GetFileLength(filename)

      If checkLength <= 0 Then
         ' file doesn't exist or is a zero-byte file
         Return ReadFromFileResultEnum.Failed
      End If

      ' All timings are zeroed before the read, so a later early return leaves no timing values
      ' from an earlier read. The extro collapses to a point at TotalLength, which is zero at this
      ' step.
      Me.TotalLength = TimeSpan.Zero
      Me.MediaLength.SetStartAndEnd(TimeSpan.Zero, TimeSpan.Zero)
      Me.Extro.SetStartAndEnd(Me.TotalLength, Me.TotalLength)
      Me.ReferenceLength = TimeSpan.Zero

      Dim readResult As ReadFromFileResultEnum = ReadFromFileResultEnum.Failed
      ' The branch is chosen from the file extension alone, not from the file content.
      Dim mediaType As multimedia5.MultimediaApi.MediaTypeEnum = multimedia5.MultimediaApi.GetMediaTypeFromFileExtension(filename)


#End Region

      Select Case mediaType


         Case multimedia5.MultimediaApi.MediaTypeEnum.None
            Return ReadFromFileResultEnum.Failed


         Case multimedia5.MultimediaApi.MediaTypeEnum.Audio

#Region "Read the file length"

            ' The format type is also taken from the extension. It decides whether RIFF chunks are
            ' parsed and whether the proprietary reader runs.
            Dim readAudioFormatType As AudioFormat.FormatTypeEnum = AudioFormat.GetAudioFormatTypeFromFileExtension(filename)
            If readAudioFormatType = AudioFormat.FormatTypeEnum.None Then
               Return ReadFromFileResultEnum.Failed
            End If

            ' This stays Nothing unless a WAV file loads as RIFF. The chunk block near the end of
            ' the method tests it again before filling fields from SCOT, CART or BEXT chunks.
            Dim readAudioScotChunk As RiffReader = Nothing ' assumes is not a SCOT file
            Dim ss32Rotator As Boolean = False

            If readAudioFormatType = AudioFormat.FormatTypeEnum.Wav Then
               readAudioScotChunk = New RiffReader
               With readAudioScotChunk
                  If Not .LoadFromFile(filename) Then
                     ' not really a wave file
                     readAudioScotChunk = Nothing
                  Else
                     If .HasScotChunk Then
                        Dim readScotChunk As ScotRIFFChunk = .ScotChunk

                        ' Every WAV file with a SCOT chunk gets an external reference, rotator or
                        ' not.
                        Me.ExternalReference = GetSS32ReferenceFromFilename(filename)

                        ' The first character of attrib counts as a rotator flag when bit &H10 or
                        ' bit &H1 is set. Rotators keep zero timings, are flagged as invalid audio
                        ' and skip the length read further down.
                        If (Asc(readScotChunk.attrib) And &H10L) <> 0 OrElse (Asc(readScotChunk.attrib) And &H1L) <> 0 Then
                           ' use for: ss32 rotator(s)
                           ss32Rotator = True
                           Me.TotalLength = TimeSpan.Zero
                           Me.MediaLength = New MediaTiming(TimeSpan.Zero, TimeSpan.Zero)
                           Me.Extro.SetStartAndEnd(TimeSpan.Zero, TimeSpan.Zero)
                           Me.ItemDescription = "** SS32 Rotator **"
                           Me.ContentType = ContentTypesEnum.MediaListRotate
                           Me.AudioDataIsKnownInvalid = True
                           Try
                              ' The whole file is read into memory, and the entry list is parsed
                              ' from the bytes after the "data" tag. Any exception in this parsing
                              ' is swallowed, so a rotator with a bad list keeps its rotator
                              ' settings and just gets fewer related items.
                              Dim waveBytes As Byte() = IO.File.ReadAllBytes(filename)
                              If waveBytes.Length > 512 Then
                                 ' Only the first match is used. A value of 0 means no match and
                                 ' ends the parse.
                                 Dim idx As Integer = RadioHostFileReader.PatternAt(waveBytes, System.Text.Encoding.ASCII.GetBytes("data")).FirstOrDefault
                                 If idx <> 0 Then
                                    If (waveBytes.Length - idx) >= 32 Then
                                       ' The 8 bytes skip the "data" tag and its four-byte size.
                                       ' Another 12 bytes are then skipped, so the entry count
                                       ' starts 20 bytes after the tag.
                                       idx += 8
                                       idx += 12
                                       ' The count is read as a 32-bit integer in machine byte
                                       ' order. It caps how many entries are taken.
                                       Dim lenText As Integer = BitConverter.ToInt32(waveBytes, idx)
                                       idx += 4
                                       ' Every byte after the count is decoded as ASCII into one
                                       ' string, which holds the fixed-width entries.
                                       Dim getEntries As String = System.Text.Encoding.ASCII.GetString(waveBytes.Skip(idx).ToArray)
                                       If Not String.IsNullOrWhiteSpace(getEntries) Then
                                          ' Entries sit 13 characters apart, and the first 12 of
                                          ' each are taken. For example, a count of 3 reads
                                          ' offsets 0, 13 and 26. The loop stops at the count or
                                          ' when an entry would start at or after the last
                                          ' character.
                                          For e As Integer = 0 To getEntries.Length \ 13
                                             If e * 13 >= getEntries.Length - 1 OrElse e >= lenText Then Exit For
                                             Dim getEntry As String = getEntries.Substring(e * 13, 12)
                                             If Not String.IsNullOrWhiteSpace(getEntry) Then
                                                ' An entry whose first character is NUL is skipped.
                                                ' Otherwise it is cut at its first NUL, so "ABC"
                                                ' followed by nine NULs becomes "ABC".
                                                If getEntry(0) <> vbNullChar Then
                                                   ' check for null termination
                                                   Dim chr0 As Integer = getEntry.IndexOf(vbNullChar, StringComparison.Ordinal)
                                                   If chr0 > 0 Then
                                                      getEntry = getEntry.Substring(0, chr0)
                                                   End If
                                                   If getEntry > "" Then
                                                      ' Each entry becomes a child MediaItem that holds
                                                      ' only the entry text as its external reference.
                                                      Dim rmi As MediaItem = New MediaItem With {.ExternalReference = getEntry}
                                                      Me.RelatedMediaItems.Add(rmi)
                                                   End If
                                                End If
                                             End If
                                          Next
                                       End If
                                    End If
                                 End If
                              End If
                           Catch ex As Exception

                           End Try
                        End If
                        readScotChunk = Nothing
                     Else
                        ' it's still a Wave file, but not a SCOT one
                     End If
                  End If
               End With
            End If

            If Not ss32Rotator Then
               ' A negative length signals that the file could not be read as audio.
               Dim readLength As TimeSpan = multimedia5.Multimedia5Shared.ReadAudioFileLength(filename)
               If readLength < TimeSpan.Zero Then
                  ' error! not proper audio
                  Return ReadFromFileResultEnum.Failed
               Else
                  ' we're OK
                  ' get audio format if it won't break the app, or cause any other unforseen problems
                  If readAudioFormatType <> AudioFormat.FormatTypeEnum.MidiDigiTrax AndAlso StringWillConvertToASCII(filename) Then
                     Me.AudioFormat = AudioFormat.ReadFromAudioFile(filename)
                  End If
                  Me.TotalLength = readLength
                  ' The media runs over the whole file, and the extro collapses to its end. A 3:00
                  ' file gives media 0:00 to 3:00 and extro 3:00 to 3:00.
                  Me.MediaLength = New MediaTiming(TimeSpan.Zero, readLength)
                  Me.Extro.SetStartAndEnd(readLength, readLength)
                  Me.ContentType = ContentTypesEnum.AudioFile
               End If
            End If

#End Region

#Region "File fields"

            ' location
            Me.MediaLocation = filename

            ' file information
            Me.ContentExists = MediaItem.ContentExistsEnum.Yes
            ' The content is marked as existing at MediaLocation but not as local content.
            Me.LocalContentExists = MediaItem.ContentExistsEnum.No

#End Region

#Region "Metadata"

            ' With readMetadata False, none of the blocks below run. readResult stays Failed, and
            ' BasicOnly is returned.
            If readMetadata Then

               ' Rotators skip the TagLib and APE reads, but WAV rotators still reach the
               ' proprietary reader and the chunk parsing below.
               If Not ss32Rotator Then
                  Try

                     ' TagLib throws on formats it cannot handle. That exception is caught at the
                     ' end of this Try and reported with silent mode forced on.
                     Dim audioMetadata As TagLib.File = TagLib.File.Create(filename)

                     If Not audioMetadata Is Nothing Then

                        With audioMetadata.Tag

                           ' ID3/general stuff
                           Me.ItemTitle = ModGeneral.SanitiseString(.Title & "")
                           ' Performers are added as they are. Album artists are used only when no
                           ' performers were found and the first album artist is not empty.
                           For Each artist As String In .Performers
                              Me.Artists.Add(New ArtistInfo(0, artist & ""))
                           Next
                           If Me.Artists.Count = 0 And .FirstAlbumArtist > "" Then
                              For Each artist As String In .AlbumArtists
                                 Me.Artists.Add(New ArtistInfo(0, ModGeneral.SanitiseString(artist & "")))
                              Next
                           End If
                           Me.AlbumTitle = ModGeneral.SanitiseString(.Album & "")
                           Me.Copyright.Composer = ModGeneral.SanitiseString(.JoinedComposers & "")
                           Me.Copyright.License = ModGeneral.SanitiseString(.Copyright & "")
                           Me.Copyright.Publisher = ModGeneral.SanitiseString(.Publisher & "")
                           Me.Copyright.ISRC = ModGeneral.SanitiseString(.ISRC & "")
                           If .Comment > "" Then
                              Me.Notes.Add(New MediaNote(ModGeneral.SanitiseString(.Comment), NoteType.NotesTypeEnum.Presenter))
                           End If
                           If .Subtitle > "" Then
                              Me.ItemDescription = ModGeneral.SanitiseString(.Subtitle)
                           End If
                           Dim _BeatsPerMinute As UInt32 = .BeatsPerMinute

                           Me.IngestCategoryName = .FirstGenre
                           If .Year > 0 Then
                              Me.FirstReleaseYear = .Year
                           End If

                           ' Each embedded picture is written to a new temporary file, whose path
                           ' is kept in TemporaryImageFiles. The extension comes from the MIME
                           ' type and stays empty when no pattern matches. A failure on one
                           ' picture is reported and the loop goes on to the next.
                           If .Pictures.Length > 0 Then
                              For Each embeddedImage As TagLib.IPicture In .Pictures
                                 Try
                                    Using memStream As New IO.MemoryStream(embeddedImage.Data.Data)
                                       Dim ext As String = ""
                                       If embeddedImage.MimeType Like "image/*jpeg*" Then
                                          ext = "jpg"
                                       ElseIf embeddedImage.MimeType Like "image/*bmp*" Then
                                          ext = "bmp"
                                       ElseIf embeddedImage.MimeType Like "image/gif" Then
                                          ext = "gif"
                                       ElseIf embeddedImage.MimeType Like "image/png" Then
                                          ext = "png"
                                       End If
                                       Dim tempFilename As String = GetTempFilename(ext)
                                       Using imageFileStream As IO.FileStream = File.Create(tempFilename)
                                          memStream.CopyTo(imageFileStream)
                                       End Using

                                       Me.TemporaryImageFiles.Add(tempFilename)
                                    End Using
                                 Catch ex As Exception
                                    ___BRDebug.ReportError($"reading a picture embedded in the file '{filename}'", ex, silentMode)
                                 End Try
                              Next
                           End If

                           ' A title or any artist name from the tags raises the result to
                           ' BasicOnly.
                           If Me._ItemTitle > "" Or Me.ArtistNames > "" Then
                              readResult = ReadFromFileResultEnum.BasicOnly
                           End If

                        End With

                        Try
                           ' segue data
                           Dim tagS As TagLib.Ape.Tag = audioMetadata.GetTag(TagLib.TagTypes.Ape, False)
                           If Not tagS Is Nothing Then
                              ' read segue data
                              Dim getTag As TagLib.Ape.Item = tagS.GetItem("SegueDb")
                              If Not String.IsNullOrWhiteSpace(getTag?.ToString) Then
                                 If Val(getTag.ToString) > 0 Then
                                    ' there's some data here
                                    getTag = tagS.GetItem("Cue")
                                    If Not getTag Is Nothing Then
                                       Try
                                          ' Values are milliseconds, so "1500" moves the media
                                          ' start to 1.5 s. Non-numeric text makes CInt throw, and
                                          ' that item is ignored.
                                          Dim _Cue As TimeSpan = TimeSpan.FromMilliseconds(CInt(getTag.ToString))
                                          If _Cue > TimeSpan.Zero Then
                                             Me.MediaLength.Start = _Cue
                                          End If
                                       Catch ex As Exception

                                       End Try
                                    End If
                                    getTag = tagS.GetItem("Segue")
                                    If Not getTag Is Nothing Then
                                       Try
                                          Dim _Segue As TimeSpan = TimeSpan.FromMilliseconds(CInt(getTag.ToString))
                                          If _Segue > TimeSpan.Zero Then
                                             ' The segue value is an absolute position for the
                                             ' extro start, not an offset from the end.
                                             Me.Extro.Start = _Segue
                                          End If
                                       Catch ex As Exception

                                       End Try
                                    End If
                                 End If
                              End If
                              getTag = tagS.GetItem("Intro")
                              If Not getTag Is Nothing Then
                                 Try
                                    Dim _Intro As TimeSpan = TimeSpan.FromMilliseconds(CInt(getTag.ToString))
                                    If _Intro > TimeSpan.Zero Then
                                       ' Intro is measured from the cue point. A cue of 1.5 s and
                                       ' an Intro of 12000 put the intro end at 13.5 s.
                                       Me.Intro.End = Me.MediaLength.Start + _Intro
                                    End If
                                 Catch ex As Exception

                                 End Try
                              End If
                              Dim getHookStart As TagLib.Ape.Item = tagS.GetItem("HookStart")
                              Dim getHookLength As TagLib.Ape.Item = tagS.GetItem("HookLen")
                              ' Both hook items must exist. A HookStart of 60000 and HookLen of
                              ' 15000 give a hook from 60 s to 75 s. A zero length leaves the hook
                              ' unchanged.
                              If Not getHookStart Is Nothing And Not getHookLength Is Nothing Then
                                 Try
                                    Dim hookStart As TimeSpan = TimeSpan.FromMilliseconds(CInt(getHookStart.ToString))
                                    Dim hookLength As TimeSpan = TimeSpan.FromMilliseconds(CInt(getHookLength.ToString))
                                    If hookStart >= TimeSpan.Zero AndAlso hookLength > TimeSpan.Zero Then
                                       Me.Hook.Start = hookStart
                                       Me.Hook.End = hookStart.Add(hookLength)
                                    End If
                                 Catch ex As Exception

                                 End Try
                              End If
                              Dim _ISRC As TagLib.Ape.Item = tagS.GetItem("EAN/UPC")
                              If Not _ISRC Is Nothing Then
                                 Try
                                    If _ISRC.ToString > "" Then
                                       ' The EAN/UPC item is stored as the recording number, and
                                       ' only when it is not empty.
                                       Me.Copyright.RecordingNumber = _ISRC.ToString
                                    End If
                                 Catch ex As Exception

                                 End Try
                              End If
                              ' Each field keeps a value already taken from ID3. An empty field
                              ' becomes the APE value, or stays empty.
                              Me.Copyright.ISRC = GetApeTag(tagS, "ISRC", Me.Copyright.ISRC)
                              Me.Copyright.RecordLabel = GetApeTag(tagS, "Label", Me.Copyright.RecordLabel)
                              Me.Copyright.Lyricist = GetApeTag(tagS, "Writer", Me.Copyright.Lyricist)
                              Me.Copyright.Composer = GetApeTag(tagS, "Composer", Me.Copyright.Composer)
                              Me.Copyright.Publisher = GetApeTag(tagS, "Publisher", Me.Copyright.Publisher)
                           End If
                        Catch ex As Exception

                        End Try

                     End If

                  Catch ex As Exception
                     ___BRDebug.ReportError($"tagLib checking for any tag information in the file '{filename}'", ex, True)
                  End Try

               End If

#Region "Read proprietary audio metadata"

               ' read Myriad and Pyramyd data if it exists - trust media files
               If readAudioFormatType = AudioFormat.FormatTypeEnum.Wav OrElse readAudioFormatType = AudioFormat.FormatTypeEnum.Mp2 Then
                  ' The reader runs after the tag reads, so its timings override cue, segue, intro
                  ' and hook values set above. Every exception in this block is swallowed.
                  Dim getMediaFileData As New RadioHostFileReader
                  Try
                     If getMediaFileData.ReadFromFile(filename) Then
                        Dim w As RadioHostFileReader.InfoClass = getMediaFileData.Info
                        Dim endTime As TimeSpan = Me.MediaLength.End
                        ' The reader's end time becomes the base for the extro only when
                        ' IsTimeNear, with 0.5, finds it not near TotalLength. Otherwise the media
                        ' end is the base.
                        If Not IsTimeNear(w.End, Me.TotalLength, 0.5) Then endTime = w.End
                        If w.ExtroOffset < TimeSpan.Zero Then
                           ___BRDebug.Append($"overriding EXTRO by {w.ExtroOffset}", DebugMode.Maximum, DebugIndent.None)
                           ' A negative offset counts back from the end time. An end of 3:00 and
                           ' an offset of -0:10 put the extro start at 2:50. A result of zero or
                           ' less is ignored.
                           Dim newExtro As TimeSpan = endTime + w.ExtroOffset
                           If newExtro > TimeSpan.Zero Then
                              Me.Extro.Start = newExtro
                           End If
                        End If
                        If Not w.CuePoints Is Nothing Then
                           ' override by Cue Points

                           Dim ctpIntroStart As RadioHostFileReader.CuePoint = w.CuePoints.Where(Function(i) i.Type = RadioHostFileReader.CuePoint.CuePointTypeEnum.TalkTimeStart).FirstOrDefault
                           ' A positive TalkTimeStart collapses the intro to that point. A
                           ' positive TalkTimeEnd then sets its end.
                           If ctpIntroStart.CueTime > TimeSpan.Zero Then
                              Dim txt As String = $"overriding introStart to {ctpIntroStart.CueTime}"
                              ___BRDebug.Append(txt, DebugMode.Maximum, DebugIndent.None)
                              Me.Intro.SetStartAndEnd(ctpIntroStart.CueTime, ctpIntroStart.CueTime)
                              ' find the corresponding End bitpoint
                              Dim ctpIntroEnd As RadioHostFileReader.CuePoint = w.CuePoints.Where(Function(i) i.Type = RadioHostFileReader.CuePoint.CuePointTypeEnum.TalkTimeEnd).FirstOrDefault
                              If ctpIntroEnd.CueTime > TimeSpan.Zero Then
                                 txt = $"overriding introEnd to {ctpIntroEnd.CueTime}"
                                 ___BRDebug.Append(txt, DebugMode.Maximum, DebugIndent.None)
                                 Me.Intro.End = ctpIntroEnd.CueTime
                              End If
                           End If
                           ' When no intro end has been set by now, the first plain TalkTime cue
                           ' point is used as a single end point.
                           If Me.Intro.End = TimeSpan.Zero Then
                              ' we have a 1 + 6 + 1 Myriad Format 1 (discrete end point)
                              Dim ctpIntroEnd As RadioHostFileReader.CuePoint = w.CuePoints.Where(Function(i) i.Type = RadioHostFileReader.CuePoint.CuePointTypeEnum.TalkTime).FirstOrDefault
                              If ctpIntroEnd.CueTime > TimeSpan.Zero Then
                                 Dim txt As String = $"overriding intro (End only) to {ctpIntroEnd.CueTime}"
                                 ___BRDebug.Append(txt, DebugMode.Maximum, DebugIndent.None)
                                 Me.Intro.End = ctpIntroEnd.CueTime
                              End If
                           End If
                           ' Refrain points set the hook in the same way. Only positive cue times
                           ' override.
                           Dim ctpRefStart As RadioHostFileReader.CuePoint = w.CuePoints.Where(Function(i) i.Type = RadioHostFileReader.CuePoint.CuePointTypeEnum.RefrainStart).FirstOrDefault
                           If ctpRefStart.CueTime > TimeSpan.Zero Then
                              Dim txt As String = $"overriding hookStart to {ctpRefStart.CueTime}"
                              ___BRDebug.Append(txt, DebugMode.Maximum, DebugIndent.None)
                              Me.Hook.SetStartAndEnd(ctpRefStart.CueTime, ctpRefStart.CueTime)
                              ' find the end point
                              Dim ctpRefEnd As RadioHostFileReader.CuePoint = w.CuePoints.Where(Function(i) i.Type = RadioHostFileReader.CuePoint.CuePointTypeEnum.RefrainEnd).FirstOrDefault
                              If ctpRefEnd.CueTime > TimeSpan.Zero Then
                                 txt = $"overriding hookEnd to {ctpRefEnd.CueTime}"
                                 ___BRDebug.Append(txt, DebugMode.Maximum, DebugIndent.None)
                                 Me.Hook.End = ctpRefEnd.CueTime
                              End If
                           End If
                        End If
                        ' Timings are checked here, after the reader's overrides and before the
                        ' filename parse.
                        CheckTimings()
                        w = Nothing
                        ' reading titles/artists from filename etc
                        Me.ItemTitle = ""
                        Me.Artists.Clear()
                        Dim filenameB As String = System.IO.Path.GetFileNameWithoutExtension(filename)
                        ' A spaced " - " separator is tried first, then " # ". "Band - Song" gives
                        ' artist "Band" and title "Song". A match at position 0 falls through to
                        ' the split below.
                        Dim filenameBS As Integer = filenameB.IndexOf(" - ")
                        If filenameBS < 0 Then filenameBS = filenameB.IndexOf(" # ")
                        If filenameBS > 0 Then
                           Me.AddArtist(0, filenameB.Substring(0, filenameBS))
                           Try
                              Me.ItemTitle = filenameB.Substring(filenameBS + 3)
                           Catch ex As Exception
                              Me.ItemTitle = filenameB
                           End Try
                        Else
                           ' Without a spaced separator the name is split on "-", or on "#" if
                           ' that gives one piece. "Band-Song-Edit" gives artist "Band" and title
                           ' "Song". A single piece becomes the title only.
                           Dim fnBits As String() = System.IO.Path.GetFileNameWithoutExtension(filename).Split("-"c)
                           If fnBits.Count <= 1 Then fnBits = System.IO.Path.GetFileNameWithoutExtension(filename).Split("#"c)
                           Select Case fnBits.Count
                              Case = 0
                              Case = 1
                                 ' name without prefix - assume is title
                                 Me.ItemTitle = fnBits(0).Trim
                              Case > 1
                                 ' prefix - artist - title
                                 Me.AddArtist(0, fnBits(0).Trim)
                                 Me.ItemTitle = fnBits(1).Trim
                           End Select
                        End If
                     End If
                  Catch ex As Exception

                  End Try
               End If

#End Region

               Select Case readAudioFormatType
                  Case AudioFormat.FormatTypeEnum.Wav
#Region "Wave file fields"

                     If Not readAudioScotChunk Is Nothing Then
                        With readAudioScotChunk

                           ' The chunk order matters. SCOT fills only while the result ranks below
                           ' SimpleTags, CART below ExtendedTags, and BEXT below SimpleTags, so
                           ' each chunk can act only when the sources before it left the result
                           ' below that level.
                           If readResult < MediaItem.ReadFromFileResultEnum.SimpleTags AndAlso .HasScotChunk Then
                              Dim metadataFromFileResult As ReadFromFileResultEnum = Me.FillFromScotChunk(.ScotChunk)
                              If metadataFromFileResult <> ReadFromFileResultEnum.Failed Then
                                 readResult = metadataFromFileResult
                                 ' The marker records that the metadata came from the SCOT chunk.
                                 Me.TemporaryReference = "SCOTCHUNK"
                              End If
                           End If

                           If readResult < MediaItem.ReadFromFileResultEnum.ExtendedTags AndAlso .HasCartChunk Then
                              Dim metadataFromFileResult As ReadFromFileResultEnum = Me.FillFromCartChunk(.CartChunk, .CartChunkTagText)
                              If metadataFromFileResult <> ReadFromFileResultEnum.Failed Then
                                 readResult = metadataFromFileResult
                              End If
                           End If

                           ' BEXT is tried only while the result is still below SimpleTags, and it
                           ' sets SimpleMetadata when its fill succeeds.
                           If readResult < MediaItem.ReadFromFileResultEnum.SimpleTags AndAlso .HasBextChunk AndAlso Me.FillFromBextChunk(.BextChunk, .BextChunkCodingHistory) Then
                              readResult = MediaItem.ReadFromFileResultEnum.SimpleMetadata
                           End If

                        End With
                     End If

#End Region
                  ' MidiDigiTrax files get no chunk-based metadata.
                  Case AudioFormat.FormatTypeEnum.MidiDigiTrax

               End Select

            End If

#End Region

         ' The video branch does nothing, so readResult stays Failed and the method returns
         ' BasicOnly.
         Case multimedia5.MultimediaApi.MediaTypeEnum.Video


      End Select

      ' finishing process
      If readResult > MediaItem.ReadFromFileResultEnum.BasicOnly Then

         ' look after loops
         For Each loopTiming As MediaLoopTiming In Me.Loops
            ' look after setting the start time
            If loopTiming.Start > TimeSpan.Zero Then
               ' Loops with a zero start are left alone. For the others, the start is passed to
               ' ToRange with 4 seconds and TotalLength as its bounds. The end is passed with
               ' bounds of start plus 0.1 s and TotalLength, so the end comes after the start.
               Dim setStart As TimeSpan = TimeSpan.FromSeconds(4)
               loopTiming.Start = ModGeneral.ToRange(loopTiming.Start, setStart, Me._TotalLength)
               loopTiming.End = ModGeneral.ToRange(loopTiming.End, loopTiming.Start.Add(TimeSpan.FromSeconds(0.1)), Me._TotalLength)
            End If
         Next

         ' Timings are checked again because the loop limits may have moved.
         CheckTimings()

         Return readResult

      Else
         Return ReadFromFileResultEnum.BasicOnly

      End If

   End Function


   ''' <summary>
   ''' Returns currentValue when it is not empty. Otherwise it returns the item's text for tagKey,
   ''' or "" when the item is missing, empty or cannot be read. With ISRC already "X" from ID3, an
   ''' APE ISRC of "Y" is ignored.
   ''' </summary>
   Private Function GetApeTag(ape_tag As TagLib.Ape.Tag, tagKey As String, currentValue As String) As String
      If currentValue > "" Then
         Return currentValue
      Else
         Try
            Dim getTag As TagLib.Ape.Item = ape_tag.GetItem(tagKey)
            If Not getTag Is Nothing Then
               If getTag.ToString > "" Then
                  Return getTag.ToString
               End If
            End If
         Catch ex As Exception

         End Try
      End If
      Return ""
   End Function

   ''' <summary>
   ''' Builds a reference from the parent folder name and the file name without its first two
   ''' characters. A file "AB1234.wav" in folder "Lib" gives "Lib1234".
   ''' </summary>
   Private Function GetSS32ReferenceFromFilename(filename As String) As String

      ' A null or empty path gives Nothing rather than "".
      If String.IsNullOrEmpty(filename) Then Return Nothing

      Dim filenameNoExt As String = Path.GetFileNameWithoutExtension(filename)

      ' Names shorter than three characters are returned whole, because dropping two characters
      ' would leave almost nothing.
      If filenameNoExt.Length < 3 Then Return filenameNoExt

      Try
         Dim parentFolder As DirectoryInfo = Directory.GetParent(filename)
         ' Nothing is returned when there is no parent folder, its name is empty, or the lookup
         ' throws.
         If parentFolder IsNot Nothing AndAlso parentFolder.Name > "" Then
            Return $"{parentFolder.Name}{filenameNoExt.Substring(2)}"
         End If
      Catch ex As Exception

      End Try

      Return Nothing

   End Function

#End Region

End Class
