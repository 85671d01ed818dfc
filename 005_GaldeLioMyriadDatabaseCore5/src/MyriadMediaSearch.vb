' Runs a media library search. SearchMediaAsync turns a SearchMediaParams object into one
' parameterised SELECT over Media, its artists and, when needed, attribute and scheduling rows,
' runs it, and wraps each matching row as a MediaItem in a SearchMediaResults. The query is built
' in stages in one StringBuilder: the column list from AdditionalInfo and AdditionalFields, then
' joins, a MediaId range, date and hour restrictions, attribute filters, then either basic
' free-text filters or advanced per-field filters, a year range and an ORDER BY. SQL parameters
' are collected in a list as each clause is written and are attached to the command only just
' before it runs. The caller's params object is changed in place, and Nothing is returned for
' missing params, cancellation or any failure.
Imports System.Data.SqlClient
Imports GaldeLio.MyriadMediaEngineCore5

Partial Public Class MyriadMedia
	Implements IMedia

	''' <summary>
	''' Callers must handle three outcomes: a result object (possibly with zero items), Nothing, or
	''' an early empty result when cancellation is seen right after the reader opens.
	''' </summary>
	Public Async Function SearchMediaAsync(ByVal params As SearchMediaParams) As Task(Of IMedia.SearchMediaResults) Implements IMedia.SearchMediaAsync
		Debug.EnterMethod()

		' A null params gives Nothing rather than an exception, the same as a failed or cancelled
		' search.
		If params Is Nothing Then
			Debug.Append("SearchMedia aborted As no Params")
			Debug.ExitMethod()
			Return Nothing
		End If

		' p and params refer to the same object, so every assignment through p (LastYear,
		' AdditionalInfo) is visible to the caller after the search.
		Dim p = params
		Debug.Append($"Params: {params.ToString}")

		Dim firstMediaIdInDb As Integer = 1
		' The upper bound defaults to the highest MediaId the database reports, so an unrestricted
		' search covers the whole table.
		Dim lastMediaIdInDb As Integer = _MyriadDatabase.MaxMediaId

		Dim firstMediaId As Integer = firstMediaIdInDb
		' An override wins over the advanced range, and the advanced value is used only when
		' advanced MediaId search is on and the id passes IsMediaIdValid. For example, with
		' override 0 and advanced search off, the range starts at 1; with override 500, it starts
		' at 500 unless that id fails validation.
		If p.OverrideFirstMediaId > 0 Then
			firstMediaId = p.OverrideFirstMediaId
		Else
			If params.SearchMediaIdAdvanced AndAlso IsMediaIdValid(p.FirstMediaIdAdvanced) Then
				firstMediaId = p.FirstMediaIdAdvanced
			End If
		End If
		' Whatever source was chosen, an invalid start falls back to 1, so @FirstMedia always
		' receives a value.
		If Not IsMediaIdValid(firstMediaId) Then firstMediaId = 1
		Dim lastMediaId As Integer = lastMediaIdInDb

		If p.OverrideLastMediaId > 0 Then
			lastMediaId = p.OverrideLastMediaId
		Else
			If params.SearchMediaIdAdvanced AndAlso IsMediaIdValid(p.LastMediaIdAdvanced) Then
				lastMediaId = p.LastMediaIdAdvanced
			End If
		End If
		' An invalid end falls back to MaxMediaId, so the range is never left open.
		If Not IsMediaIdValid(lastMediaId) Then lastMediaId = _MyriadDatabase.MaxMediaId

		' This keeps the later BETWEEN @FirstYear And @LastYear from being empty. FirstYear 1995
		' with LastYear 1990 becomes 1995 to 1995.
		If p.FirstYear > p.LastYear Then p.LastYear = p.FirstYear

		Dim sql_loadCopyrightInfo As Boolean
		Dim sql_restrictSongSchedulingInhibitions As Boolean

		' Only rows that pass the client-side checks in the read loop are added here.
		Dim mis As New MediaItems


		Try
			Using mdbConn As SqlClient.SqlConnection = Await _MyriadDatabase.GetNewDbConnectionAsync(False)

				' Parameters are gathered while the SQL text is written and are added to the
				' command in one step after all clauses exist. Any clause that uses a name must
				' also add it here (or to the command) or execution fails.
				Dim adparams As New List(Of SqlParameter)()

				' Create and execute an SQL statement.
				Dim selectMain As New Text.StringBuilder("SELECT DISTINCT ")

				' The TOP value is a parameter. It is bound at command time under the same
				' LimitNumberOfResults > 0 condition, so the placeholder and its value always
				' appear together.
				If p.LimitNumberOfResults > 0 Then selectMain.AppendFormat(" TOP (@LimitNumberOfResults) ")

				If params.AdvancedMode Then
					sql_loadCopyrightInfo = sql_loadCopyrightInfo Or params.UseCRTitle
					sql_loadCopyrightInfo = sql_loadCopyrightInfo Or params.UseCRPerformer
					sql_loadCopyrightInfo = sql_loadCopyrightInfo Or params.UseCRRecordingNo
					sql_loadCopyrightInfo = sql_loadCopyrightInfo Or params.UseCRLabel
					sql_loadCopyrightInfo = sql_loadCopyrightInfo Or params.UseCRComposer
					sql_loadCopyrightInfo = sql_loadCopyrightInfo Or params.UseCRLyricist
					sql_loadCopyrightInfo = sql_loadCopyrightInfo Or params.UseCRPublisher
					sql_loadCopyrightInfo = sql_loadCopyrightInfo Or params.UseCRPromoter
					sql_loadCopyrightInfo = sql_loadCopyrightInfo Or params.UseCRAddress
					sql_loadCopyrightInfo = sql_loadCopyrightInfo Or params.UseCRISRC
					sql_loadCopyrightInfo = sql_loadCopyrightInfo Or params.UseCRPRS
					sql_loadCopyrightInfo = sql_loadCopyrightInfo Or params.UseCRLicense
					sql_loadCopyrightInfo = sql_loadCopyrightInfo Or params.UseCRTotalDuration
					sql_loadCopyrightInfo = sql_loadCopyrightInfo Or params.UseCRMusicDuration
					sql_loadCopyrightInfo = sql_loadCopyrightInfo Or params.UseCRCustom1
					sql_loadCopyrightInfo = sql_loadCopyrightInfo Or params.UseCRCustom2
					sql_loadCopyrightInfo = sql_loadCopyrightInfo Or params.UseCRCustom3
					sql_loadCopyrightInfo = sql_loadCopyrightInfo Or params.UseCRCustom4
					' These AdditionalInfo flags must be settled before AddReadMediaSelectSql
					' receives AdditionalInfo, because the select is built once from it. Clearing
					' the bits also removes them when a caller left them set from an earlier
					' search.
					If sql_loadCopyrightInfo Then
						p.AdditionalInfo = p.AdditionalInfo Or MediaItem.AdditionalInfoEnum.Copyright
					Else
						p.AdditionalInfo = p.AdditionalInfo And (Not MediaItem.AdditionalInfoEnum.Copyright)
					End If
					If params.SearchNotesAdvanced Then
						p.AdditionalInfo = p.AdditionalInfo Or MediaItem.AdditionalInfoEnum.LoadMNNotes
					Else
						p.AdditionalInfo = p.AdditionalInfo And (Not MediaItem.AdditionalInfoEnum.LoadMNNotes)
					End If
					' Delete-date searches and album searches turn on the AllDates and Album flags
					' so the later filters and the reader have that data.
					If p.UseDeleteDate Then p.AdditionalInfo = p.AdditionalInfo Or MediaItem.AdditionalInfoEnum.AllDates
					If p.SearchAlbumTitle Then p.AdditionalInfo = p.AdditionalInfo Or MediaItem.AdditionalInfoEnum.Album

					' An advanced scheduling-inhibited filter needs the MediaScheduling join that
					' this flag adds.
					If p.UseSchedulingInhibited Then
						sql_restrictSongSchedulingInhibitions = True
					End If
				End If

				' Date and hour restriction reads MediaScheduling.NumericIntValueN in the WHERE
				' clause, so the join must be added whenever restrictions apply.
				If Not p.BypassDateHourRestrictions Then
					sql_restrictSongSchedulingInhibitions = True
				End If

				' ToList gives a separate list, so adding SepMins below does not alter
				' p.AdditionalFields. The reader is given a fresh copy without it.
				Dim selectFields As List(Of String) = p.AdditionalFields.ToList


				If p.UseOrderByMostRested Then
					Dim sepLogTableName As String = MyriadLog.GetLogTableName(p.OrderByMostRestedStationID)
					' SepMins is the smallest absolute gap in minutes between @SeparationDateTime
					' and any log row for this media with ItemStatus 2 in that station's log
					' table. A row with no estimated start is measured against a fixed fallback
					' timestamp.
					Dim sepStatusSelector As String = $"(SELECT MIN(ABS(DATEDIFF(minute, @SeparationDateTime, ISNULL([{sepLogTableName}].EstimatedStartDateUtc, '2000-01-01 00:00:00')))) 
		FROM [{sepLogTableName}] WHERE [{sepLogTableName}].MediaId=Media.MediaId  AND [{sepLogTableName}].ItemStatus={2} )"
					' Items with no matching log rows get Int32.MaxValue minutes, so under ORDER
					' BY SepMins DESC they come first. The column is put in the select list
					' because SQL Server requires ORDER BY items of a SELECT DISTINCT to be
					' selected.
					sepStatusSelector = $"COALESCE({sepStatusSelector},2147483647) as SepMins"
					selectFields.Add(sepStatusSelector)
					adparams.Add(New SqlParameter("@SeparationDateTime", Data.SqlDbType.DateTime) With {.Value = p.OrderByMostRestedFromDateTimeUtc})
				End If

				AddReadMediaSelectSql(selectMain, p.AdditionalInfo, selectFields)

				With selectMain
					' The artist tables are inner-joined to each other and then left-joined to
					' Media, so items without artists are kept.
					.Append("LEFT OUTER JOIN Artists INNER JOIN MediaArtists On Artists.ArtistId = MediaArtists.ArtistId On " &
									   "MediaArtists.MediaId=Media.MediaId")

					Dim joinAttribsToMedia As Boolean = False

					' RequiredAttributes is read without a null check, so it must be non-null.
					' AlternativeAttributes may be Nothing, which counts as empty.
					If params.RequiredAttributes.Any Then joinAttribsToMedia = True
					If params.AlternativeAttributes?.Any Then joinAttribsToMedia = True

					If joinAttribsToMedia Then
						.Append(
							 " LEFT OUTER JOIN MediaAttributes On Media.MediaId=MediaAttributes.MediaId AND " &
							 "(MediaAttributes.StationId=@StationID) ")
					End If

					' The join is limited to this station's General scheduling rows, so the
					' per-weekday columns read below come from at most that row set. Items with no
					' such row still appear, with NULL columns.
					If sql_restrictSongSchedulingInhibitions Then
						Dim joinMediaSchedulingStr As String = " LEFT OUTER JOIN MediaScheduling ON Media.MediaId = MediaScheduling.MediaId " &
																   "AND ((MediaScheduling.StationId=@StationID) "
						joinMediaSchedulingStr &= " AND (MediaScheduling.SchedulingItemType = " & CInt(MediaItemScheduling.SchedulingItemTypeEnum.General) & ")"

						joinMediaSchedulingStr &= ")"

						.Append(joinMediaSchedulingStr)
					End If

					' One station id feeds @StationId for both the attribute and the scheduling
					' joins.
					Dim stationId As Integer = p.AttributesStationId

					adparams.Add(New SqlParameter("@StationId", Data.SqlDbType.Int) With {.Value = stationId})

					.AppendLine("")

					.AppendLine("")

					' The WHERE always begins with the MediaId range, so every later clause can
					' safely start with AND.
					.Append(" WHERE Media.MediaId>=@FirstMedia And Media.MediaId <=@LastMedia")

					If Not p.BypassDateHourRestrictions Then
						' A missing restriction date, or one not above the smallest SQL datetime,
						' falls back to the current UTC time. The same instant is compared against
						' the item's start and end dates, and a NULL on either side counts as
						' unlimited.
						Dim restrictDateTime As Date = If(p.DateHourRestrictionsDateUtc.HasValue AndAlso p.DateHourRestrictionsDateUtc.Value > SqlTypes.SqlDateTime.MinValue.Value, p.DateHourRestrictionsDateUtc.Value, Date.UtcNow)
						.AppendLine(" AND (Media.StartDateUtc IS NULL OR Media.StartDateUtc <= @RestrictDateTime) AND (Media.EndDateUtc IS NULL OR Media.EndDateUtc >= @RestrictDateTime) ")
						adparams.Add(New SqlParameter("@RestrictDateTime", Data.SqlDbType.DateTime) With {.Value = restrictDateTime})

						' Weekday with Monday first gives 1 to 7 and picks column NumericIntValue1
						' to 7. The hour becomes a single bit: local hour 14 gives 2^14 = 16384.
						' The item passes when that bit is clear in the day's value or the value
						' is NULL.
						Dim weekdayNumber As Integer = Weekday(restrictDateTime.ToLocalTime, FirstDayOfWeek.Monday)
						Dim hour As Double = Math.Pow(2, restrictDateTime.ToLocalTime.Hour)
						.AppendLine($" AND ((MediaScheduling.NumericIntValue{weekdayNumber.ToInvariantString} & {hour} =0) OR (MediaScheduling.NumericIntValue{weekdayNumber.ToInvariantString} IS NULL)) ")
					End If


					' Each inner list is one OR group, and the groups are ANDed. For example,
					' [[type 3 number 5, type 3 number 7], [type 4 any]] gives AND (EXISTS number
					' 5 Or EXISTS number 7) AND (EXISTS type 4). Empty or null groups add nothing.
					If p.AlternativeAttributes?.Any Then
						For Each aas As List(Of ItemAttribute) In p.AlternativeAttributes
							If aas?.Any Then
								selectMain.Append(" And (")
								For Each vvv As ItemAttribute In aas
									' AttributeNumber -1 matches any attribute of that type. 0
									' matches items with no attribute of that type or with number
									' 0. Any other value must match exactly. Station, type and
									' number are written as integer literals rather than
									' parameters.
									Select Case vvv.AttributeNumber
										Case -1
											selectMain.Append($" EXISTS (SELECT TOP 1 MediaId FROM MediaAttributes WHERE MediaId = Media.MediaId AND " &
															  $" MediaAttributes.StationId={vvv.StationId} AND MediaAttributes.AttributeType={CInt(vvv.AttributeType)})")
										Case 0
											selectMain.Append(" ( ")
											selectMain.Append($" NOT EXISTS (SELECT TOP 1 MediaId FROM MediaAttributes WHERE MediaId = Media.MediaId AND " &
															  $" MediaAttributes.StationId={vvv.StationId} AND MediaAttributes.AttributeType={CInt(vvv.AttributeType)}) ")
											selectMain.Append($" OR EXISTS (SELECT TOP 1 MediaId FROM MediaAttributes WHERE MediaId = Media.MediaId AND " &
															  $" MediaAttributes.StationId={vvv.StationId} AND MediaAttributes.AttributeType={CInt(vvv.AttributeType)} And MediaAttributes.AttributeNumber={vvv.AttributeNumber})")
											selectMain.Append(" ) ")
										Case Else
											selectMain.Append($" EXISTS (SELECT TOP 1 MediaId FROM MediaAttributes WHERE MediaId = Media.MediaId AND " &
															  $" MediaAttributes.StationId={vvv.StationId} AND MediaAttributes.AttributeType={CInt(vvv.AttributeType)} And MediaAttributes.AttributeNumber={vvv.AttributeNumber})")
									End Select

									' The separator goes between entries only, so a group of one
									' becomes a plain "(EXISTS ...)".
									If vvv IsNot aas.Last Then selectMain.Append(" Or ")
								Next
								selectMain.Append(") ")
							End If
						Next
					End If

					' The same three AttributeNumber cases apply as for alternative attributes,
					' but all entries share one group. They are joined with And only in
					' RequiresAll mode and with Or in every other mode.
					If p.RequiredAttributes.Any Then
						'create a set of Ands with exists statements, 
						Dim requiredAttributeseparator As String = If(params.RequiredAttributesMode <> SearchMediaParams.RequiredModeEnum.RequiresAll, " Or ", " And ")

						selectMain.Append(" And (")
						For Each vvv As ItemAttribute In p.RequiredAttributes
							Select Case vvv.AttributeNumber
								Case -1
									selectMain.Append($" EXISTS (SELECT TOP 1 MediaId FROM MediaAttributes WHERE MediaId = Media.MediaId AND " &
															  $" MediaAttributes.StationId={vvv.StationId} AND MediaAttributes.AttributeType={CInt(vvv.AttributeType)})")
								Case 0
									selectMain.Append(" ( ")
									selectMain.Append($" NOT EXISTS (SELECT TOP 1 MediaId FROM MediaAttributes WHERE MediaId = Media.MediaId AND " &
															  $" MediaAttributes.StationId={vvv.StationId} AND MediaAttributes.AttributeType={CInt(vvv.AttributeType)}) ")
									selectMain.Append($" OR EXISTS (SELECT TOP 1 MediaId FROM MediaAttributes WHERE MediaId = Media.MediaId AND " &
															  $" MediaAttributes.StationId={vvv.StationId} AND MediaAttributes.AttributeType={CInt(vvv.AttributeType)} And MediaAttributes.AttributeNumber={vvv.AttributeNumber})")
									selectMain.Append(" ) ")
								Case Else
									selectMain.Append($" EXISTS (SELECT TOP 1 MediaId FROM MediaAttributes WHERE MediaId = Media.MediaId AND " &
															  $" MediaAttributes.StationId={vvv.StationId} AND MediaAttributes.AttributeType={CInt(vvv.AttributeType)} And MediaAttributes.AttributeNumber={vvv.AttributeNumber})")
							End Select

							If vvv IsNot p.RequiredAttributes.Last Then
								selectMain.Append(requiredAttributeseparator)
							End If
						Next
						selectMain.Append(") ")
					End If
				End With


				Dim adSqlNeedsWhere As Boolean = False
				Dim adSqlR As String = ""
				' Basic mode ORs together the text-field tests into one group, then ANDs that
				' group, plus any duration, item-type and content-type filters, directly onto
				' selectMain.
				If Not params.AdvancedMode Then


					' String comparison with > "" is False for both empty and Nothing, so a blank
					' search adds no text filter at all.
					If params.BasicSearchText > "" Then
						' basic search & it's have some text

						Dim id As Double = 0
						' An exact id match is tried only when the trimmed text reads back as the
						' same number. "123" matches MediaId 123, while "0123" becomes "123" and
						' is skipped. The non-short-circuit And means TryParse runs even when
						' SearchMediaId is off.
						If params.SearchMediaId And Double.TryParse(params.BasicSearchText, id) AndAlso id.ToInvariantString = params.BasicSearchText.Trim Then
							adSqlNeedsWhere = True
							' ConcatSql must extend adSqlR in place. The check below depends on
							' adSqlR no longer being empty once any field is chosen.
							ConcatSql(adSqlR, "Or", " (Media.MediaId=@SearchTextValue)")
						End If

						If params.SearchMediaId Then ConcatSql(adSqlR, "Or", " (Media.ExternalReference Like @SearchText)")

						If params.SearchTitles Then
							ConcatSql(adSqlR, "Or", " (ItemTitles.ItemTitle Like @SearchText)")
							ConcatSql(adSqlR, "Or", " (Media.DisplayAs Like @SearchText)")

						End If

						If params.SearchArtists Then
							ConcatSql(adSqlR, "Or", " (Artists.ArtistName Like @SearchText)")
							ConcatSql(adSqlR, "Or", " (Media.DisplayBy Like @SearchText)")
						End If

						If params.SearchItemDescription Then ConcatSql(adSqlR, "Or", " (Media.ItemDescription Like @SearchText)")
						If params.SearchOtherInfo Then
							' Release-year matching uses the integer form of the text. Non-numeric
							' text binds as 0.
							ConcatSql(adSqlR, "Or", " (Media.FirstReleaseYear=@SearchTextValue)")
							adSqlNeedsWhere = True
						End If

						' @SearchText is added only when a LIKE clause was actually written,
						' keeping text and parameters in step.
						If adSqlR > "" Then
							selectMain.Append($" And ({adSqlR})")


							' ... and handle %
							Dim searchText As String = p.BasicSearchText
							' In LIKE, "[" starts a character class. A lone "[" with no "]" is
							' wrapped as "[[]" so it matches literally, and "%" becomes "[%]".
							' Input 50% is sent as %50[%]%, a contains-match for the literal text.
							If searchText.IndexOf("[", StringComparison.InvariantCultureIgnoreCase) >= 0 AndAlso searchText.IndexOf("]", StringComparison.InvariantCultureIgnoreCase) < 0 Then searchText = searchText.Replace("[", "[[]")
							If searchText.IndexOf("%", StringComparison.InvariantCultureIgnoreCase) >= 0 Then searchText = searchText.Replace("%", "[%]")
							adparams.Add(New SqlParameter("@SearchText", Data.SqlDbType.NVarChar) With {.Value = "%" & searchText & "%"})


						End If

						' This parameter is needed by either the MediaId test or the release-year
						' test. Integer.TryParse leaves it 0 when the text is not an integer.
						If adSqlNeedsWhere Then
							Dim s As Integer = 0
							Integer.TryParse(params.BasicSearchText, s)
							adparams.Add(New SqlParameter("@SearchTextValue", Data.SqlDbType.Int) With {.Value = s})
						End If
					End If

					If params.UseSearchDurationRange Then
						selectMain.Append(" And (ExtroStart BETWEEN @MinExtro And @MaxExtro)")
						' The extro window is the target duration plus or minus the range, in
						' seconds, floored at 0. 30 s ± 5 s gives 25 to 35, and 10 s ± 15 s gives
						' 0 to 25.
						adparams.Add(New SqlParameter("@MinExtro", Data.SqlDbType.Float) With {.Value = Max((p.SearchDuration - p.SearchDurationRange).TotalSeconds, 0)})
						adparams.Add(New SqlParameter("@MaxExtro", Data.SqlDbType.Float) With {.Value = Max((p.SearchDuration + p.SearchDurationRange).TotalSeconds, 0)})
					End If

					' A non-empty ForceItemTypes list replaces the four type checkboxes and ORs
					' the listed types as integer literals.
					If params.ForceItemTypes IsNot Nothing AndAlso params.ForceItemTypes.Count > 0 Then
						Dim adSqlItemTypeR As String = ""

						adSqlItemTypeR = "ItemType=" & String.Join(" Or ItemType=", params.ForceItemTypes.Select(Function(t As MediaItemTypes) CInt(t).ToInvariantString).ToArray)

						If adSqlItemTypeR > "" Then
							selectMain.Append($" And ({adSqlItemTypeR})")
						End If

					Else
						' No clause is added when all four boxes are ticked, and none is added
						' when no box is ticked either, since the string stays empty.
						If Not (params.SearchItemTypeSongs And params.SearchItemTypeLinks And params.SearchItemTypeAdverts And params.SearchItemTypeOthers) Then
							Dim adSqlItemTypeR As String = ""

							If params.SearchItemTypeSongs Then adSqlItemTypeR &= If(adSqlItemTypeR > "", " Or ", "") & $" (ItemType={MediaItemTypes.SONG.ToInvariantString})"
							If params.SearchItemTypeLinks Then adSqlItemTypeR &= If(adSqlItemTypeR > "", " Or ", "") & $" (ItemType={MediaItemTypes.LINK.ToInvariantString})"
							If params.SearchItemTypeAdverts Then adSqlItemTypeR &= If(adSqlItemTypeR > "", " Or ", "") & $" (ItemType={MediaItemTypes.AdvertisingSpot.ToInvariantString})"
							' Others means anything that is not a song, link or advertising spot,
							' so it can be combined with the other three.
							If params.SearchItemTypeOthers Then adSqlItemTypeR &= If(adSqlItemTypeR > "", " Or ", "") & $" (ItemType<>{MediaItemTypes.SONG.ToInvariantString}) And (ItemType<>{MediaItemTypes.LINK.ToInvariantString}) And (ItemType<>{MediaItemTypes.AdvertisingSpot.ToInvariantString})"

							If adSqlItemTypeR > "" Then
								selectMain.Append($" And ({adSqlItemTypeR})")
							End If

						End If
					End If

					If params.UseSearchContentType Then
						selectMain.Append(" And (Media.ContentType=@ContentType)")
						adparams.Add(New SqlParameter("@ContentType", CInt(params.SearchContentType)))
					End If

				Else
					' Advanced Search : $$$$$$$$$$$$$$$$$$$$$$$$$$$

					adSqlR = selectMain.ToString
					If params.SearchItemTitle Then
						adSqlR = adSqlR & " AND ("

						' The first call registers @ItemTitle in adparams. The DisplayAs call
						' passes Nothing for the list and reuses the same name, so the title is
						' tested against either column within one bracketed group.
						AddParamSqlWithNullNVarchar(params.SearchItemTitle, adSqlR, "ItemTitle", "@ItemTitle", params.ItemTitle, adparams, "")
						If params.ItemTitle > "" Then
							AddParamSqlWithNullNVarchar(params.SearchItemTitle, adSqlR, "DisplayAs", "@ItemTitle", params.ItemTitle, Nothing, " OR ")
						End If
						adSqlR = adSqlR & ")"
					End If

					If params.SearchArtistName Then
						adSqlR = adSqlR & " AND ("

						AddParamSqlWithNullNVarchar(params.SearchArtistName, adSqlR, "Artists.ArtistName", "@ArtistName", params.ArtistName, adparams, "")
						If params.ArtistName > "" Then
							AddParamSqlWithNullNVarchar(params.SearchArtistName, adSqlR, "DisplayBy", "@ArtistName", params.ArtistName, Nothing, " OR ")
						End If
						adSqlR = adSqlR & ")"
					End If

					AddParamSqlWithNullNVarchar(params.SearchItemDescriptionAdvanced, adSqlR, "Media.ItemDescription", "@DescriptionAdvanced", params.ItemDescription, adparams, " AND ")

					' Specific and None differ only in passing the typed title or Nothing as the
					' value. Any is written inline as non-null and non-empty, and an unknown mode
					' adds no album filter.
					If params.SearchAlbumTitle Then
						Select Case params.AlbumSearchType
							Case SearchMediaParams.AlbumSearchEnum.Specific
								AddParamSqlWithNullNVarchar(True, adSqlR, "Albums.AlbumTitle", "@AlbumTitle", params.AlbumTitle, adparams, " AND ")
							Case SearchMediaParams.AlbumSearchEnum.Any
								ConcatSql(adSqlR, "AND", " (Albums.AlbumTitle IS NOT NULL AND Albums.AlbumTitle > '')")
							Case SearchMediaParams.AlbumSearchEnum.None
								AddParamSqlWithNullNVarchar(True, adSqlR, "Albums.AlbumTitle", "@AlbumTitle", Nothing, adparams, " AND ")
							Case Else
								' don't search for nothins
						End Select
					End If

					If params.SearchExternalReference Then
						Select Case params.ExternalReferenceSearchType
							Case SearchMediaParams.FieldSearchTypeEnum.Any
								ConcatSql(adSqlR, "AND", " (Media.ExternalReference IS NOT NULL AND Media.ExternalReference > '')")
							Case SearchMediaParams.FieldSearchTypeEnum.None
								AddParamSqlWithNullNVarchar(True, adSqlR, "Media.ExternalReference", "@ExternalReference", Nothing, adparams, " AND ")
							Case SearchMediaParams.FieldSearchTypeEnum.Specific
								AddParamSqlWithNullNVarchar(True, adSqlR, "Media.ExternalReference", "@ExternalReference", params.ExternalReference, adparams, " AND ")
							Case Else
								' don't search for nothins
						End Select
					End If

					' The notes flag is set again here and is what FillMediaItemFromReader
					' receives for each row.
					If params.SearchNotesAdvanced Then
						p.AdditionalInfo = p.AdditionalInfo Or MediaItem.AdditionalInfoEnum.LoadMNNotes

						AddParamSqlWithNullNVarchar(params.SearchNotesAdvanced, adSqlR, "MN.Notes", "@Notes", params.Notes, adparams, " AND ")
					Else
						p.AdditionalInfo = p.AdditionalInfo And (Not MediaItem.AdditionalInfoEnum.LoadMNNotes)
					End If

					If params.SearchEnding Then
						ConcatSql(adSqlR, "And", " (Ending = @EndType)")
						adparams.Add(New SqlParameter("@EndType", Data.SqlDbType.Int) With {.Value = CInt(p.Ending)})
					End If

					If params.UseSearchContentType Then
						ConcatSql(adSqlR, "And", " (Media.ContentType=@ContentType)")
						adparams.Add(New SqlParameter("@ContentType", CInt(params.SearchContentType)))
					End If

					If params.SearchIsSweeper Then
						ConcatSql(adSqlR, "And", $" (IsSweeper = @IsSweeper)")
						adparams.Add(New SqlParameter("@IsSweeper", Data.SqlDbType.Bit) With {.Value = True})
					End If


					If params.UseItemType Then
						ConcatSql(adSqlR, "And", " (Media.ItemType = @ItemType)")
						adparams.Add(New SqlParameter("@ItemType", Data.SqlDbType.Int) With {.Value = CInt(p.ItemType)})
					End If

					' Allowed accepts a NULL option or 0. Not allowed matches only -1.
					If params.SearchTimeStretchAllowed Then
						If params.TimeStretchAllowed Then
							ConcatSql(adSqlR, "AND", " (TimeStretchOption IS NULL or TimeStretchOption = @TimeStretchOption)")
							adparams.Add(New SqlParameter("@TimeStretchOption", Data.SqlDbType.Int) With {.Value = 0})
						Else
							ConcatSql(adSqlR, "AND", $" (TimeStretchOption = @TimeStretchOption)")
							adparams.Add(New SqlParameter("@TimeStretchOption", Data.SqlDbType.Int) With {.Value = -1})
						End If
					End If

					If params.SearchBound Then
						If params.HasBoundItem Then
							ConcatSql(adSqlR, "AND", " (BoundItemMediaId IS NOT NULL)")
						Else
							ConcatSql(adSqlR, "AND", " (BoundItemMediaId IS NULL)")
						End If
					End If

					If params.HasDisplayAs Then
						ConcatSql(adSqlR, "And", " (DisplayAs > '')")
					End If

					If params.HasDisplayBy Then
						ConcatSql(adSqlR, "And", " (DisplayBy > '')")
					End If


					If params.UseDurationAdvanced Then
						ConcatSql(adSqlR, "AND", " (Length BETWEEN @MinDurationAdv AND @MaxDurationAdv)")
						adparams.Add(New SqlParameter("@MinDurationAdv", Data.SqlDbType.Float) With {.Value = p.MinDurationAdvanced})
						adparams.Add(New SqlParameter("@MaxDurationAdv", Data.SqlDbType.Float) With {.Value = p.MaxDurationAdvanced})
					End If

					' The extro length is the media end, or Length when MediaEnd is NULL, minus
					' ExtroStart. For example, Length 200 and ExtroStart 185 give 15, which passes
					' for LongExtro 10.
					If params.UseLongExtro Then
						ConcatSql(adSqlR, "AND", " (IIF(Media.MediaEnd IS NULL,[Length],Media.MediaEnd) - ExtroStart > @LongExtro)")
						adparams.Add(New SqlParameter("@LongExtro", Data.SqlDbType.Float) With {.Value = p.LongExtro})
					End If

					' Each range bound is converted to UTC before being passed, to match the Utc
					' columns. Local and Unspecified values are both treated as local time.
					AddDateSearchSql(params.UseEditedDate, adSqlR, params.EditedDateType, "LastModifiedDateUtc", params.EditedDateStart.ToUniversalTime, params.EditedDateEnd.ToUniversalTime, adparams)
					AddDateSearchSql(params.UseAddedDate, adSqlR, params.AddedDateType, "CreatedDateUtc", params.AddedDateStart.ToUniversalTime, params.AddedDateEnd.ToUniversalTime, adparams)
					AddDateSearchSql(params.UseStartDate, adSqlR, params.StartDateType, "StartDateUtc", params.StartDateStart.ToUniversalTime, params.StartDateEnd.ToUniversalTime, adparams)
					AddDateSearchSql(params.UseEndDate, adSqlR, params.EndDateType, "EndDateUtc", params.EndDateStart.ToUniversalTime, params.EndDateEnd.ToUniversalTime, adparams)
					AddDateSearchSql(params.UseDeleteDate, adSqlR, params.DeleteDateType, "DeleteDateUtc", params.DeleteDateStart.ToUniversalTime, params.DeleteDateEnd.ToUniversalTime, adparams)


					' The filter needs the MediaScheduling join. That join is present in advanced
					' mode whenever UseSchedulingInhibited is set, because it also sets the join
					' flag.
					If sql_restrictSongSchedulingInhibitions AndAlso params.UseSchedulingInhibited Then
						If params.SchedulingInhibited Then
							ConcatSql(adSqlR, "AND", " MediaScheduling.NumericValue=1")
						Else
							ConcatSql(adSqlR, "AND", " (MediaScheduling.NumericValue=0 OR MediaScheduling.NumericValue IS NULL)")
						End If
					End If


					If sql_loadCopyrightInfo Then
						AddParamSqlWithNullNVarchar(params.UseCRTitle, adSqlR, "MediaCopyright.CopyrightTitle", "CRTitle", params.Copyright.CopyrightTitle, adparams, " AND ")
						AddParamSqlWithNullNVarchar(params.UseCRPerformer, adSqlR, "MediaCopyright.Performer", "CRPerformer", params.Copyright.Performer, adparams, " AND ")
						AddParamSqlWithNullNVarchar(params.UseCRRecordingNo, adSqlR, "MediaCopyright.RecordingNumber", "CRRecordNo", params.Copyright.RecordingNumber, adparams, " AND ")
						AddParamSqlWithNullNVarchar(params.UseCRLabel, adSqlR, "MediaCopyright.RecordLabel", "CRRecordLabel", params.Copyright.RecordLabel, adparams, " AND ")
						AddParamSqlWithNullNVarchar(params.UseCRComposer, adSqlR, "MediaCopyright.Composer", "CRComposer", params.Copyright.Composer, adparams, " AND ")
						AddParamSqlWithNullNVarchar(params.UseCRLyricist, adSqlR, "MediaCopyright.Lyricist", "CRLyricist", params.Copyright.Lyricist, adparams, " AND ")
						AddParamSqlWithNullNVarchar(params.UseCRPublisher, adSqlR, "MediaCopyright.Publisher", "CRPublisher", params.Copyright.Publisher, adparams, " AND ")
						AddParamSqlWithNullNVarchar(params.UseCRPromoter, adSqlR, "MediaCopyright.Promoter", "CRPromoter", params.Copyright.Promoter, adparams, " AND ")
						AddParamSqlWithNullNVarchar(params.UseCRAddress, adSqlR, "MediaCopyright.Address", "CRAddress", params.Copyright.Address, adparams, " AND ")
						AddParamSqlWithNullNVarchar(params.UseCRISRC, adSqlR, "MediaCopyright.ISRC", "CRISRC", params.Copyright.ISRC, adparams, " AND ")
						AddParamSqlWithNullNVarchar(params.UseCRPRS, adSqlR, "MediaCopyright.PRS", "CRPRS", params.Copyright.PRS, adparams, " AND ")
						AddParamSqlWithNullNVarchar(params.UseCRLicense, adSqlR, "MediaCopyright.License", "CRLicense", params.Copyright.License, adparams, " AND ")

						If params.UseCRTotalDuration Then
							' With neither bound enabled, the filter instead matches items whose
							' total duration is 0 or missing. A bound goes through TotalSeconds
							' into a Single and stays 0 if parsing fails, so 3 min 30 s binds as
							' 210.
							If params.UseCRTotalDurationMin Or params.UseCRTotalDurationMax Then
								If params.UseCRTotalDurationMin Then
									Dim tdmin As Single = 0
									Single.TryParse(params.CopyrightTotalDurationMin.TotalSeconds, tdmin)
									ConcatSql(adSqlR, "And", " (MediaCopyright.TotalDuration >= @CRTotalDurationMin)")
									adparams.Add(New SqlParameter("@CRTotalDurationMin", Data.SqlDbType.Float) With {.Value = tdmin})
								End If
								If params.UseCRTotalDurationMax Then
									Dim tdmax As Single = 0
									Single.TryParse(params.CopyrightTotalDurationMax.TotalSeconds, tdmax)
									ConcatSql(adSqlR, "And", " (MediaCopyright.TotalDuration <= @CRTotalDurationMax)")
									adparams.Add(New SqlParameter("@CRTotalDurationMax", Data.SqlDbType.Float) With {.Value = tdmax})
								End If
							Else
								ConcatSql(adSqlR, "And", " (MediaCopyright.TotalDuration = 0.0 Or MediaCopyright.TotalDuration Is NULL)")
							End If
						End If

						If params.UseCRMusicDuration Then
							' Music duration follows the same min, max or zero-or-missing rule as
							' total duration.
							If params.UseCRMusicDurationMin Or params.UseCRMusicDurationMax Then
								If params.UseCRMusicDurationMin Then
									Dim tdmin As Single = 0
									Single.TryParse(params.CopyrightMusicDurationMin.TotalSeconds, tdmin)
									ConcatSql(adSqlR, "And", " (MediaCopyright.MusicDuration >= @CRMusicDurationMin)")
									adparams.Add(New SqlParameter("@CRMusicDurationMin", Data.SqlDbType.Float) With {.Value = tdmin})
								End If
								If params.UseCRMusicDurationMax Then
									Dim tdmax As Single = 0
									Single.TryParse(params.CopyrightMusicDurationMax.TotalSeconds, tdmax)
									ConcatSql(adSqlR, "And", " (MediaCopyright.MusicDuration <= @CRMusicDurationMax)")
									adparams.Add(New SqlParameter("@CRMusicDurationMax", Data.SqlDbType.Float) With {.Value = tdmax})
								End If
							Else
								ConcatSql(adSqlR, "And", " (MediaCopyright.MusicDuration = 0.0 Or MediaCopyright.MusicDuration Is NULL)")
							End If
						End If

						AddParamSqlWithNullNVarchar(params.UseCRCustom1, adSqlR, "MediaCopyright.Custom1", "CRCustom1", params.Copyright.Custom1, adparams, " AND ")
						AddParamSqlWithNullNVarchar(params.UseCRCustom2, adSqlR, "MediaCopyright.Custom2", "CRCustom2", params.Copyright.Custom2, adparams, " AND ")
						AddParamSqlWithNullNVarchar(params.UseCRCustom3, adSqlR, "MediaCopyright.Custom3", "CRCustom3", params.Copyright.Custom3, adparams, " AND ")
						AddParamSqlWithNullNVarchar(params.UseCRCustom4, adSqlR, "MediaCopyright.Custom4", "CRCustom4", params.Copyright.Custom4, adparams, " AND ")
					End If

					' From here on both modes share selectMain again, now holding the advanced
					' conditions.
					selectMain.Clear.Append(adSqlR)
				End If

				' Year filtering applies in both modes. NoYear matches missing or non-positive
				' years. Otherwise BETWEEN uses the range already ordered at the top of the
				' method.
				If params.UseSearchYearRange Then
					If params.NoYear Then
						selectMain.Append(" AND (Media.FirstReleaseYear IS NULL OR Media.FirstReleaseYear <= 0)")
					Else
						selectMain.Append(" And (Media.FirstReleaseYear BETWEEN @FirstYear And @LastYear)")
						adparams.Add(New SqlParameter("@FirstYear", params.FirstYear))
						adparams.Add(New SqlParameter("@LastYear", params.LastYear))
					End If
				End If

				Dim queryStr As String = selectMain.ToString
				' Most-rested ordering puts the largest separation first. Otherwise rows come in
				' MediaId order.
				If p.UseOrderByMostRested Then
					queryStr &= " ORDER BY SepMins DESC"
				Else
					queryStr &= " ORDER BY Media.MediaId"
				End If


				' The MediaId range parameters are always bound, because the WHERE clause always
				' uses them.
				Using cmd As New SqlClient.SqlCommand(queryStr, mdbConn)

					' add parameters
					cmd.Parameters.Add("@FirstMedia", Data.SqlDbType.Int).Value = firstMediaId
					cmd.Parameters.Add("@LastMedia", Data.SqlDbType.Int).Value = lastMediaId

					If params.LimitNumberOfResults > 0 Then cmd.Parameters.Add("@LimitNumberOfResults", Data.SqlDbType.Int).Value = params.LimitNumberOfResults

					If adparams.HasItems Then
						cmd.Parameters.AddRange(adparams.ToArray)
					End If

					Try
						' Open the reader. if cancelled, cancel query
						Dim rdr As SqlDataReader = Await cmd.ExecuteReaderAsync(p.CancellationToken)

						' Cancellation seen at this point leaves the try with an empty item list.
						' The method then returns a result with zero items instead of Nothing.
						If p.CancellationToken.IsCancellationRequested Then Exit Try

						' Call Read before accessing data.
						While Await rdr.ReadAsync(p.CancellationToken)
							' The id defaults to 0 when the column cannot be read.
							Dim mi As New MediaItem(DatabaseFn.SafeItem(Of Integer)(rdr, "MediaId", 0))
							FillMediaItemFromReader(mi, rdr, p.AttributesStationId, p.AdditionalInfo, p.AdditionalFields.ToList, Nothing, False, p.SilentMode)

							' In missing-media mode, only items that should have a length and
							' whose content existence is still Unknown are kept.
							If params.AdvancedMode AndAlso params.UseMissingMedia Then
								If mi.ShouldHaveMediaLength AndAlso mi.ContentExists = MediaItem.ContentExistsEnum.Unknown Then
									mis.Add(mi)
								End If
							ElseIf params.AdvancedMode AndAlso params.UseTimingDiscrepancies Then
								If mi.ShouldHaveMediaLength Then
									Await Task.Run(Sub()
												   End Sub)
								End If
							Else
								' In every other mode, each row read is returned.
								mis.Add(mi)
							End If
						End While
					Catch ex As OperationCanceledException
						Debug.ExitMethod("Cancelled")
						Return Nothing
					Catch ex As Exception

						' Any error raised after cancellation was requested is treated as a
						' cancellation, so it is not reported.
						If params.CancellationToken.IsCancellationRequested Then
							Debug.ExitMethod("Cancelled")
							Return Nothing
						End If
						Debug.ReportError($"searching media items matching '{params.BasicSearchText}' from {firstMediaId} to {lastMediaId} from the Database", ex, params.SilentMode)
						Debug.ExitMethod("failed to read item")
						Return Nothing
					End Try

				End Using

			End Using
		Catch ex As OperationCanceledException
			Debug.ExitMethod("Cancelled")
			Return Nothing
		Catch ex As Exception

			' This outer handler covers the connection and query-building steps. It uses the same
			' cancellation and reporting rules as the inner one.
			If params.CancellationToken.IsCancellationRequested Then
				Debug.ExitMethod("Cancelled")
				Return Nothing
			End If
			Debug.ReportError($"getting a connection to the database to search items matching '{params.BasicSearchText}' from {firstMediaId} to {lastMediaId} from the Database", ex, params.SilentMode)
			Debug.ExitMethod("Failed")
			Return Nothing
		End Try

		Debug.ExitMethod($"returning {mis.Count} items")

		Dim r As New IMedia.SearchMediaResults
		r.Items = mis
		' The limit is recorded only when the item count equals it, which tells the caller more
		' rows may exist. With limit 100, 100 items set it and 57 leave it unset. Client-side
		' filtering can keep the count below the limit even when TOP was reached.
		If p.LimitNumberOfResults > 0 Then
			If r.Items IsNot Nothing AndAlso r.Items.Count = p.LimitNumberOfResults Then
				r.NumberOfResultsLimitedTo = p.LimitNumberOfResults
			End If
		End If

		Return r

	End Function


End Class
