' Populates a MediaItem from the metadata blocks of a broadcast wave file: the cart chunk with its
' tag text, and the bext chunk with its coding history. FillFromCartChunk first copies cart chunk
' fields. It then either hands a complete mediaItem XML element to SetXml, or picks individual tag
' elements, cue timers and media-tag attributes out of the text, and reports how rich the metadata
' was as a ReadFromFileResultEnum. FillFromBextChunk adds a title, a revision and technical notes.
' Most assignments are guarded so that values already on the item take precedence, while notes and
' loops are appended on every call.
Imports System.Runtime.Serialization
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Extensions
Imports GaldeLio.Multimedia5
Imports GaldeLio.MyriadCore5

Partial Public Class MediaItem

#Region "Fields"

#Region "CUT Chunk"

    ''' <summary>
    ''' Serialized with the item. FillFromCartChunk checks it directly, so ORIGINALSOURCE fills
    ''' OriginalMediaLocation only while this is still empty.
    ''' </summary>
    <DataMember()> Private _OriginalMediaLocation As String
    ''' <summary>
    ''' Compared with Nothing, which is the enum's zero value, to decide whether ending text from
    ''' the tags or the UserDef string may be applied.
    ''' </summary>
    <DataMember()> Private _Ending As MediaEndingEnum
    ''' <summary>
    ''' Tested against TimeSpan.Zero, so a zero or negative reference length counts as unset and can
    ''' be replaced by SCHEDULEDLENGTH.
    ''' </summary>
    <DataMember()> Private _ReferenceLength As TimeSpan

#End Region

