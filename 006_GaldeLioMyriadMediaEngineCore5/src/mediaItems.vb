' Collection of MediaItem that raises change notifications through ObservableCollection, and adds
' lookup by MediaId and random selection among items that are playable and valid for a given time.
Imports System.Collections.ObjectModel

Public Class MediaItems
    Inherits ObservableCollection(Of MediaItem)

    Public Sub New()
        MyBase.New
    End Sub
    Public Sub New(ByVal list As IEnumerable(Of MediaItem))
        MyBase.New(list)
    End Sub

    ''' <summary>
    ''' This shadows the base IndexOf. An unknown id makes FirstOrDefault return Nothing, which the
    ''' base search reports as -1 unless the collection holds a Nothing entry.
    ''' </summary>
    Public Shadows Function IndexOf(ByVal mediaId As Integer) As Integer
        Return MyBase.IndexOf((From m In Items Where m.MediaId = mediaId).FirstOrDefault)
    End Function
    Public Function ItemById(ByVal mediaId As Integer) As MediaItem
        Return (From m In Items Where m.MediaId = mediaId).FirstOrDefault
    End Function

    Public Function RandomItem(ByVal generator As Random, validForDateTimeUtc As Date?) As MediaItem
        ' An item qualifies unless its content is known to be missing and its local content is not
        ' confirmed present, and IsValidForDateTime must also accept the time.
        Dim selectSongs = (From i In Items Where (i.ContentExists <> MediaItem.ContentExistsEnum.No OrElse i.LocalContentExists = MediaItem.ContentExistsEnum.Yes) AndAlso i.IsValidForDateTime(validForDateTimeUtc)).ToList
        If selectSongs.Count <= 0 Then Return Nothing

        If generator Is Nothing Then generator = New Random
        ' The upper bound of Next is exclusive, so with 3 candidates the index is 0, 1 or 2.
        Return selectSongs(generator.Next(0, selectSongs.Count))
    End Function

End Class
