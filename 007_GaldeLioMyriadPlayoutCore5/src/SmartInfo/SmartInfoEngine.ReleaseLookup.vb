' Looks up release information for the current media item through the music API and writes the
' results back to the item and, when a full database is present, to the database.
' LookupReleaseInfoAsync first searches for releases by title and artist, retrying once with a
' shortened title. Only an item with at least one release goes on to the updates. From those
' releases it may import a cover image, set the earliest release year and pick an ISRC, each gated
' by the UpdateImage, UpdateYear and UpdateIsrc flags. The collected fields are then written in
' one call, and a last-updated stamp is written separately when needed.
Option Strict On
Option Explicit On
Imports System.IO
Imports System.Net
Imports System.Web
Imports GaldeLio.Common5
Imports GaldeLio.Common5.General
Imports GaldeLio.MyriadDatabaseCore5.Database
Imports GaldeLio.MyriadDatabaseCore5.MyriadMedia
Imports GaldeLio.MyriadDatabaseCore5.Program
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadMediaEngineCore5.Common
Imports GaldeLio.MyriadPlayoutCore5.OneMusicApi
Imports Newtonsoft.Json

Namespace SmartInfo

    Partial Public Class SmartInfoEngine

#Region "Fields"

#End Region

#Region "Constructors"

#End Region

#Region "Finalizers"

#End Region

#Region "Delegates"

#End Region

#Region "Events"

#End Region

#Region "Enums"

#End Region

#Region "Interfaces"

#End Region

#Region "Properties"

#End Region

#Region "Methods"

#Region "Protected Methods"

#End Region

#Region "Public Methods"

#End Region

