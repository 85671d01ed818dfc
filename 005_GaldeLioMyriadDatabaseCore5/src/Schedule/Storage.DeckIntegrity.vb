' Keeps a station's per-category scheduling decks in the MediaDeck table in step with media
' attributes and scheduling flags. CheckDeckIntegrityAsync deletes deck rows that no longer match
' a category attribute or whose media is flagged out of scheduling, inserts rows for eligible
' media that have none, and then clears the station's song or link RebuildNeeded setting.
' CheckAndRebuildDeckIfNeeded reads that same setting and runs the integrity check only when it is
' nonzero. SquashDeckAsync renumbers one category's positions into evenly spaced steps. Database
' failures are reported through ReportError, which honours silentMode, and become a False result.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports GaldeLio.HardwareServiceCore5
Imports GaldeLio.Common5
Imports GaldeLio.MyriadMediaEngineCore5.Notifier
Imports Newtonsoft.Json.Linq
Imports GaldeLio.MyriadMediaEngineCore5

Namespace Schedule

    Partial Public Class Storage
        Implements INotifyPropertyChanged


#Region " <Decks> "

#Region "CheckDeckIntegrityAsync(StationId,ItemType)"
        ''' <summary>
        ''' Runs a delete pass and then an insert pass over one connection and returns True only
        ''' when both succeed. It returns False when there is no database object or enhanced
        ''' scheduling mode is off, and leaves the deck untouched in those cases.
        ''' </summary>
        Public Async Function CheckDeckIntegrityAsync(ByVal stationId As Integer, ByVal itemType As MediaItemTypes, ByVal silentMode As Boolean) As Task(Of Boolean)
            EnterMethod2(DebugMode.Normal, "")
            If _MyriadDatabase Is Nothing Then
                ExitMethod2(DebugMode.Normal, "No DB Object")
                Return False
            End If
            If _MyriadDatabase.DatabaseSettings.Scheduling.EnhancedMode = False Then
                ExitMethod2(DebugMode.Normal, "Enhanced mode is turned off")
                Return False
            End If

            ' Attribute and scheduling rows are matched under this id, while deck rows are matched
            ' under stationId itself.
            Dim attributeStationId As Integer = _MyriadDatabase.GetStationAttributesId(stationId)

            Try
                Using adoConnection As SqlConnection = Await _MyriadDatabase.GetNewDbConnectionAsync(False)
                    append("Removing any incorrect items", DebugMode.Normal, DebugIndent.None)
                    'remove any that are linked to categories/shows not intended for this station
                    Dim cmdText As String = "DELETE MediaDeck 
FROM MediaDeck
			LEFT OUTER JOIN
                 MediaAttributes ON MediaAttributes.MediaId=MediaDeck.MediaId  AND MediaAttributes.StationId=@attributeStationId AND MediaAttributes.AttributeType=1 
				 AND MediaAttributes.AttributeIndex = MediaDeck.CategoryIndex AND MediaAttributes.AttributeNumber=MediaDeck.CategoryNumber 

			LEFT OUTER JOIN
                 MediaScheduling ON MediaDeck.MediaId = MediaScheduling.MediaId AND MediaScheduling.StationId=@attributeStationId AND MediaScheduling.SchedulingItemType = 1

WHERE MediaDeck.StationId=@StationId AND MediaDeck.ItemType=@ItemType 
AND (MediaAttributes.MediaId IS NULL OR (IIF(MediaScheduling.NumericValue=1,1,0)=1))"

                    ' A deck row is deleted when no type-1 attribute matches both its
                    ' CategoryIndex and CategoryNumber, or when its media has a type-1 scheduling
                    ' entry with NumericValue 1.
                    Using adoCommand As New SqlCommand(cmdText, adoConnection)
                        adoCommand.Parameters.AddWithValue("@stationId", stationId)
                        adoCommand.Parameters.AddWithValue("@attributeStationId", attributeStationId)
                        adoCommand.Parameters.AddWithValue("@itemType", CInt(itemType))

                        Try
                            ' A failure here returns before the insert runs, so stale rows are
                            ' never topped up with new ones.
                            Dim iRecCount As Integer = Await DatabaseFn.ExecuteNonQueryRetryAsync(adoCommand, 5, 250)
                            append($"Removed: '{iRecCount}'", DebugMode.Normal, DebugIndent.None)
                        Catch ex As Exception
                            ReportError($"removing any invalid items from the {EnumDescription(itemType)} deck", ex, silentMode)
                            ExitMethod2(DebugMode.Normal, "")
                            Return False
                        End Try

                    End Using

                    append("Inserting any missing items", DebugMode.Normal, DebugIndent.None)

                    ' Picks media of this item type that have a type-1 attribute for the attribute
                    ' station, a scheduling value that is NULL or 0, and no deck row with the same
                    ' station, type and CategoryIndex. Each new Position is the category's highest
                    ' existing position (0 for an empty category) plus a row number counted across
                    ' the whole result. For example, a highest position of 40 and a row number of
                    ' 3 give 43. The usage counters start at 0.
                    cmdText = "INSERT INTO MediaDeck (MediaId,StationId,ItemType,CategoryIndex,CategoryNumber,Position,CurTimesTested,AvgTimesTestedBeforeSchedule,NumTimesInAverage)

SELECT Media.MediaID, @StationId as StationId, Media.ItemType, MediaAttributes.AttributeIndex as CategoryIndex, MediaAttributes.AttributeNumber as CategoryNumber
,COALESCE((Select top 1 Position 
	FROM MediaDeck 
	WHERE MediaDeck.StationId=@StationId 
			AND MediaDeck.ItemType=@itemType 
			AND MediaDeck.CategoryNumber=MediaAttributes.AttributeNumber
	ORDER BY Position DESC),0)+row_number() over (order by MediaDeck.Position) as Position

,0 as CurTimesTested,0 as AvgTimesTestedBeforeSchedule,0 as NumTimesInAverage

FROM Media 
    LEFT OUTER JOIN MediaAttributes ON Media.MediaId = MediaAttributes.MediaId AND ((MediaAttributes.StationId=@attributeStationId))
	LEFT OUTER JOIN MediaScheduling ON Media.MediaId = MediaScheduling.MediaId AND ((MediaScheduling.StationId=@attributeStationId) AND (MediaScheduling.SchedulingItemType = 1))
	LEFT OUTER JOIN MediaDeck		ON Media.MediaId = MediaDeck.MediaId	   AND ((MediaDeck.ItemType=Media.ItemType AND MediaDeck.StationId=@StationId) AND (MediaDeck.CategoryIndex=MediaAttributes.AttributeIndex))

WHERE Media.ItemType=@ItemType AND (MediaAttributes.AttributeType = 1) 
		AND ((MediaScheduling.NumericValue is NULL) OR (MediaScheduling.NumericValue=0))
		AND ((MediaDeck.MediaId IS NULL))

ORDER BY Media.MediaId,Media.ItemType,MediaAttributes.AttributeIndex,MediaAttributes.AttributeNumber"

                    Using adoCommand As New SqlCommand(cmdText, adoConnection)
                        adoCommand.Parameters.AddWithValue("@stationid", stationId)
                        adoCommand.Parameters.AddWithValue("@attributeStationId", attributeStationId)
                        adoCommand.Parameters.AddWithValue("@itemType", CInt(itemType))

                        Try
                            Dim iRecCount As Integer = Await DatabaseFn.ExecuteNonQueryRetryAsync(adoCommand, 5, 250)
                            append($"Inserted '{iRecCount}'", DebugMode.Normal, DebugIndent.None)

                        Catch ex As Exception
                            ReportError($"checking for any missing items in the {EnumDescription(itemType)} deck", ex, silentMode)
                            ExitMethod2(DebugMode.Normal, "")
                            Return False
                        End Try
                    End Using

                    ' The flag is cleared only after both statements succeed. Any earlier failure
                    ' returns and leaves it set, so CheckAndRebuildDeckIfNeeded will run the check
                    ' again next time.
                    Dim oLog As ILog = _MyriadDatabase.GetSharedPlayoutLog(stationId, silentMode)
                    If oLog IsNot Nothing Then
                        ' Every item type other than Song uses the Link key, which matches the key
                        ' read in CheckAndRebuildDeckIfNeeded.
                        oLog.StationSettings.NumericSetting($"{If(itemType = MediaItemTypes.Song, "Song", "Link")}CategoryDecks.RebuildNeeded", 0) = False
                    End If

                    ExitMethod2(DebugMode.Normal, "")
                    Return True

                End Using

            Catch ex As Exception
                ' Catches errors from opening the connection and anything else not handled by the
                ' inner Try blocks.
                ReportError($"opening a connection to the database to read the Scheduling Decks", ex, silentMode)
                ExitMethod2(DebugMode.Normal, "")
                Return False
            End Try
        End Function

#End Region

#Region "RebuildDeckIfNeeded(itemType,currentStationId)"
        ''' <summary>
        ''' Returns False only when there is no database object or no playout log for the station.
        ''' Otherwise it returns True.
        ''' </summary>
        Public Async Function CheckAndRebuildDeckIfNeeded(ByVal stationId As Integer, ByVal itemType As MediaItemTypes, ByVal silentMode As Boolean) As Task(Of Boolean)
            EnterMethod2(DebugMode.Normal, $"StationId:{stationId},{itemType}")
            If _MyriadDatabase Is Nothing Then
                ExitMethod2(DebugMode.Normal, "No DB Object")
                Return False
            End If

            Dim oLog As ILog = _MyriadDatabase.GetSharedPlayoutLog(stationId, silentMode)
            If oLog Is Nothing Then
                ExitMethod2(DebugMode.Normal, "Station not found")
                Return False
            End If

            ' A nonzero RebuildNeeded value triggers the integrity check. A successful check
            ' resets the value to 0.
            If oLog.StationSettings.NumericSetting($"{If(itemType = MediaItemTypes.Song, "Song", "Link")}CategoryDecks.RebuildNeeded", 0) <> 0 Then
                ' The check's Boolean result is not used, so this method still returns True when
                ' the check fails.
                Await CheckDeckIntegrityAsync(stationId, itemType, silentMode)
            End If

            ExitMethod2(DebugMode.Normal, "")
            Return True
        End Function
#End Region

#Region "SquashDeckAsync(itemType,categoryNumber,silentMode)"
        ''' <summary>
        ''' Rewrites the positions of one category's deck rows so that they keep their current order
        ''' but sit DECK_ITEM_SPACING apart. This spreads the positions back out to evenly spaced
        ''' values.
        ''' </summary>
        Public Async Function SquashDeckAsync(ByVal stationId As Integer, ByVal itemType As MediaItemTypes, ByVal categoryNumber As Integer, ByVal silentMode As Boolean) As Task(Of Boolean)
            EnterMethod2(DebugMode.Normal, "")
            If _MyriadDatabase Is Nothing Then
                ExitMethod2(DebugMode.Normal, "No DB Object")
                Return False
            End If

            Dim attributeStationId As Integer = _MyriadDatabase.GetStationAttributesId(stationId)

            Try
                Using adoConnection As SqlConnection = Await _MyriadDatabase.GetNewDbConnectionAsync(False)
                    append("Removing any incorrect items", DebugMode.Normal, DebugIndent.None)
                    ' The update goes through the derived table to MediaDeck. With a spacing of
                    ' 10, positions 3, 7 and 20 become 10, 20 and 30. Rows that already hold their
                    ' new value are skipped, so the returned count covers only rows that moved.
                    ' Rows with a NULL position stay NULL.
                    Dim cmdText As String = "UPDATE m SET m.Position=m.NewPosition

