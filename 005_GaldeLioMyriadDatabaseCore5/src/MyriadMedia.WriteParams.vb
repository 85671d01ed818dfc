Imports System.Data.SqlClient
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports Newtonsoft.Json

' The parameters of WriteItem's Media and MediaCopyright statements, stored as
' FillMediaItemFromReader reads them back: times in seconds, dates in UTC, colours as text, the
' location of audio and image files relative to the item's folder, loops as JSON.
Partial Public Class MyriadMedia

    ''' <summary>
    ''' Sets every parameter of the Media UPDATE (isInsert False) or INSERT (True); the optional
    ''' columns' parameters are set under the same additionalInfo flags as their columns. Both
    ''' forms take the same parameters.
    ''' </summary>
    Private ReadOnly _UpdateCmdSetParams As Action(Of MediaItem, SqlCommand, MediaItem.AdditionalInfoEnum, Boolean) =
        Sub(item, command, additionalInfo, isInsert)
            ' Every parameter is appended to command.Parameters, so the command must not already
            ' hold any of these names. The optional ones must follow the same additionalInfo that
            ' built the statement's column list.
            With command.Parameters
                .Add("@MediaId", SqlDbType.Int).Value = item.MediaId
                ' DbValue stores Nothing as NULL but keeps an empty string as an empty string, so
                ' "" and Nothing are written differently.
                .Add("@ExternalReference", SqlDbType.NVarChar).Value = DbValue(item.ExternalReference)
                .Add("@ItemTitleId", SqlDbType.Int).Value = item.ItemTitleId
                .Add("@ItemDescription", SqlDbType.NVarChar).Value = DbValue(item.ItemDescription)
                .Add("@DisplayAs", SqlDbType.NVarChar).Value = DbValue(item.DisplayAs)
                .Add("@DisplayBy", SqlDbType.NVarChar).Value = DbValue(item.DisplayBy)
                ' Enums are stored as their Integer values, so renumbering an enum member changes
                ' the meaning of rows already stored.
                .Add("@ItemType", SqlDbType.Int).Value = CInt(item.ItemType)
                .Add("@IsSweeper", SqlDbType.Bit).Value = item.IsSweeper
                ' For audio files and images, StoredLocation keeps only the part of the path below
                ' the item's own folder.
                .Add("@Location", SqlDbType.NVarChar).Value = DbValue(StoredLocation(item))
                .Add("@ContentType", SqlDbType.Int).Value = CInt(item.ContentType)
                ' DbUtc writes both Nothing and Date.MinValue as NULL and converts any other date
                ' with ToUniversalTime.
                .Add("@CreatedDateUtc", SqlDbType.DateTime).Value = DbUtc(item.CreatedDateTime)
                .Add("@LastModifiedDateUtc", SqlDbType.DateTime).Value = DbUtc(item.LastModifiedDateTime)
                .Add("@ItemStatus", SqlDbType.Int).Value = CInt(item.ItemStatus)
                .Add("@ItemStatusReference", SqlDbType.NVarChar).Value = DbValue(item.ItemStatusReference)
                .Add("@StartDateUtc", SqlDbType.DateTime).Value = DbUtc(item.StartDateTime)
                .Add("@EndDateUtc", SqlDbType.DateTime).Value = DbUtc(item.EndDateTime)
                ' Each TimeSpan is stored as float seconds, so 3 minutes 25.5 seconds becomes
                ' 205.5.
                .Add("@Length", SqlDbType.Float).Value = item.TotalLength.TotalSeconds
                .Add("@MediaStart", SqlDbType.Float).Value = item.MediaLength.Start.TotalSeconds
                .Add("@IntroStart", SqlDbType.Float).Value = item.Intro.Start.TotalSeconds
                .Add("@IntroMiddle", SqlDbType.Float).Value = item.Intro.Middle.TotalSeconds
                .Add("@IntroEnd", SqlDbType.Float).Value = item.Intro.End.TotalSeconds
                .Add("@HookStart", SqlDbType.Float).Value = item.Hook.Start.TotalSeconds
                .Add("@HookEnd", SqlDbType.Float).Value = item.Hook.End.TotalSeconds
                ' A Nothing list and an empty list are both stored as NULL. Any other list is
                ' serialized with Json.NET's default settings.
                .Add("@Loops", SqlDbType.NVarChar).Value = If(item.Loops IsNot Nothing AndAlso item.Loops.Count > 0, CObj(JsonConvert.SerializeObject(item.Loops)), DBNull.Value)
                .Add("@ExtroStart", SqlDbType.Float).Value = item.Extro.Start.TotalSeconds
                .Add("@MediaEnd", SqlDbType.Float).Value = item.MediaLength.End.TotalSeconds
                .Add("@TimeStretchOption", SqlDbType.Int).Value = item.TimeStretchOption
                ' Each time point above has a companion MediaId column, written in the same order
                ' as the times.
                .Add("@MediaStartMediaId", SqlDbType.Int).Value = item.MediaLength.StartMediaId
                .Add("@IntroStartMediaId", SqlDbType.Int).Value = item.Intro.StartMediaId
                .Add("@IntroMiddleMediaId", SqlDbType.Int).Value = item.Intro.MiddleMediaId
                .Add("@IntroEndMediaId", SqlDbType.Int).Value = item.Intro.EndMediaId
                .Add("@HookStartMediaId", SqlDbType.Int).Value = item.Hook.StartMediaId
                .Add("@HookEndMediaId", SqlDbType.Int).Value = item.Hook.EndMediaId
                .Add("@ExtroStartMediaId", SqlDbType.Int).Value = item.Extro.StartMediaId
                .Add("@MediaEndMediaId", SqlDbType.Int).Value = item.MediaLength.EndMediaId
                .Add("@OutCue", SqlDbType.NVarChar).Value = DbValue(item.OutCue)
                .Add("@Ending", SqlDbType.Int).Value = CInt(item.Ending)
                ' Colours are stored as whatever text their ToString produces, so the reader must
                ' be able to parse that format back.
                .Add("@BackColor", SqlDbType.NVarChar).Value = item.BackColor.ToString
                .Add("@TextColor", SqlDbType.NVarChar).Value = item.TextColor.ToString
                .Add("@BoundItemMediaId", SqlDbType.Int).Value = item.BoundItemMediaId
                .Add("@BoundItemPosition", SqlDbType.Int).Value = CInt(item.BoundItemPosition)
                ' A column the statement names but whose parameter is skipped here makes SQL
                ' Server reject the statement, so these flag tests must mirror the statement's own
                ' tests.
                If (additionalInfo And MediaItem.AdditionalInfoEnum.FirstReleaseYear) <> 0 Then
                    ' A year with no value is stored as NULL. The value goes into a SmallInt
                    ' column.
                    .Add("@FirstReleaseYear", SqlDbType.SmallInt).Value = If(item.FirstReleaseYear.HasValue, CObj(item.FirstReleaseYear.Value), DBNull.Value)
                End If
                If (additionalInfo And MediaItem.AdditionalInfoEnum.Album) <> 0 Then
                    ' An AlbumId of 0 or below means no album and is stored as NULL rather than as
                    ' the number.
                    .Add("@AlbumId", SqlDbType.Int).Value = If(item.AlbumId > 0, CObj(item.AlbumId), DBNull.Value)
                End If
                If (additionalInfo And MediaItem.AdditionalInfoEnum.AllDates) <> 0 Then
                    .Add("@DeleteDateUtc", SqlDbType.DateTime).Value = DbUtc(item.DeleteDateTime)
                End If
                If (additionalInfo And MediaItem.AdditionalInfoEnum.OriginalMediaLocation) <> 0 Then
                    .Add("@OriginalMediaLocation", SqlDbType.NVarChar).Value = DbValue(item.OriginalMediaLocation)
                End If
                ' Full is tested with "=", not with a bit test. Revision and Guid are added only
                ' when additionalInfo is exactly Full, so FirstReleaseYear Or Album alone never
                ' writes them.
                If additionalInfo = MediaItem.AdditionalInfoEnum.Full Then
                    .Add("@Revision", SqlDbType.Int).Value = item.Revision
                    .Add("@Guid", SqlDbType.UniqueIdentifier).Value = item.Guid
                End If
            End With
        End Sub

    ''' <summary>Sets the MediaCopyright parameters of an item for the UPDATE (isInsert False) or INSERT (True).</summary>
    Private ReadOnly _UpdateCopyrightCmdSetParams As Action(Of MediaItem, SqlCommand, Boolean) =
        Sub(item, command, isInsert)
            Dim copyright = item.Copyright
            With command.Parameters
                .Add("@MediaId", SqlDbType.Int).Value = item.MediaId
                .Add("@StartOffset", SqlDbType.Float).Value = copyright.StartOffset.TotalSeconds
                .Add("@CopyrightTitle", SqlDbType.NVarChar).Value = DbValue(copyright.CopyrightTitle)
                .Add("@Performer", SqlDbType.NVarChar).Value = DbValue(copyright.Performer)
                .Add("@RecordingNumber", SqlDbType.NVarChar).Value = DbValue(copyright.RecordingNumber)
                .Add("@RecordLabel", SqlDbType.NVarChar).Value = DbValue(copyright.RecordLabel)
                .Add("@ISRC", SqlDbType.NVarChar).Value = DbValue(copyright.ISRC)
                .Add("@License", SqlDbType.NVarChar).Value = DbValue(copyright.License)
                .Add("@Composer", SqlDbType.NVarChar).Value = DbValue(copyright.Composer)
                .Add("@Lyricist", SqlDbType.NVarChar).Value = DbValue(copyright.Lyricist)
                .Add("@Publisher", SqlDbType.NVarChar).Value = DbValue(copyright.Publisher)
                .Add("@Promoter", SqlDbType.NVarChar).Value = DbValue(copyright.Promoter)
                .Add("@Address", SqlDbType.NVarChar).Value = DbValue(copyright.Address)
                .Add("@PRS", SqlDbType.NVarChar).Value = DbValue(copyright.PRS)
                ' A duration is stored only when it overrides the item's length (0 reads back as
                ' "use the length").
                .Add("@TotalDuration", SqlDbType.Float).Value = If(copyright.HasTotalDurationOverride, copyright.TotalDuration.TotalSeconds, 0)
                ' This follows the same rule as TotalDuration: without an override, 0 is stored in
                ' place of the duration.
                .Add("@MusicDuration", SqlDbType.Float).Value = If(copyright.HasMusicDurationOverride, copyright.MusicDuration.TotalSeconds, 0)
                .Add("@Custom1", SqlDbType.NVarChar).Value = DbValue(copyright.Custom1)
                .Add("@Custom2", SqlDbType.NVarChar).Value = DbValue(copyright.Custom2)
                .Add("@Custom3", SqlDbType.NVarChar).Value = DbValue(copyright.Custom3)
                .Add("@Custom4", SqlDbType.NVarChar).Value = DbValue(copyright.Custom4)
            End With
        End Sub

    ''' <summary>The text, or NULL for Nothing.</summary>
    Private Shared Function DbValue(text As String) As Object
        ' CObj gives both branches of If the type Object, so the result can be either DBNull or
        ' the string.
        Return If(text Is Nothing, DBNull.Value, CObj(text))
    End Function

    ''' <summary>A local date as UTC, or NULL when there is none.</summary>
    Private Shared Function DbUtc(localDate As Date?) As Object
        ' An unset Date equals Date.MinValue and counts as no date. For Local or Unspecified
        ' kinds, ToUniversalTime applies the machine's offset, so 12:00 at UTC+1 is stored as
        ' 11:00.
        Return If(localDate.HasValue AndAlso localDate.Value > Date.MinValue, CObj(localDate.Value.ToUniversalTime), DBNull.Value)
    End Function

    ''' <summary>
    ''' The Location column: for audio and image files the path below the item's own folder (the
    ''' reader puts that folder back in front), otherwise the location as it is.
    ''' </summary>
    Private Function StoredLocation(item As MediaItem) As String
        ' Only audio files and images get a relative path. Every other content type keeps its
        ' location text unchanged.
        Select Case item.ContentType
            Case MediaItem.ContentTypesEnum.AudioFile, MediaItem.ContentTypesEnum.Image
                ' Nothing and "" are returned unchanged, so DbValue then stores NULL or ""
                ' respectively.
                If String.IsNullOrEmpty(item.MediaLocation) Then Return item.MediaLocation
                ' The trailing "\" means the prefix test matches only the whole folder name and
                ' leaves no leading separator. With a base "X:\base" and a location
                ' "X:\base\sub\a.wav", the stored value is "sub\a.wav".
                Dim basePath As String = GetMediaItemBasePath(item.MediaId, DataLocations.LocationTypeEnum.Main) & "\"
                ' The comparison ignores case, so a location whose folder differs from the base
                ' path only in letter case is still trimmed.
                If item.MediaLocation.StartsWith(basePath, StringComparison.InvariantCultureIgnoreCase) Then Return item.MediaLocation.Substring(basePath.Length)
                ' A file outside the item's folder keeps only its file name. Its directory is
                ' dropped, and the reader will look for it in the item's folder instead.
                Return IO.Path.GetFileName(item.MediaLocation)
            Case Else
                Return item.MediaLocation
        End Select
    End Function

End Class
