Imports System.IO
Imports GaldeLio.Common5
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.MyriadMediaEngineCore5

Partial Public Class MyriadMedia
    Implements IMedia

    ''' <summary>
    ''' Replaces the audio of an item already in the library with the file given, keeping the
    ''' item's details: the item takes the file's format and length, the audio goes into its media
    ''' location the way an import puts it there (converting to the library format, auto-top and
    ''' extro as the settings say), and the item's main record is written back. The old audio is set
    ''' aside until the new one is in place and put back when the import fails. Runs on the
    ''' caller's thread; call it from a worker.
    ''' </summary>
    Public Function ImportMediaFile(mediaItem As MediaItem, importFileName As String, params As ImportMediaFileParams) As BooleanResult
        If mediaItem Is Nothing Then Return New BooleanResult(False, "No media item to replace the audio of")
        If params Is Nothing Then params = New ImportMediaFileParams

        Dim fileItem As New MediaItem
        If fileItem.ReadFromFile(importFileName, False, True) = MediaItem.ReadFromFileResultEnum.Failed OrElse fileItem.AudioFormat Is Nothing Then
            Return New BooleanResult(False, $"The audio information of '{importFileName}' cannot be read")
        End If
        With mediaItem
            .AudioFormat = fileItem.AudioFormat
            .TotalLength = fileItem.TotalLength
            .MediaLength = New MediaTiming(TimeSpan.Zero, ModGeneral.Max(fileItem.TotalLength, TimeSpan.Zero))
        End With

        ' The import never copies over an existing file, so the old audio moves aside first.
        Dim oldLocation As String = mediaItem.MediaLocation
        Dim asideLocation As String = Nothing
        Try
            If oldLocation > "" AndAlso File.Exists(oldLocation) Then
                asideLocation = oldLocation & ".replaced"
                If File.Exists(asideLocation) Then File.Delete(asideLocation)
                File.Move(oldLocation, asideLocation)
            End If
        Catch ex As Exception
            Return New BooleanResult(False, ex)
        End Try

        Dim result As ImportMediaFileResult = ImportMediaFileIntoMediaLocationAsync(mediaItem.MediaId, mediaItem, importFileName, params, False, Nothing, True, True, False).GetAwaiter.GetResult
        If Not result.Success Then
            Try
                If asideLocation IsNot Nothing AndAlso Not File.Exists(oldLocation) Then File.Move(asideLocation, oldLocation)
            Catch ex As Exception
            End Try
            mediaItem.MediaLocation = oldLocation
            Return New BooleanResult(False, result.FailureReason)
        End If

        If asideLocation IsNot Nothing Then
            Try
                File.Delete(asideLocation)
            Catch ex As Exception
            End Try
        End If
        mediaItem.ContentExists = MediaItem.ContentExistsEnum.Yes
        ' Only the main record is written, so details that were not read stay as they are.
        If Not WriteItem(mediaItem, MediaItem.AdditionalInfoEnum.None, WriteMediaItemFlags.WriteMetadataToFile) Then
            Return New BooleanResult(False, "The media item could not be written to the database")
        End If
        Return New BooleanResult(True)
    End Function

End Class