FROM ( SELECT position,(row_number() over (order by Position)) * @deckspacing as newPosition 
	   FROM MediaDeck
	   WHERE StationId=@stationId and itemType=@itemType and CategoryNumber=@categoryNumber) as m

WHERE m.Position<>m.newPosition and m.Position IS NOT NULL
"
                    Using adoCommand As New SqlCommand(cmdText, adoConnection)
                        adoCommand.Parameters.AddWithValue("@stationId", stationId)
                        adoCommand.Parameters.AddWithValue("@itemType", CInt(itemType))
                        adoCommand.Parameters.AddWithValue("@categoryNumber", categoryNumber)
                        adoCommand.Parameters.AddWithValue("@deckspacing", DECK_ITEM_SPACING)

                        Try
                            ' A successful update returns True from inside the Using blocks, which
                            ' still dispose the command and the connection.
                            Dim iRecCount As Integer = Await DatabaseFn.ExecuteNonQueryRetryAsync(adoCommand, 5, 250)
                            append($"Updated: '{iRecCount}'", DebugMode.Normal, DebugIndent.None)
                            ExitMethod2(DebugMode.Normal, "")
                            Return True
                        Catch ex As Exception
                            ReportError($"updating the items in the {EnumDescription(itemType)} deck for category {categoryNumber}", ex, silentMode)
                            ExitMethod2(DebugMode.Normal, "")
                            Return False
                        End Try
                    End Using
                End Using

            Catch ex As Exception
                ReportError($"opening a connection to the database to squash the Scheduling Decks", ex, silentMode)
                ExitMethod2(DebugMode.Normal, "")
                Return False
            End Try
        End Function
#End Region

#End Region

#Region "Merge"

#End Region

    End Class

End Namespace
