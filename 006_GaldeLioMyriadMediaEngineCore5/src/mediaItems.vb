Imports System.Collections.ObjectModel

Public Class MediaItems
    Inherits ObservableCollection(Of MediaItem)

    Public Sub New()
        MyBase.New
    End Sub
    Public Sub New(ByVal list As IEnumerable(Of MediaItem))
        MyBase.New(list)
    End Sub

    Public Shadows Function IndexOf(ByVal mediaId As Integer) As Integer
        ' No match gives Nothing, so IndexOf normally returns -1; with duplicate ids the first
        ' match wins.
        Dim index As Integer = MyBase.IndexOf((From m In Items Where m.MediaId = mediaId).FirstOrDefault)
        Return index
    End Function
    Public Function ItemById(ByVal mediaId As Integer) As MediaItem
        Dim itemm As MediaItem = (From m In Items Where m.MediaId = mediaId).FirstOrDefault
        Return itemm
    End Function

    Public Function RandomItem(ByVal generator As Random, validForDateTimeUtc As Date?) As MediaItem
        ' Any state other than No counts as playable, as does local content known to exist.
        Dim selectSongs = (From i In Items Where (i.ContentExists <> MediaItem.ContentExistsEnum.No OrElse i.LocalContentExists = MediaItem.ContentExistsEnum.Yes) AndAlso i.IsValidForDateTime(validForDateTimeUtc)).ToList
        If selectSongs.Count <= 0 Then Return Nothing

        ' Pass a shared generator: new Random instances made in quick succession can share a
        ' seed and repeat picks.
        If generator Is Nothing Then generator = New Random
        Dim itemm As MediaItem = selectSongs(generator.Next(0, selectSongs.Count))
        Return itemm
    End Function

End Class
