' Converts a source audio file into an Opus preview, either whole or limited to an intro or extro
' segment, and relays the encoder's progress. CreatePreview first encodes into a temporary file
' beside the destination. It then replaces any existing destination by renaming that file, and
' gives it the source's last write time. The progress handler passes encoder updates on through
' this class's own event and into Progress.
Imports System.ComponentModel
Imports System.IO
Imports GaldeLio.Common5
Imports GaldeLio.MyriadCore5.Media
Imports GaldeLio.Multimedia5

Namespace Media.Previews
Public Class PreviewAudioFileCreator

    ''' <summary>
    ''' AppTempConversionFiles, if set, receives the temporary file path.
    ''' </summary>
    Public Class CreatePreviewFileParams
        Property BitRate As AudioFormat.BitRateEnum
        Property SourceFile As String
        Property DestFile As String
        ''' <summary>
        ''' Whether we're creating an Intro, Body or Extro file
        ''' </summary>
        Property FilePart As MediaFilePartFlags
        Property MediaStart As TimeSpan
        Property MediaEnd As TimeSpan
        Public AppTempConversionFiles As List(Of String)
    End Class

    Public Event ProgressChanged(sender As Object, e As ProgressChangedEventArgs)
    Public Property Progress As ProgressClass


    Function CreatePreview(params As CreatePreviewFileParams) As String
        With params
            ___BRDebug.EnterMethod($"Converting {.SourceFile} to {.DestFile} from {.MediaStart.ToString} to {.MediaEnd.ToString}")
            Dim result As String = ""
            Dim tempPreviewName As String = ""
            Try
                If Not My.Computer.FileSystem.FileExists(.SourceFile) Then
                    Throw New FileNotFoundException($"The media file '{.SourceFile}' could not be found.")
                Else
                    ' An offset of -1 means it is not set. Intro passes both start and end, Extro
                    ' passes only the start, and Body passes neither.
                    Dim sourceIntroOffset As Long = -1
                    Dim sourceExtroOffset As Long = -1
                    Select Case .FilePart
                        Case MediaFilePartFlags.Intro
                            sourceIntroOffset = .MediaStart.Ticks
                            sourceExtroOffset = .MediaEnd.Ticks
                        Case MediaFilePartFlags.Extro
                            sourceIntroOffset = .MediaStart.Ticks
                        Case MediaFilePartFlags.Body
                    End Select

                    Dim encoder As New GaldeLio.Multimedia5.OpusAudio.OpusFileEncoder


                    AddHandler encoder.ProgressChanged, AddressOf EncoderProgressChanged
                    ' The temp file goes in the destination's folder because RenameFile below
                    ' changes only the name, not the folder.
                    tempPreviewName = GetTempFilename(Path.GetDirectoryName(.DestFile), "opus")
                    If .AppTempConversionFiles IsNot Nothing Then
                        Try
                            ' A failure to record the temp path is ignored so that it cannot stop
                            ' the conversion.
                            .AppTempConversionFiles.Add(tempPreviewName)
                        Catch ex As Exception

                        End Try
                    End If
                    ___BRDebug.Append($"Encoding {.SourceFile} to Opus")
                    encoder.EncodeFileEx(.SourceFile, sourceIntroOffset, sourceExtroOffset, tempPreviewName, 2, 10, .BitRate)

                    ' Renaming onto an existing file name fails, so any old destination is removed
                    ' first.
                    If My.Computer.FileSystem.FileExists(.DestFile) Then
                        ___BRDebug.Append($"Destination file {.DestFile} exists, deleting")
                        DFSDelete(.DestFile)
                    End If
                    ___BRDebug.Append($"Renaming {tempPreviewName} to {.DestFile}")
                    My.Computer.FileSystem.RenameFile(tempPreviewName, Path.GetFileName(.DestFile))
                    Dim lastWriteTimeUtc As New FileInfo(.SourceFile)
                    Dim newFile As New FileInfo(.DestFile)
                    ' The preview takes the source's last write time instead of the time it was
                    ' encoded.
                    newFile.LastWriteTimeUtc = lastWriteTimeUtc.LastWriteTimeUtc
                    result = .DestFile
                    encoder = Nothing
                End If
            Catch ex As Exception
                Try
                    ' The temp file is removed if possible, and any delete error is swallowed so
                    ' that the original exception is the one rethrown.
                    My.Computer.FileSystem.DeleteFile(tempPreviewName)
                Catch otherEx As Exception
                End Try
                ___BRDebug.AppendException(ex)
                Throw
            Finally
                ___BRDebug.ExitMethod()
            End Try
            ' This is reached only on success, so the returned value is DestFile.
            Return result
        End With
    End Function

    Private Sub EncoderProgressChanged(sender As Object, e As ProgressChangedEventArgs)
        RaiseEvent ProgressChanged(Me, e)
        ' Progress is optional, and the event is raised with this creator as sender in both cases.
        If Progress IsNot Nothing Then Progress.CurrentActionProgress = e.ProgressPercentage
    End Sub
End Class
End Namespace
