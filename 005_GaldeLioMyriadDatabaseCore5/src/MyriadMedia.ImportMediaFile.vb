' Imports one media file into a given Media ID: it checks the target, reserves the ID, builds a
' MediaItem from the audio header and any sidecar metadata files, applies overrides, and writes
' the result to the database. The sidecar files (.bcx, .csv, .xml, .lst, .cue) are found by
' swapping the extension of params.InformationFilename and are read in a fixed order, so a later
' file overwrites fields set by an earlier one. After that come the filename-based title fallback,
' category and range defaults, then the forced values in params.Settings, so forced values win
' over all sources. Every failure path logs to history when asked, shows a message unless
' silentMode is set, and returns an ImportMediaFileResult; paths after the reservation also
' release a reserved ID first.
Imports GaldeLio.Common5
Imports GaldeLio.Directory5
Imports GaldeLio.Directory5.EventItem
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadDatabaseCore5.Adverts
Imports GaldeLio.MyriadDatabaseCore5.LegacyMyriad4
Imports GaldeLio.MyriadDatabaseCore5.Media
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.Multimedia5
Imports CsvHelper.Configuration
Imports HelperWpf
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Windows
Imports CsvHelper
Imports GaldeLio.Common5.ProgressItem
Imports GaldeLio.MyriadCore5.Media
Imports GaldeLio.MyriadDatabaseCore5.Shedule

Partial Public Class MyriadMedia
	Implements IMedia
	Implements INotifyPropertyChanged

#Region "Media Files"

#Region "Media Items Import"

	''' <summary>
	''' Returns a failed result instead of throwing for every validation problem. A cancel from a
	''' PreviewActionEvent handler returns Success = True with the text "Cancelled", so callers must
	''' read the message as well as the flag. A Nothing params is replaced by defaults, and the
	''' method writes back into params (InformationFilename, InfoFromAlternateFile,
	''' NormaliseOverridePercent, IsHeaderOnlyImport), so a caller that reuses one params object for
	''' several files carries these changes forward.
	''' </summary>
	Public Async Function ImportMediaFileAsync(mediaId As Integer, importFileName As String, params As ImportMediaFileParams, silentMode As Boolean) As Task(Of ImportMediaFileResult)
		___BRDebug.EnterMethod2(DebugMode.Normal, String.Format("mediaId: {0},importFilename: {1}", mediaId.ToInvariantString, importFilename))

		' Ensure we have the media database to work with as well
		If (Me._MyriadDatabase Is Nothing) Then
			___BRDebug.ExitMethod2(DebugMode.Normal, "No MyriadDatabase object")
			Return New ImportMediaFileResult(False, "No Myriad Database Object")
		End If

		If Me._MyriadDatabase.DatabaseSettings Is Nothing Then
			___BRDebug.ExitMethod2(DebugMode.Normal, "No database settings object")
			Return New ImportMediaFileResult(False, "No Myriad Database Settings")
		End If

		' Every later step reads params without a null check, so the defaults must be in place
		' here.
		If (params Is Nothing) Then
			params = New ImportMediaFileParams
		End If

#Region "Initial setup and event callback"

		' Notify any callbacks creation here. This event can also be cancelled here
		Dim previewArgs As New MyriadMediaPreviewActionEventArgs(MyriadMediaEventArgsBase.ActionFlags.ImportMediaFile) With {
		.MediaId = mediaId, .ParamString = importFilename}

#End Region

