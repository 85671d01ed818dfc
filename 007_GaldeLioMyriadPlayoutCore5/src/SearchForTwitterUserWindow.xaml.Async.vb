' Runs one user search for the current artist name and reports the outcome through the window's
' bindable properties. TwitterInfoLevel moves from Loading to Results, NoResults or None, and on
' results the list and first selection are set on the UI dispatcher. SearchForArtist starts each
' call with a fresh token, and a cancelled token drops that search's outcome.
Imports System.Threading
Imports System.Windows

Partial Friend Class SearchForTwitterUserWindow

    Private Async Sub SearchTwitterForArtistAsync(ct As CancellationToken, Optional silentMode As Boolean = False)
        TwitterUserSearchResults = Nothing

        ' An empty name skips the lookup and shows no status, and the results stay Nothing from
        ' the line above.
        If ArtistName = "" Then
            TwitterInfoLevel = SmartInfo.SmartInfoItem.InformationLevelEnum.None
            Return
        End If

        TwitterInfoLevel = SmartInfo.SmartInfoItem.InformationLevelEnum.Loading
        ' Asks for at most 40 matching users, with silentMode passed through to the handler.
        Dim users = Await TwitterHandler.GetUserSearchResultsAsync(ArtistName, 40, silentMode)

        ' A cancelled search leaves the window to the newer search. A Nothing result and an empty
        ' result end in NoResults.
        If ct.IsCancellationRequested Then Return
        If users IsNot Nothing AndAlso users.Count > 0 Then
            ' The collection is built and assigned on the dispatcher thread because the list is
            ' bound to it. Invoke waits until this work is done, so the selection is set before
            ' the method ends. For example, three users give a three-item collection, and the
            ' first becomes SelectedTwitterUser.
            Application.Current.Dispatcher.Invoke(Function()
                                                      Dim col As New ObjectModel.ObservableCollection(Of SmartInfo.TwitterUserItemClass)
                                                      For Each user In users
                                                          Dim uic As New SmartInfo.TwitterUserItemClass(user)
                                                          col.Add(uic)
                                                      Next

                                                      TwitterUserSearchResults = col

                                                      TwitterInfoLevel = SmartInfo.SmartInfoItem.InformationLevelEnum.Results
                                                      SelectedTwitterUser = TwitterUserSearchResults.FirstOrDefault
                                                      Return True
                                                  End Function)
        Else
            TwitterInfoLevel = SmartInfo.SmartInfoItem.InformationLevelEnum.NoResults
        End If
    End Sub
End Class
