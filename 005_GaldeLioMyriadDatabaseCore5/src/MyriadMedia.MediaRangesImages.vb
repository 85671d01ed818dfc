' Stores and reads the MediaRanges table, which maps blocks of media ids to an item type, a
' sweeper flag and optional JSON settings, and imports images for media items. ReadMediaRanges
' lists the ranges for one type, and ReadItemTypeFromMediaRangeForId finds the range that covers a
' single id. CheckMediaRangesTable fills an empty table with a default layout through
' WriteMediaRanges, which replaces the whole table inside one transaction. ImportImageForMediaItem
' copies a file to the item's image location, then CreateItemImageThumbnails builds any missing
' PNG thumbnails from that copy. Most paths catch exceptions and return Nothing or False rather
' than raising.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.IO
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Extensions
Imports GaldeLio.Common5.StringFunctions
Imports GaldeLio.Directory5.[Shared]
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadCore5.DataLocations
Imports GaldeLio.MyriadMediaEngineCore5
Imports Newtonsoft.Json

Partial Public Class MyriadMedia
    Implements IMedia, INotifyPropertyChanged

    ''' <summary>
    ''' Returns the ranges for one item type, sorted by StartId. An empty list means no rows
    ''' matched, while Nothing means the connection or command could not be set up. An error while
    ''' reading ends the loop, but the rows already read are still returned.
    ''' </summary>
    Public Function ReadMediaRanges(itemType As MyriadItemTypes) As List(Of MediaRange)
        Try
            Using connection As SqlConnection = _MyriadDatabase.GetNewDbConnection(False)
                Try
                    Dim ranges As New List(Of MediaRange)
                    ' The enum goes into the SQL text as its integer value, so a type whose value
                    ' is 3 gives WHERE [ItemType]=3.
                    Dim sql As String = String.Format("SELECT * FROM [MediaRanges] WHERE [ItemType]={0} ORDER BY StartId ASC", Convert.ToInt32(itemType))
                    Using command As New SqlCommand(sql.ToString, connection)
                        Try
                            Using reader As SqlDataReader = command.ExecuteReader()
                                While reader.Read()
                                    Dim newrange As New MediaRange
                                    With newrange
                                        .StartId = DatabaseFn.SafeItem(Of Integer)(reader, "StartId", 0)
                                        .EndId = DatabaseFn.SafeItem(Of Integer)(reader, "EndId", 0)
                                        .ItemType = DatabaseFn.SafeItem(Of MediaItemTypes)(reader, "ItemType", MediaItemTypes.Other)
                                        .IsSweeper = DatabaseFn.SafeItem(Of Boolean)(reader, "IsSweeper", False)
                                        ' An empty or NULL Settings column leaves the range's
                                        ' default Settings in place, and JSON that deserializes to
                                        ' Nothing, such as the text null, also keeps the default.
                                        Dim settingsJson As String = DatabaseFn.SafeItem(reader, "Settings", "")
                                        If settingsJson > "" Then
                                            Dim rangeSettings As MediaRange.SettingsClass = JsonConvert.DeserializeObject(Of MediaRange.SettingsClass)(settingsJson)
                                            If rangeSettings IsNot Nothing Then
                                                .Settings = rangeSettings
                                            End If
                                        End If
                                    End With
                                    ranges.Add(newrange)
                                End While
                            End Using
                        Catch ex As Exception
                        End Try
                    End Using
                    Return ranges
                Catch ex As Exception
                    Return Nothing
                End Try
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Finds the range whose StartId to EndId, both inclusive, contains mediaId. If ranges overlap,
    ''' TOP 1 with ORDER BY picks the one with the lowest StartId. With the default layout, id 1750
    ''' gives Jingle with IsSweeper True. No match and any error both return Nothing, so callers
    ''' cannot tell the two apart.
    ''' </summary>
    Public Function ReadItemTypeFromMediaRangeForId(mediaId As Integer) As ReadItemTypeFromRangeResult
        Try
            Using connection As SqlConnection = _MyriadDatabase.GetNewDbConnection(False)
                Try
                    Dim sql As String = String.Format("SELECT TOP 1 [ItemType],[IsSweeper] FROM [MediaRanges] Where @MediaId>=[StartId] and @MediaId<=[EndId] ORDER BY StartID asc;")
                    Using command As New SqlCommand(sql.ToString, connection)
                        command.Parameters.Add("@MediaId", SqlDbType.Int).Value = mediaId
                        Try
                            Using reader As SqlDataReader = DatabaseFn.ExecuteReaderRetry(command, 5, 250)
                                If reader.Read() Then
                                    Return New ReadItemTypeFromRangeResult With {.Found = True, .ItemType = DatabaseFn.SafeItem(Of MediaItemTypes)(reader, "ItemType", MediaItemTypes.Other), .IsSweeper = DatabaseFn.SafeItem(Of Boolean)(reader, "IsSweeper", False)}
                                End If
                                ' Returning inside the Using blocks still disposes the reader and
                                ' the connection.
                                Return Nothing
                            End Using
                        Catch ex As Exception
                            Return Nothing
                        End Try
                    End Using
                Catch ex As Exception
                    Return Nothing
                End Try
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Seeds the default ranges only when the table has no rows, and returns True without change if
    ''' any row exists. The connection must already be open, because commands run on it directly and
    ''' WriteMediaRanges begins a transaction on it.
    ''' </summary>
    Friend Shared Function CheckMediaRangesTable(connection As SqlConnection, silentMode As Boolean) As Boolean
        EnterMethod()
        If connection Is Nothing Then
            ExitMethod("No Connection supplied")
            Return False
        End If

        Try
            Using command As New SqlCommand("SELECT COUNT(StartId) FROM [MediaRanges]", connection)
                Dim result As Object = DatabaseFn.ExecuteScalarRetry(command, 5, 10)
                ' Val turns the scalar count into a number; a count of zero or a Nothing result
                ' falls through to seeding.
                If result IsNot Nothing AndAlso Val(result) > 0 Then
                    ExitMethod("Already had at least one")
                    Return True
                End If
            End Using

            ' The defaults are contiguous and do not overlap, so every id from 1 to 99999 matches
            ' exactly one range. Only the Link range (Peak, 80.0) and the Song range (RMS, 37.0)
            ' carry normalisation settings.
            Dim ranges As New List(Of MediaRange) From {
                New MediaRange(1, 1499, MediaItemTypes.Jingle),
                New MediaRange(1500, 1999, MediaItemTypes.Jingle) With {.IsSweeper = True},
                New MediaRange(2000, 3999, MediaItemTypes.Advert),
                New MediaRange(4000, 5999, MediaItemTypes.Other),
                New MediaRange(6000, 7999, MediaItemTypes.Link, NormaliseModeEnum.Peak, 80.0F),
                New MediaRange(8000, 9999, MediaItemTypes.Promo),
                New MediaRange(10000, 99999, MediaItemTypes.Song, NormaliseModeEnum.RMS, 37.0F)
            }

            ' The table is empty at this point, so the DELETE inside WriteMediaRanges removes
            ' nothing.
            If WriteMediaRanges(connection, ranges, silentMode) Then
                ExitMethod("Success")
                Return True
            End If
            ExitMethod("Failed to write")
            Return False

        Catch ex As Exception
            ReportError("creating a query to read the MediaRanges from the database", ex, silentMode)
            ExitMethod("Failed to read")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Replaces the entire table by deleting every row and then inserting each given range, all in
    ''' one transaction. A failed delete is rolled back and returns False. A failure on one insert
    ''' is only reported: the loop continues and the transaction still commits, so the table can end
    ''' up with only some of the ranges. An empty sequence commits an empty table.
    ''' </summary>
    Public Shared Function WriteMediaRanges(connection As SqlConnection, mediaranges As IEnumerable(Of MediaRange), silentMode As Boolean) As Boolean
        EnterMethod()
        If connection Is Nothing Then
            ExitMethod("no connection supplied")
            Return False
        End If

        Try
            Append("Begin new transaction", DebugMode.Maximum, DebugIndent.None)
            Using transaction As SqlTransaction = connection.BeginTransaction()
                Try
                    Using command As New SqlCommand("DELETE FROM [MediaRanges]", connection, transaction)
                        command.ExecuteNonQuery()
                    End Using
                Catch ex As Exception
                    ReportError("removing the old Media Ranges from the database", ex, silentMode)
                    transaction.Rollback()
                    ExitMethod("failed to delete ranges")
                    Return False
                End Try

                Try
                    Using command As New SqlCommand("INSERT INTO [MediaRanges] ([StartId],[EndId],[ItemType],[IsSweeper],[Settings])  VALUES(@StartId,@EndId,@ItemType,@IsSweeper,@Settings)", connection, transaction)
                        ' The parameters are created once with placeholder values and then reused
                        ' for every row, with only their values changing inside the loop.
                        command.Parameters.Add("@StartId", SqlDbType.Int).Value = 0
                        command.Parameters.Add("@EndId", SqlDbType.Int).Value = 0
                        command.Parameters.Add("@ItemType", SqlDbType.Int).Value = 0
                        command.Parameters.Add("@IsSweeper", SqlDbType.Bit).Value = False
                        command.Parameters.Add("@Settings", SqlDbType.NVarChar).Value = DBNull.Value

                        For Each range As MediaRange In mediaranges
                            command.Parameters("@StartId").Value = range.StartId
                            command.Parameters("@EndId").Value = range.EndId
                            command.Parameters("@ItemType").Value = range.ItemType
                            command.Parameters("@IsSweeper").Value = range.IsSweeper
                            Dim settingsJson As String = JsonConvert.SerializeObject(range.Settings)
                            ' Settings that serialize to an empty JSON object are stored as NULL,
                            ' which ReadMediaRanges reads back as default settings.
                            command.Parameters("@Settings").Value = If(settingsJson = "{}", CObj(DBNull.Value), settingsJson)
                            Try
                                command.ExecuteNonQuery()
                            Catch ex As Exception
                                ReportError(String.Format("adding the Media Range {0}-{1} ({2}) to the database", range.StartId, range.EndId, range.ItemType.ToString), ex, silentMode)
                            End Try
                        Next
                    End Using
                    transaction.Commit()
                    ExitMethod("Success")
                    Return True
                Catch ex As Exception
                    ' Leaving the Using block here disposes the uncommitted transaction, which
                    ' rolls back the earlier DELETE.
                    ReportError("creating the command to save the Media Ranges to the database", ex, silentMode)
                    ExitMethod("failed to create INSERT command")
                    Return False
                End Try
            End Using
        Catch ex As Exception
            ReportError("creating a database transaction to write the Media Ranges", ex, silentMode)
            ExitMethod("failed to create transaction")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' This is the public entry point, and it always raises ActionEvent on success.
    ''' </summary>
    Public Function ImportImageForMediaItem(mediaId As Integer, filename As String, imageIndex As Integer, silentMode As Boolean) As MediaImage
        Return ImportImageForMediaItemInternal(mediaId, filename, imageIndex, raiseevents:=True, silentMode:=silentMode)
    End Function

    ''' <summary>
    ''' Returns Nothing when GetFileLength reports zero or less for the source. All three target
    ''' paths come from GetMediaItemImageFilename for the Original location and the same imageIndex.
    ''' Only the standard image is copied; the thumbnails are generated from that copy.
    ''' </summary>
    Private Function ImportImageForMediaItemInternal(mediaId As Integer, filename As String, imageIndex As Integer, raiseevents As Boolean, silentMode As Boolean) As MediaImage
        If GetFileLength(filename) <= 0 Then Return Nothing
        Dim newimage As New MediaImage
        With newimage
            .Location = GetMediaItemImageFilename(mediaId, LocationTypeEnum.Original, imageIndex, MediaImage.ImageTypeEnum.Standard)
            .SmallThumbnailLocation = GetMediaItemImageFilename(mediaId, LocationTypeEnum.Original, imageIndex, MediaImage.ImageTypeEnum.SmallThumbNail)
            .MediumThumbnailLocation = GetMediaItemImageFilename(mediaId, LocationTypeEnum.Original, imageIndex, MediaImage.ImageTypeEnum.MediumThumbnail)
        End With

        Try
            ' Overwriting is allowed, so importing into an index that is already in use replaces
            ' the previous image file.
            File.Copy(filename, newimage.Location, True)
            Try
                'unset R/O flag for new file if its set 
                File.SetAttributes(newimage.Location, File.GetAttributes(newimage.Location) And (Not FileAttributes.ReadOnly))
            Catch
            End Try

            'b'cause it's better to log a copy rather than try and lock the original, which the operator might want to use	
            CreateItemImageThumbnails(newimage)

            ' ParamValue carries imageIndex, so listeners can tell which image slot of the item
            ' changed.
            If raiseevents Then RaiseEvent ActionEvent(Me, New MyriadMediaActionEventArgs(mediaId, MyriadMediaEventArgsBase.ActionFlags.ImportImageForMediaItem) With {.ParamValue = imageIndex})

            Return newimage

        Catch ex As Exception
            ReportError($"Importing the image file '{filename}' into '{newimage.Location}' for Media Id {mediaId}", ex, silentMode)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads the standard image and writes each thumbnail that has a path and does not exist yet.
    ''' An existing thumbnail is kept even if the main image has since been replaced. Errors while
    ''' saving a thumbnail are ignored and the method still returns True; False comes only when the
    ''' main image cannot be loaded.
    ''' </summary>
    Public Function CreateItemImageThumbnails(mediaImage As MediaImage) As Boolean
        Try
            Using mainImage As Image = Image.FromFile(mediaImage.Location)
            If mainImage Is Nothing Then
                Return False
            Else
                Dim dbMediaSettings = _MyriadDatabase.DatabaseSettings.Media

                For Each imagetype As MediaImage.ImageTypeEnum In {MediaImage.ImageTypeEnum.SmallThumbNail, MediaImage.ImageTypeEnum.MediumThumbnail}
                    Dim thumbSize As New System.Windows.Size(0, 0)
                    Dim filename As String = mediaImage.GetLocation(imagetype)
                    If filename > "" And Not File.Exists(filename) Then
                        Select Case imagetype
                            Case MediaImage.ImageTypeEnum.SmallThumbNail
                                thumbSize = dbMediaSettings.SmallImageThumbnailSize
                            Case MediaImage.ImageTypeEnum.MediumThumbnail
                                thumbSize = dbMediaSettings.MediumImageThumbnailSize
                        End Select

                        ' A configured size with zero width or zero height skips that thumbnail
                        ' type completely.
                        If thumbSize.Height > 0 And thumbSize.Width > 0 Then
                            Try
                                ' This Bitmap constructor scales to exactly the configured size
                                ' without keeping the aspect ratio, so an 800x600 image with a
                                ' 100x100 setting becomes a stretched 100x100 image. The file is
                                ' saved as PNG whatever its extension.
                                Using bmp As New Bitmap(mainImage, CInt(thumbSize.Width), CInt(thumbSize.Height))
                                    bmp.Save(filename, System.Drawing.Imaging.ImageFormat.Png)
                                End Using
                            Catch ex As Exception
                            End Try
                        End If
                    End If
                Next
            End If
            End Using
        Catch ex As Exception
            Return False

        End Try
        Return True

    End Function

    ''' <summary>
    ''' Logs under the MediaWall area and does nothing when there is no database. A mediaId of 0
    ''' gives an empty reference string; any other id is written as invariant-culture text. Because
    ''' success defaults to Failed, callers that want any other status must pass it explicitly.
    ''' </summary>
    Public Sub LogActionToHistory(eventId As SecurityLogging.MediaWallEventIdsEnum, mediaId As Integer, secondReference As String, notes As String, Optional success As GaldeLio.Directory5.EventItem.DirectoryEventStatusEnum = GaldeLio.Directory5.EventItem.DirectoryEventStatusEnum.Failed)
        If _MyriadDatabase IsNot Nothing Then
            Dim refstring As String = ""
            If mediaId <> 0 Then
                refstring = ToInvariantString(mediaId)
            End If
            _MyriadDatabase.LogActionToHistory(SecurityLogging.AppAreaIdsEnum.MediaWall, eventId, refstring, secondReference, notes, success)
        End If
    End Sub

End Class
