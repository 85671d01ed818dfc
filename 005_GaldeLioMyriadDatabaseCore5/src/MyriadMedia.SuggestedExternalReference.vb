Imports System.Xml.Serialization
Imports System.ComponentModel
Imports GaldeLio.Common5
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.Multimedia5
Imports GaldeLio.Multimedia5.AudioEngineering
Imports GaldeLio.Multimedia5.MediaContainers
Imports GaldeLio.SmoothStream5

Partial Public Class MyriadMedia
    Implements IMedia, INotifyPropertyChanged
    Public Async Function GetSuggestedUniqueExternalReferenceAsync(ByVal item As MediaItem) As Task(Of String) Implements IMedia.GetSuggestedUniqueExternalReferenceAsync
        'This should generate a suggested external reference for a media item.
        'It should not generate a number like the METADB counter.
        'It should query the database and ensure that it is actually unique.
        'If it cannot be unique, we simply return Nothing.
        If item Is Nothing = True Then Return Nothing
        'Try getting the alphanumeric string.
        Dim str As String = item.GetSuggestedExternalReference
        Dim counter As Integer = 0
        Dim value As String = str
        ' Checks the base text, then "-1" through "-10000": up to 10001 database lookups before
        ' giving up with Nothing.
        Do While counter <= 10000
            Dim exists As Integer = Await _MyriadDatabase.Media.FindMediaIdByExternalReferenceAsync(value, True)
            ' A result of zero means no item holds this reference, so it is free.
            If exists = 0 Then Return value
            If exists = item.MediaId Then Return value 'This is this item. So it's unique in regards to itself. There's no problem.
            'Another item already uses this reference. Try the next suffix.
            counter += 1
            ' The suffix always goes onto the base text, not the last attempt, so "ABC" gives
            ' "ABC-1", then "ABC-2".
            value = str & "-" & counter.ToInvariantString
        Loop
        'If we're this far, we're not getting a unique reference.
        Return Nothing
    End Function
End Class