#Region "Validate the filename"

		' Ensure the filenames are correct Media ID to write to and the correct Audio Type. Will give option to cancel if not.
		Dim importToVmc As Boolean
		' Checked before any database status read or reservation, so an invalid ID leaves nothing
		' to undo.
		If (Not Me.IsMediaIdValid(mediaId)) Then
			If (params.WriteHistory) Then
				LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.ImportedMediaFile, mediaId.ToString, params.InformationFilename, "Invalid Media ID")
			End If
			If (Not silentMode) Then
				TopMostMessageBox.Show(String.Format("The file '{0}' cannot be imported into Media ID {1} because that is not a valid Media ID", importFilename, mediaId.ToInvariantString), GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
			End If
			___BRDebug.ExitMethod2(DebugMode.Normal, "invalid mediaid")
			Return New ImportMediaFileResult(False, $"Invalid Media ID ({mediaId})")
		End If

		' Can't import over the top of an existing file
		Dim status As ReadItemStatusResult = Await ReadItemStatusAsync(mediaId, silentMode)

		' An item counts as in use only when its status is Normal and it has a non-negative
		' length. A Nothing status means the ID is unused and gets reserved below. Any other
		' status, such as an existing reservation, lets the import go ahead.
		If (status IsNot Nothing AndAlso status.ItemStatus = MediaItem.ItemStatusFlags.Normal AndAlso status.TotalLength >= TimeSpan.Zero) Then
			If (params.WriteHistory) Then
				LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.ImportedMediaFile, mediaId.ToString, params.InformationFilename, "Media item is already in use")
			End If
			If (Not silentMode) Then
				TopMostMessageBox.Show(String.Format("The file '{0}' cannot be imported into Media ID {1} because that item is already in use", importFilename, mediaId.ToInvariantString), GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
			End If
			___BRDebug.ExitMethod2(DebugMode.Normal, "media item is already in use")
			Return New ImportMediaFileResult(False, $"Media ID is already in use ({mediaId})")
		End If

		' Builds the library path this ID would use for a WAV file and removes the extension. If
		' the import file has the same path apart from its extension, the file already sits in the
		' library, and the copy step later is replaced by linking images only.
		Dim fromLibraryId As String = RemoveFilenameExtension(GetItemFilename(mediaId, AudioFormat.FormatTypeEnum.Wav))
		Dim importFileInLibrary As Boolean = RemoveFilenameExtension(importFilename).Equals(fromLibraryId, StringComparison.InvariantCultureIgnoreCase)
		' A negative length means the file was not found. The check below uses this unless the
		' import is header-only.
		Dim soundfileLength As Long = GetFileLength(importFilename)

		Dim historyFiles As New List(Of String)

		With params
			' The cancellable preview event fires only after the ID checks and only when the
			' caller has not set PreventCallbacks. The same flag controls the ActionEvent raised
			' on success.
			If (.Flags And ImportMediaFileParams.ImportFlags.PreventCallbacks) = 0 Then
				RaiseEvent PreviewActionEvent(Me, previewArgs)
				If (previewArgs.Cancel) Then
					If (params.WriteHistory) Then
						LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.ImportedMediaFile, mediaId.ToInvariantString, importFilename, "Cancelled")
					End If
					___BRDebug.ExitMethod2(DebugMode.Normal, "Cancelled")
					Return New ImportMediaFileResult(True, "Cancelled")
				End If
			End If

			' A non-empty InformationFilename means metadata comes from a different file than the
			' audio, and the flag is set for the length re-read further down. Otherwise the audio
			' file is its own information source, and every sidecar name below is based on it.
			If (params.InformationFilename > "") Then
				params.InfoFromAlternateFile = True
			Else
				params.InformationFilename = importFilename
			End If
			___BRDebug.Append($"InformationFileName={params.InformationFilename}", DebugMode.Normal, DebugIndent.None)
			' Clamps the override into -1..100. For example 150 becomes 100 and -5 becomes -1,
			' before the value reaches the media-location import.
			.NormaliseOverridePercent = .NormaliseOverridePercent.ToRange(-1, 100)
			___BRDebug.Append($"NormaliseOverridePercent={params.NormaliseOverridePercent.ToString}", DebugMode.Normal, DebugIndent.None)

			' A header-only import writes metadata with no audio, so a missing sound file is an
			' error only for full imports.
			If (Not .IsHeaderOnlyImport And soundfileLength < 0) Then
				If (.WriteHistory) Then
					LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.ImportedMediaFile, mediaId, .InformationFilename, "File not found")
				End If
				If (Not silentMode) Then
					TopMostMessageBox.Show(String.Format("The file '{0}' cannot be imported into Media ID {1} because the file cannot be found", importFilename, mediaId.ToInvariantString), GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
				End If
				___BRDebug.ExitMethod2(DebugMode.Normal, "mediafile not found")
				Return New ImportMediaFileResult(False, $"Media file not found '{importFilename}'")
			End If

			importToVmc = importFileInLibrary
		End With

#End Region

#Region "Reserve the item and determine the current state of the media item"

		' When status was read, the ID is treated as already reserved. From here on, every failure
		' path releases the reservation whenever reservedExisting is True, and then clears the
		' flag so it is never released twice.
		Dim reservedExisting As Boolean = False
		If (status Is Nothing) Then
			reservedExisting = Await ReserveItemAsync(mediaId, MediaItem.ItemStatusFlags.ReservedForImport, "Importing", "", $"Importing '{Path.GetFileName(importFilename)}'", "On " & My.Computer.Name, My.Computer.Name, silentMode)
		Else
			reservedExisting = True
		End If

#End Region

#Region "Setup progress for this import operation"

		' Sub-progress objects are prepared once, only when the caller supplied a Progress and the
		' scan progress is not yet set, so a prepared params object is not set up a second time.
		If params.Progress IsNot Nothing And
		   params.ScanFileProgress Is Nothing Then
			params.PrepareProgress(Me._MyriadDatabase, importFilename)
		End If

#End Region

#Region "Create VMC item and load the audio format"

		' The range is read up front. It supplies the default item type, sweeper flag and colours,
		' and it is passed into the media-location import.
		Dim mediaRange As MediaRange = Me._MyriadDatabase.Media.ReadMediaRangeForId(mediaId)

		' Filled only when an XML sidecar carries advertLines for an advert item. Written to the
		' database after the item itself.
		Dim mediaItems As List(Of AdvertLine) = Nothing

		' Load the audio format - need this for checking the lengths of each track, as well as checking for bad formats
		Dim vmcItem As New MediaItem

		' Start with the VMC file
		Dim readFromFileReturnCode As MediaItem.ReadFromFileResultEnum = Nothing
		' These two flags record whether the marker positions look like placeholders. They are
		' passed to the media-location import so it can work out the real positions from the
		' audio.
		Dim calculateMusic As Boolean
		Dim calculateEndOfMusic As Boolean

		' Read the header information here
		If (Not params.IsHeaderOnlyImport) Then
			' This may take a while as it can read in the VMC, VMF and MF files and various other info files
			readFromFileReturnCode = Await Task.Run(Of MediaItem.ReadFromFileResultEnum)(
				Function() vmcItem.ReadFromFile(params.InformationFilename, True, silentMode))

			' A ReadFromFile result equal to the enum's default value means the header could not
			' be read. The reservation is released before returning, because a later import of the
			' same ID would otherwise find it taken.
			If (readFromFileReturnCode = Nothing) Then
				If (reservedExisting) Then
					Await ReleaseReservedItemAsync(mediaId, silentMode)
					reservedExisting = False
				End If
				If (params.WriteHistory) Then
					LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.ImportedMediaFile, mediaId, importFilename, "Couldn't read audio file information")
				End If
				If (Not silentMode) Then
					TopMostMessageBox.Show("The file '" & importFilename & "' cannot be imported because its audio information (e.g. duration, format etc.) cannot be read." & vbLf & vbLf & "It may help to re-export it from your Audio Editor in 16-bit linear WAV Format", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
				End If
				___BRDebug.ExitMethod2(DebugMode.Normal, "Couldn't read audioformat")
				Return New ImportMediaFileResult(False, $"Couldn't read audio format from '{importFilename}'")
			End If

			' Only audio content is checked for bit depth. A format above 16 bits per sample is
			' refused before any copying starts.
			If (vmcItem.ContentType = MediaItem.ContentTypesEnum.AudioFile AndAlso vmcItem.AudioFormat IsNot Nothing AndAlso vmcItem.AudioFormat.BitsPerSample > 16) Then
				If (reservedExisting) Then
					Await ReleaseReservedItemAsync(mediaId, silentMode)
					reservedExisting = False
				End If
				If (params.WriteHistory) Then
					LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.ImportedMediaFile, mediaId, importFilename, "Unsupported Bits Per Sample " & vmcItem.AudioFormat.BitsPerSample)
				End If
				If (Not silentMode) Then
					TopMostMessageBox.Show("The file '" & importFilename & "' cannot be imported because it uses an unsupported Bit Depth (" & vmcItem.AudioFormat.BitsPerSample & " bits per sample)" & vbLf & vbLf & "Please re-export it from your Audio Editor in 16-bit Audio Format", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
				End If
				___BRDebug.ExitMethod2(DebugMode.Warning, $"unsupported bitdepth {vmcItem.AudioFormat.BitsPerSample.ToString}")
				Return New ImportMediaFileResult(False, $"Unsupported bit depth in '{importFilename}' ({vmcItem.AudioFormat.BitsPerSample.ToString})")
			End If

			' Audio the reader already knows to be invalid turns the job into a header-only
			' import. This skips copying the media and creating the waveform, and keeps only the
			' metadata.
			If (vmcItem.AudioDataIsKnownInvalid) Then
				params.IsHeaderOnlyImport = True
			End If

			' calculateMusic is set when the music start is at or before zero and the music end
			' lies near the total length, with IsTimeNear's tolerance of 0.5. calculateEndOfMusic
			' is set when the extro starts near the total length or near the music end, with a
			' tolerance of 0.01.
			calculateMusic = vmcItem.MediaLength.Start <= TimeSpan.Zero AndAlso IsTimeNear(vmcItem.MediaLength.End, vmcItem.TotalLength, 0.5)
			If (IsTimeNear(vmcItem.Extro.Start, vmcItem.TotalLength, 0.01)) Then
				calculateEndOfMusic = True
			ElseIf (IsTimeNear(vmcItem.Extro.Start, vmcItem.MediaLength.End, 0.01)) Then
				calculateEndOfMusic = True
			End If

			' When the header came from a separate information file, its total length may not
			' match the audio, so the length is read from the audio file itself.
			If (params.InfoFromAlternateFile) Then
				vmcItem.TotalLength = Multimedia5Shared.ReadAudioFileLength(importFilename)
			End If
		Else
			___BRDebug.Append("Metadata only import", DebugMode.Normal, DebugIndent.None)
			' Change the filename and mark it as a header only import
			vmcItem.TotalLength = TimeSpan.Zero
			vmcItem.MediaLocation = ""
		End If

		' Some other .BCX files do exist but we are unlikely to see them here as they
		' are usually automatically deleted when they have been processed
		Dim bcxFilename As String = Path.ChangeExtension(params.InformationFilename, ".bcx")
		' GetFileLength above zero skips both missing files (negative) and empty ones. Each
		' sidecar file that is read goes into historyFiles, so DeleteOriginal can remove it later.
		If (GetFileLength(bcxFilename) > 0) Then
			___BRDebug.Append($"Reading BCX File '{bcxFilename}'", DebugMode.Normal, DebugIndent.None)
			historyFiles.Add(bcxFilename)
			' The BCX file is read as an INI file. Empty values are skipped, so they never blank
			' out fields already taken from the audio header.
			With New cINIFile(bcxFilename)
				Try
					Dim title As String = .ReadString("INFO", "Title", "")
					If (title > "") Then vmcItem.ItemTitle = title.Trim
					Dim artist As String = .ReadString("INFO", "Artist", "")
					If (artist > "") Then vmcItem.AddArtist(0, artist)
					Dim genre As String = .ReadString("INFO", "Genre", "")
					If (genre > "") Then
						' A genre marks the item as music and keeps the genre text as the ingest
						' category name. That name is turned into a category attribute further
						' down.
						vmcItem.ItemType = MediaItemTypes.Music
						vmcItem.IngestCategoryName = genre
					End If

					Dim valStr As String = .ReadString("MARKERS", "Auto Start Point", "")
					' Markers are in milliseconds. Val gives 0 for missing or non-numeric text, so
					' only positive values are applied. For example "Auto Start Point=1500" sets
					' the music start to 1.5 seconds.
					If (Val(valStr) > 0) Then vmcItem.MediaLength.Start = TimeSpan.FromMilliseconds(Val(valStr))
					valStr = .ReadString("MARKERS", "Auto Out Point", "")
					If (Val(valStr) > 0) Then vmcItem.Extro.Start = TimeSpan.FromMilliseconds(Val(valStr))
					valStr = .ReadString("MARKERS", "Intro", "")
					If (Val(valStr) > 0) Then vmcItem.Intro.End = TimeSpan.FromMilliseconds(Val(valStr))
					' Setting the code raises the result level, so the category step below runs
					' even for a header-only import.
					readFromFileReturnCode = MediaItem.ReadFromFileResultEnum.SimpleMetadata
				Catch ex As Exception
					ReportErrorTopMost($"reading the metadata from the file '{bcxFilename}'", ex, True)
				End Try
			End With
		End If

		Dim bcsvFilename As String = Path.ChangeExtension(params.InformationFilename, ".csv")
		If (GetFileLength(bcsvFilename) > 0) Then
			___BRDebug.Append($"Reading CSV File '{bcsvFilename}'", DebugMode.Normal, DebugIndent.None)
			historyFiles.Add(bcsvFilename)
			Try
				Using fs As New StreamReader(bcsvFilename)
					' InvariantCulture keeps numbers such as the release year independent of the
					' machine's regional settings.
					Using reader As New CsvHelper.CsvReader(fs, New CsvHelper.Configuration.CsvConfiguration(Globalization.CultureInfo.InvariantCulture) With {.MissingFieldFound = Nothing, .Delimiter = ","})
						' With no MissingFieldFound handler, CsvHelper does not throw for columns
						' absent from the file.
						' The first read positions on the header row, which ReadHeader then
						' consumes; data rows follow.
						Await reader.ReadAsync

						reader.ReadHeader()

						' Each data row is applied in turn and replaces the same fields, so with
						' several rows the last valid row wins. Artists are cleared on every row
						' before the new one is added.
						While Await reader.ReadAsync()
							' READ THE STUFF FROM HERE
							Dim lm As ILikeMusicCSV
							' A row that fails to map is skipped without a report. A failure to
							' open or read the file as a whole is reported by the outer Catch.
							Try
								lm = reader.GetRecord(Of ILikeMusicCSV)
								If (lm IsNot Nothing) Then
									vmcItem.ItemTitle = lm.SongTitle
									vmcItem.AlbumTitle = lm.AlbumTitle
									vmcItem.Artists.Clear()
									If (lm.ArtistName > "") Then vmcItem.AddArtist(0, lm.ArtistName)
									If (lm.TrackReleaseYear > 0) Then vmcItem.FirstReleaseYear = CShort(lm.TrackReleaseYear)
									With vmcItem.Copyright
										.Composer = lm.Composers
										.Publisher = lm.Publishers
										.RecordLabel = lm.Label
										.ISRC = lm.ISRC
										.PRS = lm.PRSTunecode
									End With
									readFromFileReturnCode = MediaItem.ReadFromFileResultEnum.SimpleMetadata
								End If
							Catch ex As Exception
							End Try
						End While
					End Using
				End Using
			Catch ex As Exception
				ReportErrorTopMost($"reading the metadata from the file '{bcsvFilename}'", ex, True)
			End Try
		End If

		' Look for an associated XML file (which may contain metadata in the database types)
		Dim xmlFilename As String = Path.ChangeExtension(params.InformationFilename, ".xml")
		If (GetFileLength(xmlFilename) > 0) Then
			___BRDebug.Append($"Reading XML File '{xmlFilename}'", DebugMode.Normal, DebugIndent.None)
			historyFiles.Add(xmlFilename)
			Try

				' Two XML layouts are accepted. A root mediaItem element is the item's own XML
				' format. Otherwise the file is searched for TAKE/GENERIC elements.
				Dim iXd As XDocument = XDocument.Load(xmlFilename)
				Dim iXi As XElement = iXd.Elements(XName.Get("mediaItem")).FirstOrDefault
				If (iXi IsNot Nothing) Then
					' The result code becomes AdvancedMetadata only when SetXml reports success.
					' The item type it sets decides whether advert lines are read.
					If vmcItem.SetXml(iXi) Then readFromFileReturnCode = MediaItem.ReadFromFileResultEnum.AdvancedMetadata


					' load advert lines if present
					If vmcItem.ItemType = MediaItemTypes.Advert Then
						Dim advertsData As IEnumerable(Of XElement) = iXi.Elements(XName.Get("advertLines"))
						If (advertsData IsNot Nothing) AndAlso HasItems(advertsData) Then
							' read advert details from file
							mediaItems = New List(Of AdvertLine)
							' Every child of the advertLines elements becomes an AdvertLine.
							' Station checks happen only after the item is written.
							For Each advertLine As XElement In advertsData.Elements.ToList
								' create this advert line
								Dim newAdvertLine As New AdvertLine
								' add data to the advertline
								newAdvertLine.SetXml(advertLine)
								' and add to the collection
								mediaItems.Add(newAdvertLine)
							Next
						End If
					End If

				Else
					' Try ProMedSystems XML format
					Dim ilTitle As XElement = iXd.Descendants(XName.Get("TAKE")).Elements(XName.Get("GENERIC")).FirstOrDefault

					' Item title
					If (ilTitle IsNot Nothing) Then
						' ReadSettingFromXml is given the current value as a default here, so a
						' missing tag keeps whatever earlier sources set.
						vmcItem.ItemTitle = ReadSettingFromXml(ilTitle, "GENE_TITLE", vmcItem.ItemTitle)

						' Normal performer
						Dim iPerformer As XElement = iXd.Descendants(XName.Get("TAKE")).Elements(XName.Get("TAKE_PERSONS")).FirstOrDefault
						If (iPerformer IsNot Nothing) Then
							For Each tPerson As XElement In iPerformer.Elements(XName.Get("PERSON"))
								Dim tPersonName As String = ReadSettingFromXml(tPerson, "PERSON_NAME")
								Dim tPersonFunction As String = ReadSettingFromXml(tPerson, "PMAP_SUBFUNC")

								' Composer
								If (tPersonFunction.IndexOf("Composer", StringComparison.InvariantCulture) >= 0) Then
									If (String.IsNullOrWhiteSpace(vmcItem.Copyright.Composer)) Then
										vmcItem.Copyright.Composer = tPersonName
									Else
										vmcItem.Copyright.Composer += "/" + tPersonName
									End If
									' Irrelevant role
								ElseIf (tPersonFunction.IndexOf("Originator", StringComparison.InvariantCulture) >= 0) Then

									' Role which makes up the majority of the artist credit
								ElseIf (tPersonName > "") Then
									vmcItem.AddArtist(0, tPersonName)

								End If
							Next
						Else
							' No performers section - Alternative Performer or Creator
							Dim tPerformer As String = ReadSettingFromXml(ilTitle, "GENE_PERFORMERS")
							If (tPerformer > "") Then vmcItem.AddArtist(0, tPerformer)
						End If

						With vmcItem.Copyright
							' These GENE_ tags are read after the person list. A GENE_COMPOSERS
							' tag therefore replaces the composers joined above, and without the
							' tag the joined value stays.
							.Composer = ReadSettingFromXml(ilTitle, "GENE_COMPOSERS", .Composer)
							.Performer = ReadSettingFromXml(ilTitle, "GENE_PERFORMERS", .Performer)
							.RecordLabel = ReadSettingFromXml(ilTitle, "GENE_LABEL", .RecordLabel)
							.Publisher = ReadSettingFromXml(ilTitle, "GENE_PUBLISHER", .Publisher)
							.CopyrightTitle = ReadSettingFromXml(ilTitle, "GENE_WORK_TITLE", .CopyrightTitle)
							.ISRC = ReadSettingFromXml(ilTitle, "GENE_ISRC", .ISRC)
							.RecordingNumber = ReadSettingFromXml(ilTitle, "GENE_DISC_ID", .RecordingNumber)

						End With
						readFromFileReturnCode = MediaItem.ReadFromFileResultEnum.SimpleMetadata
					End If

				End If

			Catch ex As Exception
				' This catch is the only sidecar reader here that passes silentMode on to
				' ReportErrorTopMost. The others pass True.
				ReportErrorTopMost($"reading the metadata from the file '{xmlFilename}'", ex, silentMode)
			End Try
		End If

		Dim lstFilename As String = Path.ChangeExtension(params.InformationFilename, ".lst")
		' Legacy cart files shorter than 300 bytes are skipped. A TotalFileLength of zero or more
		' from GetCartFromFile means the cart was read.
		If (GetFileLength(lstFilename) >= 300) Then
			___BRDebug.Append($"reading legacy LST file '{lstFilename}'", DebugMode.Normal, DebugIndent.None)
			historyFiles.Add(lstFilename)
			Dim legacyCartResponse As MyriadAudioWall4.CRT_FILE_EX_V4 = MyriadAudioWall4.GetCartFromFile(lstFilename)
			If (legacyCartResponse.Classic.TotalFileLength >= 0) Then
				' Fill this vmcItem with these values
				' and clear the loops ready for a fresh import as it includes a loop to the entire track (and MF import probably won't understand it)
				vmcItem.Loops.Clear()

				MyriadAudioWall4.FillMediaFromCart(legacyCartResponse, vmcItem, False)
				readFromFileReturnCode = MediaItem.ReadFromFileResultEnum.AdvancedMetadata
			End If
		End If

		Dim annFilename As String = Path.ChangeExtension(params.InformationFilename, ".cue")
		If (GetFileLength(annFilename) > 0) Then
			___BRDebug.Append($"Reading CUE File '{annFilename}'", DebugMode.Normal, DebugIndent.None)
			historyFiles.Add(annFilename)

			Try
				' Encoding.Default reads the cue sheet in the system's ANSI code page rather than
				' UTF-8.
				Using s As StreamReader = New StreamReader(annFilename, Encoding.Default)
					Dim nowPlayingItems As New List(Of MediaNowPlayingItem)
					Dim nowPlayingItem As MediaNowPlayingItem = Nothing
					Dim cueSheetType As MyriadCore5.Media.MediaMetadata.CueSheetTypeEnum = Nothing
					While (Not s.EndOfStream)

						Dim indx As String = Await s.ReadLineAsync
						If indx Is Nothing Then Exit While
						indx = indx.Trim

						' If this is the first indx read, find the type of CUE file
						If (cueSheetType = MyriadCore5.Media.MediaMetadata.CueSheetTypeEnum.Unknown) Then
							If (indx.StartsWith("ITEM", StringComparison.InvariantCultureIgnoreCase)) Then
								cueSheetType = MyriadCore5.Media.MediaMetadata.CueSheetTypeEnum.MyriadAudioEditor
							ElseIf (indx.StartsWith("TRACK", StringComparison.InvariantCultureIgnoreCase)) Then
								cueSheetType = MyriadCore5.Media.MediaMetadata.CueSheetTypeEnum.Track
							ElseIf (indx.StartsWith("INDEX", StringComparison.InvariantCultureIgnoreCase)) Then
								cueSheetType = MyriadCore5.Media.MediaMetadata.CueSheetTypeEnum.Index
							End If
						End If
						If (cueSheetType = MyriadCore5.Media.MediaMetadata.CueSheetTypeEnum.MyriadAudioEditor AndAlso indx.StartsWith("ITEM", StringComparison.InvariantCultureIgnoreCase)) Then
							nowPlayingItem = New MediaNowPlayingItem
							Dim parts As String() = indx.Split(" "c)
							If parts.Count >= 3 Then
								[Enum].TryParse(parts(2), True, nowPlayingItem.ItemType)
							End If

							nowPlayingItems.Add(nowPlayingItem)

						ElseIf (cueSheetType = MyriadCore5.Media.MediaMetadata.CueSheetTypeEnum.Track AndAlso indx.StartsWith("TRACK", StringComparison.InvariantCultureIgnoreCase)) Then
							nowPlayingItem = New MediaNowPlayingItem
							nowPlayingItems.Add(nowPlayingItem)

						ElseIf (cueSheetType = MyriadCore5.Media.MediaMetadata.CueSheetTypeEnum.Index AndAlso indx.StartsWith("INDEX", StringComparison.InvariantCultureIgnoreCase)) Then
							nowPlayingItem = New MediaNowPlayingItem
							nowPlayingItems.Add(nowPlayingItem)

						ElseIf (nowPlayingItem IsNot Nothing) Then
							' ParseLine splits off the first word as the command. tPos marks where
							' the rest starts, so lines with no value after the command are
							' ignored.
							Dim tPos As Long = 0
							Dim cmd As String = ParseLine(indx, 0, " ", tPos)
							If (tPos > 0) Then
								Dim paramValue As String = indx.Substring(tPos).Trim
								Select Case cmd.ToUpper
									Case "INDEX"
										' In a TRACK sheet, "INDEX nn mm:ss:ff" uses cue-sheet
										' frames, 75 per second. For example "INDEX 01 03:20:45"
										' gives 3 min + 20 s + 45/75 s = 00:03:20.6 as this
										' track's start. "INDEX 00" instead sets the end of the
										' previous track, which is why at least two entries are
										' needed.
										If (cueSheetType = MyriadCore5.Media.MediaMetadata.CueSheetTypeEnum.Track) Then
											' The Index we want is derived as follows
											Dim pos As Integer = 0
											Dim nVal As Double = Val(ParseLine(paramValue, 0, " ", pos))
											Dim nLen As TimeSpan = TimeSpan.Zero
											If (pos > 0) Then
												' get the value after the |'s
												Dim _parts As String() = paramValue.Substring(pos).Trim.Split(":"c)
												If (_parts.Count >= 1) Then nLen += TimeSpan.FromMinutes(Val(_parts(0)))
												If (_parts.Count >= 2) Then nLen += TimeSpan.FromSeconds(Val(_parts(1)))
												If (_parts.Count >= 3) Then nLen += TimeSpan.FromSeconds(1.0R * Val(_parts(2)) / 75.0R)
											End If
											Select Case nVal
												Case 0
													If (nowPlayingItems.Count >= 2) Then
														nowPlayingItems.Item(nowPlayingItems.Count - 2).End = Max(nLen, TimeSpan.Zero)
													End If
												Case 1
													nowPlayingItem.Start = nLen
											End Select
										End If
									' START and END are read only in the editor format, as
									' TimeSpan text such as "00:01:30.5". Values that do not parse
									' are ignored, and negative ones are raised to zero.
									Case "START"
										If (cueSheetType = MyriadCore5.Media.MediaMetadata.CueSheetTypeEnum.MyriadAudioEditor) Then
											If (TimeSpan.TryParse(paramValue, nowPlayingItem.Start)) Then
												nowPlayingItem.Start = Max(nowPlayingItem.Start, TimeSpan.Zero)
											End If
										End If
									Case "END"
										If (cueSheetType = MyriadCore5.Media.MediaMetadata.CueSheetTypeEnum.MyriadAudioEditor) Then
											If (TimeSpan.TryParse(paramValue, nowPlayingItem.End)) Then
												nowPlayingItem.End = Max(nowPlayingItem.End, TimeSpan.Zero)
											End If
										End If

									' CUE gives a start in milliseconds. For example "CUE 2500"
									' starts the entry at 2.5 seconds.
									Case "CUE"
										nowPlayingItem.Start = TimeSpan.FromMilliseconds(Val(paramValue))

									Case "TITLE"
										nowPlayingItem.ItemTitle = paramValue.Trim(""""c)
									Case "ARTIST", "PERFORMER"
										If (paramValue > "") Then
											nowPlayingItem.Artists = New List(Of String) From {
												paramValue.Trim(""""c)
											}
										End If
									Case "ARTISTS"
										If (paramValue > "") Then
											' A pipe-separated list replaces the artists. For
											' example "A"|"B" becomes the two names A and B, with
											' spaces and quotes trimmed from each.
											nowPlayingItem.Artists = paramValue.Split("|"c).Select(
												Function(a) a.Trim(" "c, """"c)).ToList
										End If
									Case "LENGTH"
										' LENGTH is added to whatever Start is set at this point,
										' so START or CUE must come before LENGTH in the sheet.
										nowPlayingItem.End = nowPlayingItem.Start + TimeSpan.FromMilliseconds(Val(paramValue))
									Case "ALBUM"
										' Not catered for, yet
									Case "ISRC"
										' Not catered for, yet

								End Select
							End If
						End If
					End While
					' The entries are sorted by start time, so the sheet may list them in any
					' order.
					vmcItem.NowPlayingItems = (From i As MediaNowPlayingItem In nowPlayingItems Order By i.Start).ToList
				End Using
			Catch ex As Exception
				ReportErrorTopMost($"reading the metadata from the file '{annFilename}'", ex, True)
			End Try
		End If

#End Region

#Region "If Item Title still empty or same as Media ID, attempt to set it from the filename"

		' Ensure to calculate some additional items - if not already present in the metadata file. These include the following items
		If (String.IsNullOrWhiteSpace(vmcItem.ItemTitle)) Then
			' A caller-supplied FallbackTitle comes before any parsing of the filename. Split on
			' "-" is tried first, and "#" only if there is no dash.
			Dim newTitle As String = params.FallbackTitle
			If (String.IsNullOrWhiteSpace(newTitle.Trim)) Then
				' Work it out from the filename
				Dim filename As String = Path.GetFileNameWithoutExtension(params.InformationFilename)
				Dim parts As String() = filename.Split("-"c)
				If parts.Count <= 1 Then parts = filename.Split("#"c)

				Select Case parts.Count
					Case 0
						newTitle = filename
					Case 1
						' No dash recognised - cannot sort out artist and title
						newTitle = parts(0).Trim
					' For example, the name "Smith - Song" splits into "Smith " and " Song". With
					' ImportSplitFilenameTitleFirst the title is "Smith" and "Song" is added as an
					' artist. Otherwise the parts before the last become artists, giving artist
					' "Smith" and title "Song". Empty parts are not added as artists.
					Case Is >= 2
						If Me._MyriadDatabase.DatabaseSettings.Media.ImportSplitFilenameTitleFirst Then
							___BRDebug.Append($"Processing filename as Title-Artist '{filename}', parts count: {parts.Count}", DebugMode.Normal, DebugIndent.None)
							' Sort out title and artists for each part starting with the first as the title and any subsequent as extra artists
							newTitle = parts.FirstOrDefault.Trim
							For Each part As String In parts.Skip(1)
								If part > "" Then
									___BRDebug.Append($"Adding Artist '{(part.Trim)}'", DebugMode.Normal, DebugIndent.None)
									vmcItem.AddArtist(0, part.Trim)
								End If
							Next
						Else
							___BRDebug.Append($"Processing filename as Artist-Title '{filename}', parts count: {parts.Count}", DebugMode.Normal, DebugIndent.None)
							' Sort out title and artists for each part taking the last element as the title and all the rest, artists
							For Each part As String In parts.Take(parts.Count - 1)
								If part > "" Then
									___BRDebug.Append($"Adding Artist '{(part.Trim)}'", DebugMode.Normal, DebugIndent.None)
									vmcItem.AddArtist(0, part.Trim)
								End If
							Next
							newTitle = parts.LastOrDefault.Trim
						End If
						___BRDebug.Append($"NewTitle: '{If(newTitle, "")}'", DebugMode.Normal, DebugIndent.None)
				End Select
			End If

			' A title can still be blank, for example when the last part is empty after trimming.
			' It then falls back to the whole file name, and then to "<Unknown>".
			If (String.IsNullOrWhiteSpace(newTitle.Trim)) Then newTitle = Path.GetFileNameWithoutExtension(params.InformationFilename)
			If (String.IsNullOrWhiteSpace(newTitle.Trim)) Then newTitle = "<Unknown>"

			' Ensure the first section is not the same as the media ID
			Dim startMediaId As Integer = 0
			' When the leading word that ParseLine returns equals the Media ID, the text after the
			' position it reports is kept, so a library file name that starts with the ID does not
			' become part of the title.
			If ParseLine(newTitle, 1, " ", startMediaId) = mediaId.ToString Then
				If startMediaId < newTitle.Length Then newTitle = Mid(newTitle, startMediaId + 1)
			End If
			vmcItem.ItemTitle = newTitle
		End If

#End Region

#Region "Sets various settings for this item AFTER all other values have been set"

		' After everything is loaded, we may have the media category already and not need the filename
		' After all information has been read from the sources, set various settings for this item
		If (readFromFileReturnCode >= MediaItem.ReadFromFileResultEnum.BasicOnly) Then

			If (vmcItem.IngestCategoryName > "") Then

				Dim categoryId As Integer
				If (Integer.TryParse(vmcItem.IngestCategoryName, categoryId)) Then
					' If IngestCategory Name is numeric
					If (categoryId > 0 AndAlso vmcItem.IngestCategoryName.Equals(categoryId.ToInvariantString)) Then
						vmcItem.SetFirstAttribute(0, AttributeTypeInfo.AttributesTypeEnum.Category, categoryId)
						vmcItem.ItemType = MediaItemTypes.Music
					End If
				End If

				' A category is looked up by description only when none is set yet, so a numeric
				' match above is never overwritten. A match sets both the item type and the
				' category attribute for station 0.
				If vmcItem.GetFirstAttribute(0, AttributeTypeInfo.AttributesTypeEnum.Category) = 0 Then

					' Search the database for the attribute where the ItemAttDescription  = the item title
					Dim catAttr As StationAttribute = Me._MyriadDatabase.FindAttributeByDescription(vmcItem.IngestCategoryName, 0, -1, AttributeTypeInfo.AttributesTypeEnum.Category, True)
					If (catAttr IsNot Nothing) Then
						vmcItem.ItemType = catAttr.ItemType
						Dim itemAttrib As ItemAttribute = New ItemAttribute(0, AttributeTypeInfo.AttributesTypeEnum.Category, 1, catAttr.AttributeNumber)
						vmcItem.SetAttribute(itemAttrib)
					End If
				End If

			End If

		End If

		' The media range gives defaults only to items whose type is still Unknown after all
		' metadata sources, so a type from metadata keeps its sweeper flag and colours.
		If (vmcItem.ItemType = MediaItemTypes.Unknown AndAlso mediaRange IsNot Nothing) Then

			If vmcItem.ItemType = MediaItemTypes.Unknown Then vmcItem.ItemType = mediaRange.ItemType

			If (mediaRange.IsSweeper) Then vmcItem.IsSweeper = mediaRange.IsSweeper

			If (mediaRange.Settings.BackColor.HasValue) Then vmcItem.BackColor = mediaRange.Settings.BackColor.Value
			If (mediaRange.Settings.TextColor.HasValue) Then vmcItem.TextColor = mediaRange.Settings.TextColor.Value
		End If

#End Region

#Region "Override settings for this item"

		' Now forced values to override everything else
		If (params.Settings.ForceItemTitle IsNot Nothing) Then vmcItem.ItemTitle = params.Settings.ForceItemTitle

		' Can only set ONE artist name here - if there are several then everything will be seriously messed up!
		If (params.Settings.ForceFirstArtistName IsNot Nothing) Then
			' A forced artist of empty or whitespace text clears all artists. Otherwise only the
			' first artist's name is replaced and its ID reset to 0, and the other artists stay.
			If String.IsNullOrWhiteSpace(params.Settings.ForceFirstArtistName) Then
				' Set to an empty artists collection if the forced name is an empty string
				vmcItem.Artists.Clear()
			Else
				' Set the first artist  to the use supplied string
				If Not vmcItem.ArtistNames.Any Then
					vmcItem.AddArtist(0, params.Settings.ForceFirstArtistName)
				Else
					vmcItem.Artists(0).ArtistId = 0
					vmcItem.Artists(0).ArtistName = params.Settings.ForceFirstArtistName
				End If
			End If
		End If
		If (params.Settings.ForceItemDescription IsNot Nothing) Then vmcItem.ItemDescription = params.Settings.ForceItemDescription
		If (params.Settings.ForceAlbumTitle IsNot Nothing) Then vmcItem.AlbumTitle = params.Settings.ForceAlbumTitle
		If (params.Settings.ForceDisplayAs IsNot Nothing) Then vmcItem.DisplayAs = params.Settings.ForceDisplayAs
		If (params.Settings.ForceDisplayBy IsNot Nothing) Then vmcItem.DisplayBy = params.Settings.ForceDisplayBy
		' A forced colour also turns on UseCustomColors, which the colours from the media range do
		' not.
		If (params.Settings.ForceBackColor.HasValue) Then
			vmcItem.UseCustomColors = True
			vmcItem.BackColor = params.Settings.ForceBackColor.Value
		End If
		If (params.Settings.ForceTextColor.HasValue) Then
			vmcItem.UseCustomColors = True
			vmcItem.TextColor = params.Settings.ForceTextColor.Value
		End If

		' Forced markers are clamped into the music range. For example a forced intro end of 5:00
		' on music that ends at 3:30 becomes 3:30.
		If (params.Settings.ForceIntroStart IsNot Nothing) Then vmcItem.Intro.Start = params.Settings.ForceIntroStart.Value.ToRange(vmcItem.MediaLength.Start, vmcItem.MediaLength.End)
		If (params.Settings.ForceIntroEnd IsNot Nothing) Then vmcItem.Intro.End = params.Settings.ForceIntroEnd.Value.ToRange(vmcItem.MediaLength.Start, vmcItem.MediaLength.End)
		If (params.Settings.ForceHookStart IsNot Nothing) Then vmcItem.Hook.Start = params.Settings.ForceHookStart.Value.ToRange(vmcItem.MediaLength.Start, vmcItem.MediaLength.End)
		If (params.Settings.ForceHookEnd IsNot Nothing) Then vmcItem.Hook.End = params.Settings.ForceHookEnd.Value.ToRange(vmcItem.MediaLength.Start, vmcItem.MediaLength.End)
		If (params.Settings.ForceExtro IsNot Nothing) Then
			' A forced extro runs to the music end and stops the end-of-music calculation. This
			' flag only has an effect where the flag was passed earlier.
			vmcItem.Extro.SetStartAndEnd(params.Settings.ForceExtro.Value.ToRange(vmcItem.MediaLength.Start, vmcItem.MediaLength.End), vmcItem.MediaLength.End)
			calculateEndOfMusic = False
		End If
		' Forced dates arrive in UTC and are stored in local time.
		If (params.Settings.ForceStartDateUtc IsNot Nothing) Then vmcItem.StartDateTime = params.Settings.ForceStartDateUtc.Value.ToLocalTime
		If (params.Settings.ForceEndDateUtc IsNot Nothing) Then vmcItem.EndDateTime = params.Settings.ForceEndDateUtc.Value.ToLocalTime
		If (params.Settings.ForceDeleteDateUtc IsNot Nothing) Then vmcItem.DeleteDateTime = params.Settings.ForceDeleteDateUtc.Value.ToLocalTime

		If (params.Settings.ForceIsSweeper IsNot Nothing) Then vmcItem.IsSweeper = params.Settings.ForceIsSweeper.Value
		If (params.Settings.ForceEnding IsNot Nothing) Then vmcItem.Ending = params.Settings.ForceEnding.Value
		If (params.Settings.ForceFirstReleaseYear > 0) Then vmcItem.FirstReleaseYear = CShort(params.Settings.ForceFirstReleaseYear)
		If (params.Settings.ForceTimeStretchOption IsNot Nothing) Then vmcItem.TimeStretchOption = params.Settings.ForceTimeStretchOption.Value

		If (Not String.IsNullOrWhiteSpace(params.Settings.ForceExternalReference)) Then
			vmcItem.ExternalReference = params.Settings.ForceExternalReference
		ElseIf (String.IsNullOrWhiteSpace(vmcItem.ExternalReference) AndAlso Me.MyriadDatabase.DatabaseSettings.Media.ImportSetExtRefToFileTitle) Then
			vmcItem.ExternalReference = Path.GetFileNameWithoutExtension(importFilename)
		End If

		If (vmcItem.ExternalReference > "" AndAlso Me.MyriadDatabase.DatabaseSettings.Media.ExternalReferencesMustBeUnique) Then
			' When references must be unique and another item already uses this one, the reference
			' is dropped. The import goes ahead without a reference.
			Dim foundExtRef As List(Of Integer) = Await ReadMediaIdsByExternalReferenceAsync(vmcItem.ExternalReference, mediaId, silentMode)
			If (foundExtRef IsNot Nothing AndAlso foundExtRef.Count > 0) Then
				vmcItem.ExternalReference = Nothing
			End If
		End If
		' The timings are checked after all forced markers and before the forced item type, so a
		' forced type is not changed by this check.
		vmcItem.CheckTimings()
		If (params.Settings.ForceItemType IsNot Nothing) Then vmcItem.ItemType = params.Settings.ForceItemType.Value

		' Replacement for item_attributes
		Dim applicableStations As List(Of StationInfo)
		If (Me._MyriadDatabase.DatabaseSettings.Media.EnablePerStationAttributes) Then
			' With per-station attributes, station 0 and every station without a parent count.
			' Otherwise only station 0 counts. Stations(0) must exist in that case.
			applicableStations = (From s As StationInfo In Me._MyriadDatabase.Stations.Values Where s.StationId = 0 OrElse Not s.ParentStationId.HasValue).ToList
		Else
			applicableStations = New List(Of StationInfo) From {Me._MyriadDatabase.Stations(0)}
		End If

		' Ignoring source attributes clears them before the forced attributes go in, so only the
		' forced ones remain.
		If (params.Settings.IgnoreSourceItemAttributes) Then
			vmcItem.IngestCategoryName = Nothing
			vmcItem.ItemAttributes.Clear()
		End If

		If (params.Settings.ForceAttributes IsNot Nothing) Then
			For Each itemAttribute As ItemAttribute In params.Settings.ForceAttributes
				vmcItem.SetAttribute(itemAttribute)
			Next
		End If

		' Loops over a copy, so attributes can be removed while looping. Any attribute for a
		' station outside the applicable list is dropped, including forced ones.
		For Each itemAttribute As ItemAttribute In vmcItem.ItemAttributes.ToList
			' Is this stationattribute requested within the list of applicable attribute IDs?
			If (Not (From s As StationInfo In applicableStations Where s.StationId = itemAttribute.StationId).Any) Then
				' No - Remove it
				vmcItem.ItemAttributes.Remove(itemAttribute)
			End If
		Next

		' Replacement for the item_scheduling section
		If (params.Settings.ForceItemScheduling IsNot Nothing) Then
			vmcItem.ItemScheduling = params.Settings.ForceItemScheduling
		End If

		' When new items may not be scheduled, every existing scheduling entry is inhibited, and
		' an inhibited entry is created for each applicable station that has none.
		If (Not Me._MyriadDatabase.DatabaseSettings.Media.SetNewItemsToAllowedToSchedule) Then
			If (vmcItem.ItemScheduling Is Nothing) Then vmcItem.ItemScheduling = New Dictionary(Of Integer, MediaItemScheduling)
			If (vmcItem.ItemScheduling.Count > 0) Then
				For Each mis As MediaItemScheduling In vmcItem.ItemScheduling.Values
					mis.SchedulingInhibited = True
				Next
			End If
			For Each applicableStation As StationInfo In applicableStations
				If (vmcItem.ItemScheduling.ContainsKey(applicableStation.StationId)) Then
					vmcItem.ItemScheduling(applicableStation.StationId).SchedulingInhibited = True
				Else
					Dim newMis As MediaItemScheduling = New MediaItemScheduling(applicableStation.StationId) With {.SchedulingInhibited = True}
					vmcItem.ItemScheduling.Add(newMis.StationId, newMis)
				End If
			Next
		End If
		' Runs after the block above, so an explicit ForceSchedulingInhibited value always wins.
		' For example False here re-enables scheduling that the database setting had just
		' inhibited.
		If (params.Settings.ForceSchedulingInhibited IsNot Nothing) Then
			If (vmcItem.ItemScheduling Is Nothing) Then vmcItem.ItemScheduling = New Dictionary(Of Integer, MediaItemScheduling)
			If (vmcItem.ItemScheduling.Count > 0) Then
				For Each mis As MediaItemScheduling In vmcItem.ItemScheduling.Values
					mis.SchedulingInhibited = params.Settings.ForceSchedulingInhibited.Value
				Next
			End If
			For Each applicableStation As StationInfo In applicableStations
				If (vmcItem.ItemScheduling.ContainsKey(applicableStation.StationId)) Then
					vmcItem.ItemScheduling(applicableStation.StationId).SchedulingInhibited = params.Settings.ForceSchedulingInhibited.Value
				Else
					Dim newMis As MediaItemScheduling = New MediaItemScheduling(applicableStation.StationId) With {.SchedulingInhibited = params.Settings.ForceSchedulingInhibited.Value}
					vmcItem.ItemScheduling.Add(newMis.StationId, newMis)
				End If
			Next
		End If

#End Region

		If (String.IsNullOrWhiteSpace(params.Settings.ForceOriginalMediaLocation)) Then
			' The location is recorded from the information file, turned into a UNC path where
			' possible, unless a location is forced.
			vmcItem.OriginalMediaLocation = ConvertFilePathToUncPathEx(params.InformationFilename, silentMode)
		Else
			vmcItem.OriginalMediaLocation = params.Settings.ForceOriginalMediaLocation
		End If

#Region "If MediaId = 0, then this ID is the same as the current library Id for this item, otherwise look for a file"

		Dim importMediaItemFile As Boolean = False
		' the same ID as FROM - simply create the links and attach a small thumb and medium thumb icon for this item
		If (importFileInLibrary) Then
			Dim libraryImagePath As String = Me.GetMediaItemImageFilename(mediaId, DataLocations.LocationTypeEnum.ManageImageLocation)
			If (CheckFileExists(libraryImagePath)) Then
				Dim mItemImage As New MediaImage() With {
					.Location = libraryImagePath,
					.SmallThumbnailLocation = Me.GetMediaItemImageFilename(mediaId, DataLocations.LocationTypeEnum.ManageImageLocation, 0, MediaImage.ImageTypeEnum.SmallThumbNail),
					.MediumThumbnailLocation = Me.GetMediaItemImageFilename(mediaId, DataLocations.LocationTypeEnum.ManageImageLocation, 0, MediaImage.ImageTypeEnum.MediumThumbnail)
				}
				Me.CreateItemImageThumbnails(mItemImage)
				vmcItem.ImageLocations.Add(mItemImage)
			End If
		Else
			If (params.IsHeaderOnlyImport) Then
			Else
				' The copy is done by ImportMediaFileIntoMediaLocationAsync. Its failure result is
				' returned as it is, with no reservation release here.
				Dim res As ImportMediaFileResult = Await ImportMediaFileIntoMediaLocationAsync(mediaId, vmcItem, importFilename, params, reservedExisting, mediaRange, calculateMusic, calculateEndOfMusic, silentMode)
				If (res.Success = False) Then
					___BRDebug.ExitMethod2(DebugMode.Normal, "importMediaFileIntoLocation failed")
					Return res
				End If
			End If

#Region "Read in associated files if any (vmf, mt1, mt2, mt3)"

			With vmcItem
				If (params.PostImportActionsProgress IsNot Nothing) Then
					params.PostImportActionsProgress.Caption = "Reading associated files"
					params.PostImportActionsProgress.Progress = 0
				End If
				' Images are rebuilt from scratch. Temporary images extracted from the file are
				' imported with numbers 1, 2 and so on, and each temporary file is deleted even if
				' its import failed.
				.ImageLocations.Clear()
				If (.TemporaryImageFiles.Count > 0) Then
					For Each tf As String In .TemporaryImageFiles
						Dim newImageItem As MediaImage = Me.ImportImageForMediaItemInternal(mediaId, tf, .ImageLocations.Count + 1, False, silentMode)
						If (newImageItem IsNot Nothing) Then
							.ImageLocations.Add(newImageItem)
						End If
						Try
							If DbCoreShared.UseDFSCompatibility Then
								DFSDelete(tf)
							Else
								File.Delete(tf)
							End If
						Catch ex As Exception
						End Try
					Next
				End If

				' These are checked before related files are scanned, so .txt or .dab files never
				' add a second note of a kind the media file already has.
				Dim hasTranscribedNotes As Boolean = (From f As MediaNote In .Notes Where f.NoteType = NoteType.NotesTypeEnum.TextNotes).Count > 0
				Dim hasDabScripts As Boolean = (From f As MediaNote In .Notes Where f.NoteType = NoteType.NotesTypeEnum.DabScripts).Count > 0
				' Search for all other files related to this new file
				Try
					' Finds every file in the same folder whose name starts with the import file's
					' name. For example "song.wav" also matches "song.txt" and "songbook.jpg".
					Dim relatedFiles As ReadOnlyCollection(Of String) = FileIO.FileSystem.GetFiles(Path.GetDirectoryName(importFilename), FileIO.SearchOption.SearchTopLevelOnly, Path.GetFileNameWithoutExtension(importFilename) & "*.*")
					___BRDebug.Append($"Number related files= {relatedFiles.Count}", DebugMode.Normal, DebugIndent.None)
					For rf As Integer = 1 To relatedFiles.Count
						Dim relFile As String = relatedFiles(rf - 1)
						Dim relExt As String = Path.GetExtension(relFile).ToLower
						Select Case (relExt)
							Case ".lst"
								' already processed
							Case ".inf"
								' Legacy .inf files may sometimes be present from autorecorder. These store the metadata for the radio stations recordings
								' We will import these in situations where they are present
								MyriadAudioWall4.FillMediaFromInfFile(relFile, vmcItem)
							Case ".txt"
								' Any transcribed notes - these are imported into the MF file (but not into the VMC file as before). Only import if there are no TXT notes embedded in the file
								If (Not hasTranscribedNotes) Then
									Try
										Dim newRelatedText As String = File.ReadAllText(relFile).Trim
										If (Not String.IsNullOrWhiteSpace(newRelatedText)) Then
											.Notes.Add(New MediaNote(newRelatedText, NoteType.NotesTypeEnum.TextNotes))
										End If
									Catch ex As Exception
									End Try
								End If
							Case ".dab"
								' Any DAB scripts - these are imported into the MF file. Only import if there are no DAB scripts embedded in the file
								If (Not hasDabScripts) Then
									Try
										Dim newRelatedText As String = File.ReadAllText(relFile).Trim
										If (Not String.IsNullOrWhiteSpace(newRelatedText)) Then
											.Notes.Add(New MediaNote(newRelatedText, NoteType.NotesTypeEnum.DabScripts))
										End If
									Catch ex As Exception
									End Try
								End If

							Case ".wav", ".ogg", ".mp3", ".mp2"
								' The original media sound file - already imported in think

							Case "." & Me._MyriadDatabase.DatabaseSettings.Media.DefaultImageFileExtension.ToLower
								Dim newImageItem As MediaImage = Me.ImportImageForMediaItemInternal(mediaId, relFile, .ImageLocations.Count + 1, False, silentMode)
								If (newImageItem IsNot Nothing) Then
									.ImageLocations.Add(newImageItem)
								End If
							Case Else
								' Ignore everything else - may wish to add to this in future
						End Select
						' The scan fills the first half of the progress bar in proportion to the
						' files handled. For example 2 of 4 files shows 25. The bar is then set to
						' 100 when the scan ends.
						If (params.PostImportActionsProgress IsNot Nothing) Then params.PostImportActionsProgress.Progress = (rf / relatedFiles.Count) * 50
					Next
				Catch ex As Exception
					ReportError("checking for files related to this Media file (although the media file is importing correctly apart from this)", ex, silentMode)
				End Try
				If (params.PostImportActionsProgress IsNot Nothing) Then params.PostImportActionsProgress.Progress = 100
			End With


#Region "check for deleting the original file"

			' Deletion happens only after the media import and the related-file scan have
			' succeeded. Errors deleting sidecar files are not reported, unlike errors deleting
			' the main file.
			If (params.Flags And ImportMediaFileParams.ImportFlags.DeleteOriginal) Then
				' First delete the main (SF) audio file
				___BRDebug.Append("deleting existing file", DebugMode.Normal, DebugIndent.None)

				If (File.Exists(importFilename)) Then
					Try
						If DbCoreShared.UseDFSCompatibility Then
							DFSDelete(importFilename)
						Else
							File.Delete(importFilename)
						End If
					Catch ex As Exception
						ReportErrorTopMost($"deleting the original file '{importFilename}'", ex, silentMode)
					End Try
				End If

				' Delete all admin files
				For Each imp As String In historyFiles
					If File.Exists(imp) Then
						Try
							If DbCoreShared.UseDFSCompatibility Then
								DFSDelete(imp)
							Else
								File.Delete(imp)
							End If
						Catch ex As Exception
						End Try
					End If
				Next

				' This also removes a .cue next to the audio file, which differs from the one in
				' historyFiles when metadata came from a separate information file.
				Dim abcFilename As String = Path.ChangeExtension(importFilename, "cue")
				If File.Exists(abcFilename) Then
					Try
						If DbCoreShared.UseDFSCompatibility Then
							DFSDelete(abcFilename)
						Else
							File.Delete(abcFilename)
						End If
					Catch ex As Exception
					End Try
				End If

			End If

#End Region

#End Region

		End If

#End Region

#Region "Completing"

		With params
			vmcItem.MediaId = mediaId

			' Related items known only by external reference get an ID looked up here. Those still
			' at 0 after the validation delegate are removed before writing.
			If (vmcItem.RelatedMediaItems IsNot Nothing AndAlso vmcItem.RelatedMediaItems.Count > 0) Then
				For Each ri As MediaItem In vmcItem.RelatedMediaItems
					If ri.MediaId = 0 AndAlso ri.ExternalReference > "" Then
						Dim newMid As Integer = Await FindMediaIdByExternalReferenceAsync(ri.ExternalReference, silentMode)
						If newMid > 0 Then ri.MediaId = newMid
					End If
				Next
			End If

			Try
				' The caller's validation delegate can change the item before it is written. Its
				' exceptions are ignored, so a failing delegate does not stop the import.
				If (.MediaWriteValidationDelegate IsNot Nothing) Then .MediaWriteValidationDelegate.Invoke(vmcItem)
			Catch ex As Exception

			End Try

			If (vmcItem.RelatedMediaItems IsNot Nothing AndAlso vmcItem.RelatedMediaItems.Count > 0) Then
				Try
					For Each ri As MediaItem In vmcItem.RelatedMediaItems.ToList
						If ri IsNot Nothing AndAlso ri.MediaId = 0 Then
							vmcItem.RelatedMediaItems.Remove(ri)
						End If
					Next
				Catch ex As Exception
				End Try
			End If

			Dim writeMediaFlags As WriteMediaItemFlags
			' Write the VMC item to the database here
			If (Not .IsHeaderOnlyImport And Not .InhibitWriteToMediaFile) Then writeMediaFlags = writeMediaFlags Or WriteMediaItemFlags.WriteMetadataToFile
			If (silentMode) Then writeMediaFlags = writeMediaFlags Or WriteMediaItemFlags.SilentMode
			If (.PreserveLastModifiedDate) Then writeMediaFlags = writeMediaFlags Or WriteMediaItemFlags.InhibitAutoUpdateLastModified

			' The reservation is released only on this failure. On success WriteItem's stored
			' status replaces it.
			If (Not WriteItem(vmcItem, MediaItem.AdditionalInfoEnum.Full, writeMediaFlags)) Then
				If (reservedExisting) Then
					Await ReleaseReservedItemAsync(mediaId, silentMode)
					reservedExisting = False
				End If
				If (.WriteHistory) Then
					LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.ImportedMediaFile, mediaId, .InformationFilename, "Couldn't write the media item to the database")
				End If
				' Failed to write the item to the database
				___BRDebug.ExitMethod2(DebugMode.Normal, "failed to write item to database")
				Return New ImportMediaFileResult(False, $"failed to write item to database ({vmcItem.ToString})")
			End If

			' Advert lines are written only after the item exists. Lines whose station is unknown,
			' has no settings, or does not schedule adverts are dropped. The rest get Reference 0
			' and the new Media ID before writing.
			If Not params.Settings.IgnoreSourceItemAdvertLines AndAlso
				vmcItem.ItemType = MediaItemTypes.Advert AndAlso
				mediaItems IsNot Nothing AndAlso mediaItems.Any Then

				' location to hold actual advert entries to be stored
				' if error found, this entry will be ignored and not imported
				For Each advertLine As AdvertLine In mediaItems.ToList
					' ensure the station id is still valid
					If Not _MyriadDatabase.Stations.ContainsKey(advertLine.StationId) Then
						' this advert line is not valid for the current import
						mediaItems.Remove(advertLine)
					Else
						Dim stSettings As StationSettings = _MyriadDatabase.GetStationSettings(_MyriadDatabase.GetStationAttributesId(advertLine.StationId), silentMode)
						If stSettings Is Nothing Then
							' this advert line is not valid for the current import
							mediaItems.Remove(advertLine)
						ElseIf (Not stSettings.Scheduling.ScheduleAdverts) Then
							' this advert line is not valid for the current import
							mediaItems.Remove(advertLine)
						Else
							advertLine.Reference = 0
							advertLine.MediaId = mediaId
						End If

					End If
				Next
				If mediaItems.Count > 0 Then
					' Write them into the database
					Await _MyriadDatabase.AdvertsStorage.WriteAdvertLinesAsync(vmcItem, mediaItems, silentMode)
				End If
			End If

			' A waveform is created only for full imports when peak files are enabled and set to
			' be created on import. Its result goes to the progress item when there is one.
			If ((Not .IsHeaderOnlyImport AndAlso _MyriadDatabase.DatabaseSettings.Media.PeakFilesEnabled) And _MyriadDatabase.DatabaseSettings.Media.PeakFilesCreateOnImport) Then
				If (params.CreatePeakFileProgress IsNot Nothing) Then
					params.CreatePeakFileProgress.Caption = "Creating Waveform '" & vmcItem.ItemTitle & "'"
				End If
				Dim success As Boolean = CreatePeakFile(vmcItem, params.CreatePeakFileProgress, False, silentMode) IsNot Nothing
				If (params.CreatePeakFileProgress IsNot Nothing) Then
					params.CreatePeakFileProgress.Success = If(success, SuccessEnum.Success, SuccessEnum.Failure)
				End If
			End If

			If (.Settings.ForceGenerateRemotePreviews) Then
				Dim previewCreator As Previews.BulkPreviewCreator = New Previews.BulkPreviewCreator With {.CurrentProgress = params.GenerateRemotePreviewsProgress}
				' Previews are generated for this one ID by giving the bulk creator a range that
				' starts and ends at mediaId.
				previewCreator.CreatePreviewFiles(Me._MyriadDatabase, New Previews.BulkPreviewCreator.CreatePreviewFilesParams With {.StartId = mediaId, .EndId = mediaId, .SilentMode = True})
			End If

			' Unless the caller asked to keep them temporary, the temporary file attribute is
			' cleared on each file the item has in the media location.
			If (.Flags And ImportMediaFileParams.ImportFlags.SetFileAttrTemporary) = 0 Then
				' usually remove the temp attributes
				___BRDebug.Append("Clearing Temp Attributes", DebugMode.Normal, DebugIndent.None)
				___BRDebug.Append($"Clearing T Attribute from the file '{vmcItem.MediaLocation}'", DebugMode.Normal, DebugIndent.None)
				Dim mfs As List(Of String) = Me.GetMediaItemFiles(mediaId, DataLocations.LocationTypeEnum.ManageMediaLocation, True)
				For d As Integer = 1 To mfs.Count
					ClearTemporaryFileAttribute(mfs(d - 1))
				Next
			End If
			If (.WriteHistory) Then
				LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.ImportedMediaFile, mediaId, .InformationFilename, "", DirectoryEventStatusEnum.Success)
			End If
			If (.Flags And ImportMediaFileParams.ImportFlags.PreventCallbacks) = 0 Then
				' The completion event reuses the preview arguments, so handlers see the same ID
				' and file name, plus the imported item.
				RaiseEvent ActionEvent(Me, New MyriadMediaActionEventArgs(previewArgs) With {.ParamObject = vmcItem})
			End If
		End With

		___BRDebug.ExitMethod2(DebugMode.Normal, "Success")
		' The successful result carries the written MediaItem, including the ID, images and
		' metadata applied above.
		Return New ImportMediaFileResult(True, "", vmcItem)

#End Region

	End Function

#End Region

#End Region

End Class
