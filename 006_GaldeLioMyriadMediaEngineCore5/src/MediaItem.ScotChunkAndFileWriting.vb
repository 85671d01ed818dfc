' Writes this item's metadata into audio files and fills empty item fields from a Scot chunk.
' FillFromScotChunk only fills values that are still unset, so data the item already holds wins.
' WriteToFile checks that the file exists and picks a route by file extension. WAV files go to
' WriteToWAVFile, which builds and writes a CART chunk (with the item XML) and a BEXT chunk. MP3
' files get their tags through TagLib. After any successful write the peak file header is
' refreshed.
Imports System.IO
Imports System.Web.Http.Results
Imports System.Xml
Imports GaldeLio.Common5
Imports GaldeLio.Common5.BRGeneral
Imports GaldeLio.Common5.BRDateAndTime
Imports GaldeLio.Common5.BRDebug
Imports System.Xml.Serialization
Imports System.ComponentModel
Imports TagLib.Id3v2
Imports Newtonsoft.Json
Imports GaldeLio.Multimedia5
Imports GaldeLio.MyriadCore5
Imports GaldeLio.Multimedia5.Multimedia5Shared

Partial Public Class MediaItem

	''' <summary>
	''' Always returns SimpleMetadata; callers can't tell from the result which fields were actually
	''' taken from the chunk.
	''' </summary>
	Private Function FillFromScotChunk(ByVal scotChunk As ScotRIFFChunk) As ReadFromFileResultEnum
		Dim success = ReadFromFileResultEnum.SimpleMetadata 'only if others fail...

		If String.IsNullOrWhiteSpace(ItemTitle) Then ItemTitle = If(Trim(SanitiseString(scotChunk.Name)), "")
		If Artists.Count = 0 And scotChunk.Artist.Trim > "" Then Artists.Add(New ArtistInfo(0, SanitiseString(scotChunk.Artist.Trim())))
		If String.IsNullOrWhiteSpace(ItemDescription) Then ItemDescription = If(Trim(scotChunk.Trivia), "")
		If Not StartDateTime.HasValue AndAlso scotChunk.SDate > Nothing Then StartDateTime = scotChunk.SDate
		If Not EndDateTime.HasValue AndAlso scotChunk.KDate > Nothing Then EndDateTime = scotChunk.KDate
		' The end cue is replaced only while it still sits at or past the full length, and only by
		' a chunk end that is positive and shorter than that length.
		If MediaLength.End >= TotalLength AndAlso scotChunk.EndTime > TimeSpan.Zero AndAlso scotChunk.EndTime < TotalLength Then MediaLength.End = scotChunk.EndTime
		' Runs after the end cue is settled, so the start is checked against the final end. A
		' start beyond that end is ignored.
		If MediaLength.Start = TimeSpan.Zero AndAlso scotChunk.StartTime > TimeSpan.Zero AndAlso IsInRange(scotChunk.StartTime, TimeSpan.Zero, MediaLength.End) Then MediaLength.Start = scotChunk.StartTime
		If scotChunk.Intro > "" Then
			Try
				' Val reads the leading number of the text, so "7.5" gives an intro end of 7.5
				' seconds.
				Dim endtime As Double = Val(scotChunk.Intro)
				Intro.End = TimeSpan.FromSeconds(endtime)
			Catch ex As Exception
			End Try
		End If
		If scotChunk.eomstrt > 0 Then 'this should be the start of the endtime field
			' The value is in tenths of a second: 125 becomes 12.5 s. It is measured from the
			' trimmed start, so with a start of 2 s the extro begins at 14.5 s and runs to the end
			' cue.
			Dim t As TimeSpan = TimeSpan.FromSeconds(scotChunk.eomstrt / 10)
			If IsInRange(t, TimeSpan.Zero, MediaLength.Length) Then
				Extro.SetStartAndEnd(MediaLength.Start + t, MediaLength.End)
			End If
		End If
		' Only copied when no ending type is set yet.
		If _Ending = 0 Then EndingDescription(ItemDescriptionTypeEnum.EndTime) = scotChunk.End
		If Not FirstReleaseYear.HasValue And scotChunk.Year.HasValue Then FirstReleaseYear = scotChunk.Year

		Return success

	End Function


	''' <summary>
	''' Returns False when the file is empty or missing, when the extension is neither WAV nor MP3,
	''' when the MP3 isn't writeable, or when tagging throws.
	''' </summary>
	Public Function WriteToFile(filename As String, Optional silentMode as Boolean = False) As Boolean
		EnterMethod(Common5.DebugMode.Maximum, $"filename: {filename}")

		'######## CHECKS #########
		If GetFileLength(filename) <= 0 Then
			ExitMethod("file doesn't exist")
			Return False
		End If

		Dim success As Boolean = False

		Select Case AudioFormat.GetAudioFormatTypeFromFileExtension(filename)
			Case AudioFormat.FormatTypeEnum.Wav
				success = WriteToWAVFile(filename, silentMode)
			Case AudioFormat.FormatTypeEnum.Mp3
				Try
					Dim file As TagLib.File = TagLib.File.Create(filename)
					If Not file Is Nothing Then
						With file
							If .Writeable Then
								With .Tag
									.Title = ItemTitle
									' Artists with blank names are left out of the performer list.
									If Artists.Count >= 1 Then .Performers = (From a As ArtistInfo In Artists Where a.ArtistName > "" Select a.ArtistName).ToArray
									.Subtitle = ItemDescription
									.Album = AlbumTitle 'this is ignored by Myriad
									If Not _Copyright Is Nothing Then
										.Publisher = _Copyright.Publisher
										If _Copyright.Composer > "" Then .Composers = {_Copyright.Composer}
										.Publisher = _Copyright.Publisher
										.Copyright = _Copyright.License
										.ISRC = _Copyright.ISRC
									End If
									If IngestCategoryName > "" Then
										.Genres = {IngestCategoryName}
									End If
									' A missing release year is written as 0.
									.Year = CUInt(_FirstReleaseYear.GetValueOrDefault)
									' Only the first Presenter note becomes the comment; other
									' notes are not written.
									Dim md = (From n As MediaNote In _Notes Where n.NoteType = NoteType.NotesTypeEnum.Presenter Select n).FirstOrDefault
									If Not md Is Nothing Then .Comment = md.Notes

								End With
								.Save()
								success = True
							End If
						End With
					End If
				Catch ex As Exception
					' silentMode is passed on so the failure can be reported without interrupting
					' the user; the method then returns False.
					ReportError($"writing the metadata to the file '{filename}'", ex, silentMode)
				End Try
		End Select

		If success Then
			Append("Updating PeakFile Header for " & filename, Common5.DebugMode.Normal, DebugIndent.None)
			' Runs only after a successful write, whichever format was used.
			PeakFile.UpdatePeakFileHeader(filename, "")
			ExitMethod("success")
			Return True
		Else
			ExitMethod("failed")
			Return False
		End If

	End Function

	''' <summary>
	''' Writes the CART chunk first and the BEXT chunk second. The result is True if either write
	''' succeeds.
	''' </summary>
	Private Function WriteToWAVFile(filename As String, ByVal silentMode as Boolean) As Boolean
		EnterMethod2(Common5.DebugMode.Normal, $"Filename: {filename}")

		Dim success As Boolean = False

		If GetFileLength(filename) <= 0 Then
			ExitMethod2(Common5.DebugMode.Normal, "File not found")
			Return False
		End If

		Dim WaveFile As AudioFormat = Nothing

		Try
			' If the audio header can't be read, WaveFile stays Nothing and every timer marker
			' below is skipped.
			WaveFile = AudioFormat.ReadFromAudioFile(filename)
		Catch ex As Exception
		End Try
		Dim username As String = $"{System.Environment.UserName} on {System.Environment.MachineName}"
		Dim xmlDocumentStr As String

		Dim cartChunk As CARTCHUNK = Nothing
		cartChunk.Initialize()
		With cartChunk
			.Version = "0101"
			If Trim(ItemTitle) > "" Then
				.Title = ItemTitle
			Else
				' When the title is blank, the description is used as the title instead.
				.Title = _ItemDescription
			End If
			If Not _Artists Is Nothing AndAlso _Artists.Count > 0 Then .Artist = _Artists.First.ArtistName
			.Category = Me.ItemTypeDescription(ItemDescriptionTypeEnum.Category)
			.Classification = _IngestCategoryName
			.CutID = ToInvariantString(_MediaId)
			Try
				If CustomFields.ContainsKey(5) Then
					.URL = CustomFields(5)
				End If
			Catch ex As Exception
			End Try
			.ProducerAppID = "GaldeLio CartChunk Interface"
			Dim AB As New Microsoft.VisualBasic.ApplicationServices.ApplicationBase
			.ProducerAppVersion = "v" & AB.Info.Version.ToString
			If _StartDateTime.HasValue Then
				.StartDate = _StartDateTime.Value.Date.ToString("yyyy-MM-dd")
				.StartTime = _StartDateTime.Value.TimeOfDay.ToString("hh\:mm\:ss")
			End If
			If _EndDateTime.HasValue Then
				.EndDate = _EndDateTime.Value.Date.ToString("yyyy-MM-dd")
				.EndTime = _EndDateTime.Value.TimeOfDay.ToString("hh\:mm\:ss")
			End If
			Try
				xmlDocumentStr = Xml(FieldContentsTypeEnum.DeLocalised).ToString
			Catch ex As Exception
				xmlDocumentStr = ""
			End Try
			Dim customStr As String = ""
			' Colours are written as zero-padded hex wrapped in &H...&; an RGB value of hex FF
			' becomes "&H0000FF&". Default colours are left out.
			If BackColor <> DefaultBackColor Then customStr = AddStringSection2(customStr, "BackColor", "&H" & Hex(HelperWpf.ToRgb(_BackColor)).PadLeft(6, "0"c) & "&", "=", False, " ")
			If TextColor <> DefaultTextColor Then customStr = AddStringSection2(customStr, "ForeColor", "&H" & Hex(HelperWpf.ToRgb(_TextColor)).PadLeft(6, "0"c) & "&", "=", False, " ")
			customStr = AddStringSection2(customStr, "EndingType", Me.EndingDescription(ItemDescriptionTypeEnum.EndTime), "=", False, " ")
			.UserDef = customStr

			If OutCue > "" Then .OutCue = OutCue.Trim
			' Markers are stored as sample offsets: seconds times sample rate. At 44100 Hz, a
			' start of 2.5 s becomes 110250.
			If Not WaveFile Is Nothing AndAlso WaveFile.SampleRate > 0 Then
				' M is the index of the last filled PostTimer slot. Starting at -1 means no slot
				' is filled yet. Each marker is written only while a free slot remains, in a fixed
				' priority order.
				Dim M As Integer = -1
				If _MediaLength.Start > TimeSpan.Zero And M < .PostTimer.Count - 1 Then
					M = M + 1 : .PostTimer(M) = New CART_TIMER_TAG("AUDs", WaveFile.SampleRate * _MediaLength.Start.TotalSeconds)
				End If
				If _MediaLength.End < _TotalLength And M < .PostTimer.Count - 1 Then
					M = M + 1 : .PostTimer(M) = New CART_TIMER_TAG("AUDe", WaveFile.SampleRate * _MediaLength.End.TotalSeconds)
				End If
				If _Intro.Start > TimeSpan.Zero And M < .PostTimer.Count - 1 Then
					M = M + 1 : .PostTimer(M) = New CART_TIMER_TAG("INTs", WaveFile.SampleRate * _Intro.Start.TotalSeconds)
				End If
				If _Intro.Middle > TimeSpan.Zero And M < .PostTimer.Count - 1 Then
					M = M + 1 : .PostTimer(M) = New CART_TIMER_TAG("INTm", WaveFile.SampleRate * _Intro.Middle.TotalSeconds)
				End If
				If _Intro.End > TimeSpan.Zero And M < .PostTimer.Count - 1 Then
					M = M + 1 : .PostTimer(M) = New CART_TIMER_TAG("INTe", WaveFile.SampleRate * _Intro.End.TotalSeconds)
				End If
				' SEG1 is written only when the extro starts before the end cue.
				If _Extro.Start > TimeSpan.Zero And _Extro.Start < _MediaLength.End And M < .PostTimer.Count - 1 Then
					M = M + 1 : .PostTimer(M) = New CART_TIMER_TAG("SEG1", WaveFile.SampleRate * _Extro.Start.TotalSeconds)
				End If

				' Hook and loop markers come in start/end pairs, so two free slots are required
				' before either half is written. A pair is never split.
				If M + 2 <= .PostTimer.Count - 1 And _Hook.HasLength Then
					M = M + 1 : .PostTimer(M) = New CART_TIMER_TAG("MRK" & CStr(1), WaveFile.SampleRate * _Hook.Start.TotalSeconds)
					M = M + 1 : .PostTimer(M) = New CART_TIMER_TAG("MRK" & CStr(2), WaveFile.SampleRate * _Hook.End.TotalSeconds)
				End If
				If Loops.Count > 0 Then
					' Only the first loop is stored. Its MRK3/MRK4 pair is written only after the
					' hook pair, if space remains.
					Dim firstLoop As MediaLoopTiming = _Loops.First
					If M + 2 <= .PostTimer.Count - 1 And firstLoop.HasLength Then
						M = M + 1 : .PostTimer(M) = New CART_TIMER_TAG("MRK" & CStr(3), WaveFile.SampleRate * firstLoop.Start.TotalSeconds)
						M = M + 1 : .PostTimer(M) = New CART_TIMER_TAG("MRK" & CStr(4), WaveFile.SampleRate * firstLoop.End.TotalSeconds)
					End If
				End If
				' Every unused slot is cleared with an empty name and position -1, so no stale
				' timer is left in the chunk.
				For L As Integer = M + 1 To .PostTimer.Count - 1
					.PostTimer(L) = New CART_TIMER_TAG("", -1)
				Next
			End If
		End With


		Append("Writing CART Chunk", Common5.DebugMode.Normal, DebugIndent.None)
		If WriteCartChunk(filename, cartChunk, xmlDocumentStr, True) Then success = True
		Dim bextChunk As BEXTCHUNK = Nothing
		bextChunk.Initialize()
		' The BEXT chunk records who wrote the file and when, using the current local date and
		' time rather than the item's dates.
		bextChunk.Description = SimpleTitle(False)
		bextChunk.Originator = username
		bextChunk.OriginatorReference = ToInvariantString(_MediaId)
		bextChunk.OriginationDate = Now.Date.ToString("yyyy-MM-dd")
		bextChunk.OriginationTime = Now.TimeOfDay.ToString("hh\:mm\:ss")
		' The revision is capped at Short.MaxValue so CShort can't overflow.
		bextChunk.Version = CShort(Math.Min(_Revision, Short.MaxValue))
		Append("Writing BEXT Chunk", Common5.DebugMode.Normal, DebugIndent.None)
		If WriteBEXTChunk(filename, bextChunk, True) Then success = True
		ExitMethod2(Common5.DebugMode.Normal, "Result:" & success.ToString)
		Return success
	End Function

End Class
