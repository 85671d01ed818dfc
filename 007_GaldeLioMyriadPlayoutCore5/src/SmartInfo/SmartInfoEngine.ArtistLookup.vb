' Looks up an artist's Wikipedia page and Twitter username through the OneMusicApi service and
' stores them on a SmartInfoItem, optionally saving each one to the Myriad database. Cancellation
' is checked before and after the remote call. Each requested field is taken from the first
' returned artist that has a value. It is written to the database only when a full database is
' present and auto-update is enabled.
#If Not LITE Then

Imports System.ComponentModel
Imports System.Threading
Imports GaldeLio.MyriadDatabaseCore5

Namespace SmartInfo
Partial Public Class SmartInfoEngine
    Implements INotifyPropertyChanged


#Region "Lookup web pages"


    Private Shared Async Function LookupArtistWikipediaPage(smartInfoEngine As SmartInfoEngine, cts As CancellationTokenSource, item As SmartInfoItem,
                                                            searchWikipedia As Boolean, searchTwitter As Boolean) As Task(Of Boolean)

        Dim Artists As List(Of OneMusicApi.Artist) = Nothing

        If cts.IsCancellationRequested Then Return False

        If Artists Is Nothing OrElse Artists.Count = 0 Then

            Artists = Await OneMusicApi.Api.GetArtistsAsync(item.SelectedArtistName, False,
                                                           smartInfoEngine._Settings.SearchMinimumCertainty, cts.Token, True)

        End If

        If cts.IsCancellationRequested Then Return False

        ' A missing or empty result returns False here, leaving the item's existing page and
        ' username untouched.
        If Artists Is Nothing OrElse Artists.Count <= 0 Then Return False

        If searchWikipedia Then

            ' VB string comparison treats Nothing as empty, so the "> """ test skips artists with
            ' no page. If none has one, FirstOrDefault sets the page to Nothing.
            item.WikipediaPage = Artists.Where(Function(a) a.GetWikipediaPage > "").Select(Function(a) a.GetWikipediaPage).FirstOrDefault

            If smartInfoEngine._MyriadDatabaseFull IsNot Nothing AndAlso smartInfoEngine._Settings.AutoUpdateDatabase AndAlso
                String.IsNullOrWhiteSpace(item.WikipediaPage) = False Then

                Dim Saved As Boolean = Await smartInfoEngine._MyriadDatabaseFull.WriteExternalInfoForArtistAsync(item.SelectedArtistId, MyriadDatabaseBase.ExternalInfoTypesEnum.wikipedia, item.WikipediaPage, True)

                ' This flag is only ever set to True here and is never cleared.
                If Saved Then
                    item.WikipediaPageSavedInDatabase = True
                End If

            End If

        End If

        If searchTwitter Then

            item.TwitterScreenName = Artists.Where(Function(a) a.GetTwitterUsername > "").Select(Function(a) a.GetTwitterUsername).FirstOrDefault

            If smartInfoEngine._MyriadDatabaseFull IsNot Nothing AndAlso smartInfoEngine._Settings.AutoUpdateDatabase AndAlso
                String.IsNullOrWhiteSpace(item.TwitterScreenName) = False Then

                Dim Saved As Boolean = Await smartInfoEngine._MyriadDatabaseFull.WriteExternalInfoForArtistAsync(item.SelectedArtistId, MyriadDatabaseBase.ExternalInfoTypesEnum.twitter, item.TwitterScreenName, True)

                If Saved Then
                    item.TwitterScreenNameSavedInDatabase = True
                End If

            End If

        End If

        ' True is returned even when neither field was found.
        Return True
    End Function

#End Region

End Class
End Namespace

#End If