#End Region

    ''' <summary>
    ''' Fills the item with data extracted from a Cart Chunk, from an audio-file or promotion
    ''' </summary>
    Private Function FillFromCartChunk(ByVal cartChunk As CARTCHUNK, ByVal tagText As String) As ReadFromFileResultEnum

#Region "Cart Chunk"
        ' An empty or whitespace-only version is treated as "no cart chunk present", and nothing
        ' further is read. Only the empty string compares <= "".
        If cartChunk.Version.Trim <= "" Then Return ReadFromFileResultEnum.Failed

        ' Starting level for a readable cart chunk. It is raised to AdvancedMetadata later by the
        ' producer ID, a media tag or a full XML element.
        Dim result As ReadFromFileResultEnum = ReadFromFileResultEnum.SimpleMetadata

        If String.IsNullOrWhiteSpace(ItemTitle) Then
            ItemTitle = Trim(ModGeneral.SanitiseString(cartChunk.Title)) & ""
        End If

        ' Artist is taken from the chunk only when the item has no artists yet, so an existing
        ' list is never extended by this path.
        If Artists.Count = 0 And cartChunk.Artist.Trim > "" Then
            Artists.Add(New ArtistInfo((0), SanitiseString(cartChunk.Artist.Trim)))
        End If

        If CutId = "" Then CutId = Trim(cartChunk.CutID)
        ' Unlike the neighbouring lines, this overwrites the archive category unconditionally for
        ' basic media items.
        If ItemType = MediaItemTypes.BasicMediaItem Then Me(ItemDescriptionTypeEnum.ArchiveCategory) = Trim(cartChunk.Category)
        ' Classification is preferred. Category is used only if classification was blank, and the
        ' `& ""` guards against a null field value.
        If String.IsNullOrWhiteSpace(IngestCategoryName) Then IngestCategoryName = (cartChunk.Classification & "").Trim()
        If String.IsNullOrWhiteSpace(IngestCategoryName) Then IngestCategoryName = (cartChunk.Category & "").Trim()


        ' An existing non-empty source directory is kept. A missing key is always added, even when
        ' the URL is blank.
        If CustomFields.Keys.Contains(CustomFieldEnum.OriginalSourceDirectory) Then
            If CustomFields.Item(CustomFieldEnum.OriginalSourceDirectory) = "" Then _CustomFields.Item(CustomFieldEnum.OriginalSourceDirectory) = cartChunk.URL.Trim
        Else
            _CustomFields.Add(New KeyValuePair(Of Integer, String)(CustomFieldEnum.OriginalSourceDirectory, cartChunk.URL.Trim))
        End If
        ' The date is required and the time is optional. For example, a valid date with a start
        ' time of 06:30 gives that date plus 6.5 hours, while an unparsable time leaves midnight
        ' of that date. An unparsable date sets nothing, even if the time is valid.
        If StartDateTime Is Nothing OrElse StartDateTime = DateTime.MinValue Then
            Dim s As DateTime 'Start-date for unscheduled cart
            Dim ts As TimeSpan 'Start-time for unscheduled cart
            If cartChunk.StartDate.Trim > "" Then
                If DateTime.TryParse(cartChunk.StartDate, s) Then
                    If Trim(cartChunk.StartTime) > "" Then
                        If TimeSpan.TryParse(cartChunk.StartTime, ts) Then
                            s = s + ts
                        End If
                    End If
                    StartDateTime = s
                End If
            End If
        End If

        ' Same rule as the start: the end date alone, plus the end time when it parses, and only
        ' while EndDateTime is unset.
        If EndDateTime Is Nothing OrElse EndDateTime = DateTime.MinValue Then
            Dim e As DateTime 'End-date for unscheduled cart
            Dim te As TimeSpan 'End-time for unscheduled cart
            If cartChunk.EndDate.Trim > "" Then
                If DateTime.TryParse(cartChunk.EndDate, e) Then
                    If Trim(cartChunk.EndTime) > "" Then
                        If TimeSpan.TryParse(cartChunk.EndTime, te) Then
                            e = e + te
                        End If
                    End If
                    EndDateTime = e
                End If
            End If
        End If
#End Region

        ' When the tag text holds a full mediaItem element it replaces all tag parsing below,
        ' including the cue timers. A parse failure returns only the cart chunk result,
        ' SimpleMetadata.
        If tagText.Contains("<mediaItem") Then
            Try
                Me.SetXml(XElement.Parse(tagText))
            Catch ex As Exception
                Return result
            End Try
            Return ReadFromFileResultEnum.AdvancedMetadata

        Else
            ' The KILLDATE tag supplies the deletion date only when none is set. Unparsable text
            ' is ignored silently.
            If Me.DeleteDateTime Is Nothing OrElse Me.DeleteDateTime = DateTime.MinValue Then
                Dim s As String = GetStringSection2(tagText, "<KILLDATE", ">", False, ("</KILLDATE>"), False)
                Dim dat As DateTime
                If s > "" Then
                    If DateTime.TryParse(s, dat) Then
                        DeleteDateTime = dat
                    End If
                End If
            End If

            ' InStr returns the match position, which is non-zero and so True when the producer ID
            ' contains that text in any case. Only that producer's files are credited with
            ' advanced timing metadata.
            If InStr(1, cartChunk.ProducerAppID, "P Squared", vbTextCompare) Then
                result = ReadFromFileResultEnum.AdvancedMetadata
            Else
                result = ReadFromFileResultEnum.SimpleMetadata 'Other systems (like FileAux) don't put timing into tags
            End If

            ' Description comes from the tag only when the item has none.
            If ItemDescription = "" Then ItemDescription = GetStringSection2(tagText, "<DESCRIPTION", ">", False, "</DESCRIPTION>", False)

            Dim storeRef As String = GetStringSection2(tagText, "<STOREREF", ">", False, "</STOREREF>", False).Trim
            If storeRef > "" Then
                ' Same fill-if-empty rule as the source directory, but here nothing is added when
                ' the STOREREF tag is blank.
                If _CustomFields.Keys.Contains(CustomFieldEnum.StoreReference) Then
                    If _CustomFields.Item(CustomFieldEnum.StoreReference) = "" Then _CustomFields.Item(CustomFieldEnum.StoreReference) = storeRef
                Else
                    _CustomFields.Add(New KeyValuePair(Of Integer, String)(CustomFieldEnum.StoreReference, storeRef))
                End If
            End If

            With Copyright
                If .Composer = "" Then .Composer = GetStringSection2(tagText, "<COMPOSER", ">", False, "</COMPOSER>", False)
                If .CopyrightTitle = "" Then .CopyrightTitle = GetStringSection2(tagText, "<MUSICTITLE", ">", False, "</MUSICTITLE>", False)
                If .Performer = "" Then .Performer = GetStringSection2(tagText, "<PERFORMER", ">", False, "</PERFORMER>", False)
                If .Publisher = "" Then .Publisher = GetStringSection2(tagText, "<PUBLISHER", ">", False, "</PUBLISHER>", False)
                If .RecordLabel = "" Then .RecordLabel = GetStringSection2(tagText, "<RECORDLABEL", ">", False, "</RECORDLABEL>", False)
                If .Promoter = "" Then .Promoter = GetStringSection2(tagText, "<PROMOTER", ">", False, "</PROMOTER>", False)
                If .License = "" Then .License = GetStringSection2(tagText, "<LICENSE", ">", False, "</LICENSE>", False)
                If .Lyricist = "" Then .Lyricist = GetStringSection2(tagText, "<LYRICIST", ">", False, "</LYRICIST>", False)
                If .Custom1 = "" Then .Custom1 = GetStringSection2(tagText, "<CUSTOM1", ">", False, "</CUSTOM1>", False)
                If .Custom2 = "" Then .Custom2 = GetStringSection2(tagText, "<CUSTOM2", ">", False, "</CUSTOM2>", False)
                If .Custom3 = "" Then .Custom3 = GetStringSection2(tagText, "<CUSTOM3", ">", False, "</CUSTOM3>", False)
                If .Custom4 = "" Then .Custom4 = GetStringSection2(tagText, "<CUSTOM4", ">", False, "</CUSTOM4>", False)
                ' RIGHTSMANAGEMENTREF is a fallback for Custom1, used only when the CUSTOM1 tag
                ' left it empty.
                If .Custom1 = "" Then .Custom1 = GetStringSection2(tagText, "<RIGHTSMANAGEMENTREF", ">", False, "</RIGHTSMANAGEMENTREF>", False)
                If .RecordingNumber = "" Then
                    .RecordingNumber = GetStringSection2(tagText, "<RECORDINGNUMBER", ">", False, "</RECORDINGNUMBER>", False)
                    ' PRS is tried only if RECORDINGNUMBER produced nothing.
                    If .RecordingNumber = "" Then .RecordingNumber = GetStringSection2(tagText, "<PRS", ">", False, "</PRS>", False)
                End If
                If .ISRC = "" Then .ISRC = GetStringSection2(tagText, "<ISRC", ">", False, "</ISRC>", False)

                ' A parsed MUSICDURATION also sets the override flag, so later calls will not
                ' replace it.
                If Not .HasMusicDurationOverride Then
                    Dim musicDuration As String = GetStringSection2(tagText, "<MUSICDURATION", ">", False, "</MUSICDURATION>", False)
                    Dim md As TimeSpan
                    If musicDuration > "" AndAlso TimeSpan.TryParse(musicDuration, md) Then
                        .MusicDuration = md
                        .HasMusicDurationOverride = True
                    End If
                End If

                If Not .HasTotalDurationOverride Then
                    Dim totalDuration As String = GetStringSection2(tagText, "<TOTALDURATION", ">", False, "</TOTALDURATION>", False)
                    Dim td As TimeSpan
                    If totalDuration > "" AndAlso TimeSpan.TryParse(totalDuration, td) Then
                        .TotalDuration = td
                        .HasTotalDurationOverride = True
                    End If
                End If
            End With

            If _ReferenceLength <= TimeSpan.Zero Then
                Dim scheduledLength As String = GetStringSection2(tagText, "<SCHEDULEDLENGTH", ">", False, "</SCHEDULEDLENGTH>", False)
                Dim sl As TimeSpan
                If scheduledLength > "" AndAlso TimeSpan.TryParse(scheduledLength, sl) Then
                    ReferenceLength = sl
                End If
            End If

            If _OriginalMediaLocation = "" Then OriginalMediaLocation = GetStringSection2(tagText, "<ORIGINALSOURCE", ">", False, "</ORIGINALSOURCE>", False)

            Dim notesText As String = GetStringSection2(tagText, "<NOTES", ">", False, "</NOTES>", False)
            ' With no NOTES element and no closing tag anywhere in the text, the whole tag text is
            ' treated as plain presenter notes.
            If notesText = "" And InStr(tagText, "</", vbTextCompare) = 0 Then notesText = tagText
            If notesText > "" Then Notes.Add(New MediaNote(notesText, NoteType.NotesTypeEnum.Presenter))

            Dim dlsText As String = GetStringSection2(tagText, "<DLS", ">", False, "</DLS>", False)
            If dlsText > "" Then Notes.Add(New MediaNote(dlsText, NoteType.NotesTypeEnum.DigitalRadio))

            Dim webText As String = GetStringSection2(tagText, "<TEXT", ">", False, "</TEXT>", False)
            If webText > "" Then Notes.Add(New MediaNote(webText, NoteType.NotesTypeEnum.Web))

            Dim backColour As String = GetStringSection2(tagText, "<BACKCOLOUR", ">", False, "</BACKCOLOUR>", False)
            ' Falls back to a "BackColor=value" entry in the cart chunk's UserDef string when no
            ' BACKCOLOUR tag exists.
            If backColour = "" Then backColour = GetStringSection2(cartChunk.UserDef, "BackColor", "=", False, " ", True)
            If backColour > "" Then
                UseCustomColors = True
                ' The trailing & is the Long type character for Val, so a hex value such as
                ' "&HFFFF" becomes "&HFFFF&" and reads as 65535 rather than as the Integer -1.
                If Right(backColour, 1) <> "&" Then backColour &= "&"
                Try
                    ' A conversion failure leaves the previous colour, but UseCustomColors has
                    ' already been set to True.
                    BackColor = HelperWpf.GetFromOaColor(CLng(Val(backColour)))
                Catch ex As Exception
                End Try
            End If

            Dim textColour As String = GetStringSection2(tagText, "<TEXTCOLOUR", ">", False, "</TEXTCOLOUR>", False)
            ' Same UserDef fallback and Long suffix handling as the background colour, using the
            ' ForeColor entry.
            If textColour = "" Then textColour = GetStringSection2(cartChunk.UserDef, "ForeColor", "=", False, " ", True)
            If textColour > "" Then
                UseCustomColors = True
                If Right(textColour, 1) <> "&" Then textColour &= "&"
                Try
                    TextColor = HelperWpf.GetFromOaColor(CLng(Val(textColour)))
                Catch ex As Exception
                End Try
            End If

            If _Ending = Nothing Then
                Dim endingText As String = GetStringSection2(tagText, "<ENDING", ">", False, "</ENDING>", False)
                If endingText = "" Then endingText = GetStringSection2(cartChunk.UserDef, "EndingType", "=", False, " ", True)
                ' Ending text comes from the ENDING tag, or else from the EndingType entry in
                ' UserDef.
                EndingDescription(ItemDescriptionTypeEnum.Text) = endingText
            End If

            ' Out cue comes from the cart chunk only when the item has none.
            If String.IsNullOrWhiteSpace(OutCue) Then OutCue = cartChunk.OutCue.Trim

            If Ending = Nothing Then
                Dim endingType As String = GetStringSection2(cartChunk.UserDef, "EndingType", "=", False, " ", True)
                EndingDescription(ItemDescriptionTypeEnum.Text) = endingType
            End If

            ' Timer values are sample counts, so they can only be turned into times when a
            ' positive sample rate is known. Without it, no cue timers are read.
            If _AudioFormat IsNot Nothing AndAlso _AudioFormat.SampleRate > 0 Then
                Dim loopTiming As MediaLoopTiming = Nothing
                ' Counted up front because a single INT timer is treated as the intro end,
                ' whatever its suffix.
                Dim introTimers As List(Of CART_TIMER_TAG) = cartChunk.PostTimer.Where(Function(p) p.Usage > "" AndAlso p.Usage.StartsWith("INT", StringComparison.InvariantCultureIgnoreCase)).ToList
                For i As Integer = 0 To cartChunk.PostTimer.Count - 1
                    ' A value of -1 marks an unused timer slot and is skipped.
                    If cartChunk.PostTimer(i).dwValue <> -1 Then
                        ' Sample count divided by sample rate gives seconds. For example, 441000
                        ' samples at 44100 Hz gives 10 seconds.
                        Dim position As TimeSpan = TimeSpan.FromSeconds(cartChunk.PostTimer(i).dwValue / CInt(_AudioFormat.SampleRate))
                        ' The usage code splits into a three-letter kind and a suffix. For
                        ' example, "INTs" gives kind "INT" and suffix "s", and "MRK3" gives "MRK"
                        ' and "3".
                        Dim suffix As String = Mid(cartChunk.PostTimer(i).Usage, 4).ToLower
                        Select Case Left(cartChunk.PostTimer(i).Usage, 3).ToUpper
                            Case "SEG"
                                ' A SEG timer with suffix "e" is ignored. Any other positive SEG
                                ' position sets the extro start.
                                If suffix <> "e" AndAlso position > TimeSpan.Zero Then Extro.Start = position
                            Case "SEC", "OUT"
                                If position > TimeSpan.Zero Then Extro.Start = position
                            Case "AUD"
                                ' The "s" suffix sets the media start even at zero. Other AUD
                                ' timers set the end only when positive.
                                If suffix = "s" Then
                                    MediaLength.Start = position
                                ElseIf position > TimeSpan.Zero Then
                                    MediaLength.End = position
                                End If
                            Case "INT"
                                ' For example, a lone "INTs" timer at 8 s sets Intro.End to 8 s,
                                ' not Intro.Start.
                                If introTimers.Count = 1 Then
                                    Intro.End = position
                                Else
                                    Select Case suffix
                                        Case "s", "1"
                                            Intro.Start = position
                                        Case "m", "2"
                                            Intro.Middle = position
                                        Case Else
                                            Intro.End = position
                                    End Select
                                End If
                            ' Recognised kinds that are deliberately left without any effect.
                            Case "TER", "EOD"
                            Case "MRK"
                                ' Val reads the leading number of the suffix, so "3" selects the
                                ' loop start.
                                Select Case Val(suffix)
                                    Case 1
                                        Hook.Start = position
                                    Case 2
                                        Hook.End = position
                                    Case 3
                                        If InStr(1, cartChunk.ProducerAppID, "P Squared", vbTextCompare) Then
                                            ' MRK3 and MRK4 share one MediaLoopTiming, created on
                                            ' first use, so a start and an end found in any order
                                            ' form a single loop.
                                            If loopTiming Is Nothing Then loopTiming = New MediaLoopTiming
                                            loopTiming.Start = position
                                        End If
                                    Case 4
                                        If InStr(1, cartChunk.ProducerAppID, "P Squared", vbTextCompare) Then
                                            If loopTiming Is Nothing Then loopTiming = New MediaLoopTiming
                                            loopTiming.End = position
                                        End If
                                End Select
                        End Select
                    End If
                Next
                ' At most one loop is added per call, and only when the producer ID matched.
                If loopTiming IsNot Nothing Then Loops.Add(loopTiming)
            End If

            ' Attributes of an m:Media element give offsets in seconds. Most are relative to the
            ' media start set just above.
            Dim mediaTag As String = GetStringSection2(tagText, "<m:Media", " ", False, "/>", False)
            If mediaTag > "" Then
                Dim attributeName As String = ""
                Dim attributeValue As String = ""
                Dim attributeTime As TimeSpan

                attributeName = "trimStart"
                attributeValue = GetStringSection2(mediaTag, attributeName, "=", False, " ", True)
                ' Val returns 0 for a missing or non-numeric value, so zero and absent attributes
                ' leave the timing untouched.
                If Val(attributeValue) > 0 Then
                    attributeTime = TimeSpan.FromSeconds(Val(attributeValue))
                    MediaLength.Start = ToRange(attributeTime, TimeSpan.Zero, TotalLength)
                End If

                attributeName = "trimEnd"
                attributeValue = GetStringSection2(mediaTag, attributeName, "=", False, " ", True)
                If Val(attributeValue) > 0 Then
                    attributeTime = TimeSpan.FromSeconds(Val(attributeValue))
                    ' trimEnd is passed to ToRange with the new media start as its lower bound.
                    MediaLength.End = ToRange(attributeTime, MediaLength.Start, TotalLength)
                End If

                attributeName = "runTime"
                attributeValue = GetStringSection2(mediaTag, attributeName, "=", False, " ", True)
                If Val(attributeValue) > 0 Then
                    attributeTime = TimeSpan.FromSeconds(Val(attributeValue))
                    ' runTime is added to the media start. For example, trimStart 2.5 and runTime
                    ' 180 give an extro start of 182.5 seconds before ToRange is applied.
                    Extro.Start = ToRange(_MediaLength.Start + attributeTime, MediaLength.Start, TotalLength)
                End If

                attributeName = "hookStart"
                attributeValue = GetStringSection2(mediaTag, attributeName, "=", False, " ", True)
                If Val(attributeValue) > 0 Then
                    attributeTime = TimeSpan.FromSeconds(Val(attributeValue))
                    Hook.Start = ToRange(_MediaLength.Start + attributeTime, MediaLength.Start, TotalLength)
                End If

                attributeName = "hookEnd"
                attributeValue = GetStringSection2(mediaTag, attributeName, "=", False, " ", True)
                If Val(attributeValue) > 0 Then
                    attributeTime = TimeSpan.FromSeconds(Val(attributeValue))
                    ' The lower bound is the hook start just set, so this line depends on
                    ' hookStart being processed first.
                    Hook.End = ToRange(_MediaLength.Start + attributeTime, Hook.Start, TotalLength)
                End If

                attributeName = "intro1"
                attributeValue = GetStringSection2(mediaTag, attributeName, "=", False, " ", True)
                If Val(attributeValue) > 0 Then
                    attributeTime = TimeSpan.FromSeconds(Val(attributeValue))
                    Intro.Start = ToRange(_MediaLength.Start + attributeTime, MediaLength.Start, TotalLength)
                End If

                attributeName = "intro2"
                attributeValue = GetStringSection2(mediaTag, attributeName, "=", False, " ", True)
                If Val(attributeValue) > 0 Then
                    attributeTime = TimeSpan.FromSeconds(Val(attributeValue))
                    ' Unlike intro1 and intro3, the lower bound here is zero rather than the media
                    ' start or the intro start.
                    Intro.Middle = ToRange(_MediaLength.Start + attributeTime, TimeSpan.Zero, TotalLength)
                End If

                attributeName = "intro3"
                attributeValue = GetStringSection2(mediaTag, attributeName, "=", False, " ", True)
                If Val(attributeValue) > 0 Then
                    attributeTime = TimeSpan.FromSeconds(Val(attributeValue))
                    Intro.End = ToRange(_MediaLength.Start + attributeTime, Intro.Start, TotalLength)
                End If

                ' The presence of a media tag marks the metadata as advanced, even if none of its
                ' attributes parsed.
                result = ReadFromFileResultEnum.AdvancedMetadata
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Updates data fields with data from FileAux set-up for a cart or track
    ''' </summary>
    Private Function FillFromBextChunk(ByVal bextChunk As BEXTCHUNK, ByVal codingHistory As String) As Boolean
        ' The bext description supplies the title only when the cart chunk or earlier data left it
        ' blank.
        If String.IsNullOrWhiteSpace(ItemTitle) Then ItemTitle = SanitiseString(bextChunk.Description.Trim) & ""
        ' A revision of zero counts as unset and takes the bext version.
        If Revision = 0 Then Me.Revision = bextChunk.Version
        Dim s As New Text.StringBuilder
        s.AppendLine("Broadcast Wave Information:")
        s.AppendLine(String.Format("Originator : {0}", bextChunk.Originator.Trim))
        s.AppendLine(String.Format("Reference : {0}", bextChunk.OriginatorReference.Trim))
        s.AppendLine(String.Format("Date : {0}", bextChunk.OriginationDate.Trim))
        s.AppendLine(String.Format("Time : {0}", bextChunk.OriginationTime.Trim))

        ' A new technical note is added on every call, with no check for an existing one.
        Notes.Add(New MediaNote(s.ToString(), NoteType.NotesTypeEnum.Technical))

        ' Coding history gets its own technical note, placed on a new line after its label.
        If codingHistory > "" Then Notes.Add(New MediaNote("Coding history : " & vbLf & codingHistory, NoteType.NotesTypeEnum.Technical))
        ' Always reports success. The result carries no information about what was filled.
        Return True
    End Function

End Class