#Region "Private Methods"

        Partial Friend NotInheritable Class ReleaseLookup

            ''' <summary>
            ''' Returns False on cancellation or when no release is found, and True otherwise, even
            ''' when nothing ends up being written.
            ''' </summary>
            Friend Async Function LookupReleaseInfoAsync() As Task(Of Boolean)
                Dim titleMatcher As New TrackTitleMatcher(Nothing)
                titleMatcher.ItemTitle = Context.Item.ItemTitle
                Dim releases As List(Of ReleaseResult) = Nothing

                ' Two passes at most: the first searches with the title as it stands, and the
                ' second with parenthesised text turned into angle-bracket text and then cut off.
                For attempt As Integer = 1 To 2
                    If titleMatcher.ItemTitle > "" Then
                        ' The title is cut at the first "<", so "Song <Live>" is searched as
                        ' "Song". A "<" at position 0 is left alone, so an empty title is never
                        ' produced.
                        Dim bracketPos As Integer = titleMatcher.ItemTitle.IndexOf("<")
                        If bracketPos > 0 Then
                            titleMatcher.ItemTitle = titleMatcher.ItemTitle.Substring(0, bracketPos).Trim()
                        End If
                    End If

                    Dim artist As String = Context.Item.DisplayBy
                    If artist > "" Then
                        ' DisplayBy is tried first, and an empty DisplayBy skips this search.
                        releases = Await Api.GetReleasesAsync(titleMatcher.ItemTitle, artist, True, Context.Request.Engine._Settings.SearchMinimumCertainty, Context.Request.Token, True)
                    End If

                    If Context.Request.Token.IsCancellationRequested Then Return False

                    ' Falls back to SelectedArtistName only when the first search found nothing,
                    ' so a hit under DisplayBy takes priority.
                    If releases Is Nothing OrElse releases.Count = 0 Then
                        artist = Context.Item.SelectedArtistName
                        releases = Await Api.GetReleasesAsync(titleMatcher.ItemTitle, artist, True, Context.Request.Engine._Settings.SearchMinimumCertainty, Context.Request.Token, True)
                    End If

                    If Context.Request.Token.IsCancellationRequested Then Return False

                    If releases IsNot Nothing AndAlso releases.Count > 0 Then Exit For

                    ' Reaching here on the second pass means both artists failed with the
                    ' shortened title as well.
                    If attempt = 2 Then Return False

                    If MediaEngCoreShared.IsMediaItemTitleBracketable(titleMatcher.ItemTitle) Then
                        ' "Song (Remix)" becomes "Song <Remix>", which the cut at the top of the
                        ' next pass reduces to "Song". ISRC is then no longer updated, because the
                        ' match rests on a shortened title.
                        titleMatcher.ItemTitle = titleMatcher.ItemTitle.Replace("(", "<").Replace(")", ">")
                        UpdateIsrc = False
                    Else
                        Return False
                    End If
                Next

                Dim writeLastUpdated As Boolean = False

                If UpdateImage Then
                    ' Only the first release that has images is considered, in the order the API
                    ' returned them.
                    Dim release As ReleaseResult = (From r In releases Where r.HasImages Select r).FirstOrDefault()
                    If release IsNot Nothing Then
                        Dim imageUrl As String = ""
                        ' Prefers an image whose URL ends with the configured default extension.
                        ' If that extension is not gif, jpg or bmp, imageUrl stays empty rather
                        ' than Nothing, so the fallback below is skipped and no image is
                        ' downloaded.
                        Select Case Context.Request.Engine._MyriadDatabaseBasic.DatabaseSettings.Media.DefaultImageFileExtension.ToLower()
                            Case "gif"
                                imageUrl = (From i In release.Images Where i.Url.EndsWith("gif", StringComparison.CurrentCultureIgnoreCase) Select i.Url).FirstOrDefault()
                            Case "jpg"
                                imageUrl = (From i In release.Images Where i.Url.EndsWith("jpeg", StringComparison.CurrentCultureIgnoreCase) Or i.Url.EndsWith("jpg", StringComparison.CurrentCultureIgnoreCase) Select i.Url).FirstOrDefault()
                            Case "bmp"
                                imageUrl = (From i In release.Images Where i.Url.EndsWith("bmp", StringComparison.CurrentCultureIgnoreCase) Select i.Url).FirstOrDefault()
                        End Select

                        Dim checkContentType As Boolean = False
                        If imageUrl Is Nothing Then
                            ' As a fallback, takes a URL with no extension. Since its format is
                            ' unknown, the response content type must be checked before importing.
                            imageUrl = (From i In release.Images Where Path.GetExtension(i.Url) = "" Select i.Url).FirstOrDefault()
                            checkContentType = True
                        End If

                        If imageUrl > "" Then
                            Using client As New WebClient()
                                Try
                                    ' The temp file takes the URL's base name plus the configured
                                    ' extension, so the MIME check below maps that extension, not
                                    ' the server's.
                                    Dim tempFile As String = Path.Combine(Path.GetTempPath(), Path.GetFileNameWithoutExtension(imageUrl)) & "." & Context.Request.Engine._MyriadDatabaseBasic.DatabaseSettings.Media.DefaultImageFileExtension
                                    Dim message As String = String.Format("Requesting image file '{0}'", imageUrl)
                                    ___BRDebug.Append(message, Common5.DebugMode.Maximum, Common5.DebugIndent.None)
                                    client.DownloadFile(Api.GetImageRequestUri(imageUrl), tempFile)
                                    ' Images matched by extension are imported without further
                                    ' checks.
                                    Dim importImage As Boolean = Not checkContentType
                                    If checkContentType Then
                                        ' Only a matching content type sets importImage.
                                        Try
                                            Dim contentType As String = client.ResponseHeaders("Content-Type")
                                            ' The MIME type expected for the temp file's extension
                                            ' must equal the server's Content-Type header exactly,
                                            ' ignoring case.
                                            If MimeMapping.GetMimeMapping(tempFile).Equals(contentType, StringComparison.CurrentCultureIgnoreCase) Then
                                                importImage = True
                                            End If
                                        Catch ex As Exception
                                            importImage = False
                                        End Try
                                    End If

                                    If Context.Request.Token.IsCancellationRequested Then Return False

                                    If Context.Request.Engine._MyriadDatabaseFull IsNot Nothing Then
                                        If importImage Then
                                            ' When a MediaImage comes back, it is added and
                                            ' selected as the item's first image, and the item is
                                            ' marked for a last-updated write.
                                            Dim image As MediaImage = Context.Request.Engine._MyriadDatabaseFull.Media.ImportImageForMediaItem(Context.Item.MediaId, tempFile, 0, True)
                                            If image IsNot Nothing Then
                                                Context.Item.ImageLocations.Add(image)
                                                Context.Item.SelectedImageLocationIndex = 0
                                                writeLastUpdated = True
                                            End If
                                        End If
                                    End If

                                    Try
                                        ' Deletion failures are ignored. The outer Catch also
                                        ' swallows download or import errors, so a failed image
                                        ' never stops the year and ISRC updates.
                                        GeneralEx.DFSDelete(tempFile)
                                    Catch ex As Exception
                                    End Try
                                Catch ex As Exception
                                End Try
                            End Using
                        End If
                    End If
                End If

                Dim fields As New WriteMultipleFieldsClass()

                If UpdateYear Then
                    ' Releases whose YearAsDate is Date.MinValue count as undated. Of the rest,
                    ' the earliest one supplies the first-release year.
                    Dim firstRelease As ReleaseResult = (From r In releases Where r.YearAsDate > Date.MinValue Order By r.YearAsDate Select r).FirstOrDefault()
                    If firstRelease IsNot Nothing Then
                        Context.Item.Year = CShort(firstRelease.YearAsDate.Year)
                        fields.HasFirstReleaseYear = True
                        fields.FirstReleaseYear = Context.Item.Year
                    End If
                End If

                If UpdateIsrc Then
                    Try
                        ' Undated releases are mapped to Date.MaxValue so that the ordering below
                        ' places them after every dated release.
                        Dim releaseTracks = (From r In releases
                                             Where r.TracksWithIsrc IsNot Nothing
                                             Select New With {.ReleaseYear = If(r.YearAsDate > Date.MinValue, r.YearAsDate, Date.MaxValue), .TracksWithIsrc = r.TracksWithIsrc}).ToList()
                        If releaseTracks IsNot Nothing AndAlso releaseTracks.Count > 0 Then
                            For Each releaseTrack In releaseTracks.OrderBy(Function(r) r.ReleaseYear)
                                Dim tracks As List(Of Track) = releaseTrack.TracksWithIsrc
                                ' If no track title matches but the release holds exactly one
                                ' track, that single track is accepted as the match.
                                Dim matchingTracks As IEnumerable(Of Track) = tracks.Where(AddressOf titleMatcher.IsTitleMatch)
                                If Not matchingTracks.Any() AndAlso tracks.Count = 1 Then
                                    matchingTracks = tracks
                                End If
                                For Each matchedTrack As Track In matchingTracks
                                    If matchedTrack IsNot Nothing Then
                                        ' Takes the first non-empty ISRC of the track. Exit Try
                                        ' then leaves both loops, so the earliest release with a
                                        ' usable ISRC wins.
                                        Dim isrc As String = matchedTrack.ISRC.FirstOrDefault(Function(i) i > "")
                                        If isrc > "" Then
                                            fields.HasISRC = True
                                            fields.ISRC = isrc
                                            Exit Try
                                        End If
                                    End If
                                Next
                            Next
                        End If
                    Catch ex As Exception
                        ' A parsing failure is logged and reported to metrics, and the year
                        ' collected above is still written.
                        ___BRDebug.AppendException(Common5.DebugMode.Normal, ex)
                        Context.Request.Engine.MetricsWatcher.TrackException(ex, "Parsing ISRC for SmartInfo", Nothing, Nothing)
                    End Try
                End If

                If Context.Request.Token.IsCancellationRequested Then Return False

                If Context.Request.Engine._MyriadDatabaseFull IsNot Nothing Then
                    ' VB gives And priority over Or, so this reads as (AutoUpdateDatabase And
                    ' HasCopyrightChanges) Or HasItemChanges.
                    If Context.Request.Engine._Settings.AutoUpdateDatabase And fields.HasCopyrightChanges Or fields.HasItemChanges Then
                        ' A successful write that includes item changes clears the flag, so the
                        ' separate last-updated write below is skipped.
                        If Await Context.Request.Engine._MyriadDatabaseFull.Media.WriteItemMultipleFieldsAsync(Context.Item.MediaId, fields, True) AndAlso fields.HasItemChanges Then
                            writeLastUpdated = False
                        End If
                    End If

                    If writeLastUpdated Then
                        ' Reached when an image was imported but no item-field write cleared the
                        ' flag; the stamp is written in UTC.
                        Await Context.Request.Engine._MyriadDatabaseFull.Media.WriteItemLastUpdatedAsync(Context.Item.MediaId, DateTime.UtcNow, True)
                    End If
                End If

                Return True
            End Function

        End Class

#End Region

#Region "Event Handlers"

#End Region

#Region "Event Invocators"

#End Region

#Region "Operators"

#End Region

#End Region

    End Class

End Namespace
