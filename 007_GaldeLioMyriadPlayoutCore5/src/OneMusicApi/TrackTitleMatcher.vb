Namespace OneMusicApi
    ''' <summary>
    ''' Tells whether a release's track is the item being looked up: the titles match when they are
    ''' the same once bracketed parts ("(Remastered)", "[Live]", "&lt;Edit&gt;"), case, spaces and
    ''' punctuation are left aside.
    ''' </summary>
    Public Class TrackTitleMatcher

        Public Property ItemTitle As String

        Public Sub New(itemTitle As String)
            Me.ItemTitle = itemTitle
        End Sub

        Public Function IsTitleMatch(track As Track) As Boolean
            If track Is Nothing Then Return False
            Dim wanted = Normalise(ItemTitle)
            Return wanted > "" AndAlso wanted = Normalise(track.Title)
        End Function

        Private Shared Function Normalise(title As String) As String
            Dim unbracketed = Text.RegularExpressions.Regex.Replace(If(title, ""), "\([^)]*\)|\[[^\]]*\]|<[^>]*>", "")
            Return New String(unbracketed.ToLowerInvariant.Where(AddressOf Char.IsLetterOrDigit).ToArray)
        End Function

    End Class
End Namespace
