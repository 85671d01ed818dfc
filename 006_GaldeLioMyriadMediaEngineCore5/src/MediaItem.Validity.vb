Imports System.Threading.Tasks
Imports GaldeLio.Common5

Partial Public Class MediaItem

    ''' <summary>
    ''' Looks again for the item's media, off the caller's thread for an audio file, and sets
    ''' ContentExists from what it finds (so views showing it update). True when the media is there
    ''' and the item has playable content. A failed look counts as missing and is reported unless
    ''' silentMode.
    ''' </summary>
    Public Async Function GetIsValidMediaItem(silentMode As Boolean) As Task(Of Boolean)
        If _ContentType = ContentTypesEnum.AudioFile Then
            Dim location As String = _MediaLocation
            Dim found As Boolean
            Try
                found = location > "" AndAlso Await Task.Run(Function() ___BRGeneral.CheckFileExists(location))
            Catch ex As Exception
                ___BRDebug.ReportError($"looking for the media file '{location}'", ex, silentMode)
            End Try
            ContentExists = If(found, ContentExistsEnum.Yes, ContentExistsEnum.No)
        Else
            CheckContentExists()
        End If
        Return ContentExists <> ContentExistsEnum.No AndAlso HasPlayableContent
    End Function

    ''' <summary>
    ''' Marks what was read about the item as out of date: no information level is held any more
    ''' and whether its media exists is unknown, so the next reads fetch them again.
    ''' </summary>
    Public Sub ExpireItem()
        InformationLevel = AdditionalInfoEnum.None
        ContentExists = ContentExistsEnum.Unknown
    End Sub

End Class
