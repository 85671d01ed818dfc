Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports GaldeLio.Common5
Imports GaldeLio.Common5.General
Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.MyriadCore5.Media
Imports GaldeLio.MyriadMediaEngineCore5

Namespace Media.Previews
''' <summary>
''' Builds the three Opus preview parts (start, main, end) for every media item in an id range. It
''' skips parts that are already current and reports progress through CurrentProgress and
''' OverallProgress. Setting StopRequested ends the run at the next check.
''' </summary>
Public Class BulkPreviewCreator
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Private _StopRequested As Boolean

    Property StopRequested As Boolean
        Get
            Return _StopRequested
        End Get
        Set(value As Boolean)
            ' Only a real change notifies. Setting True also changes the caption at once, though
            ' the loop reacts only between batches, items and preview parts, so an encode already
            ' running finishes first.
            If Not _StopRequested.Equals(value) Then
                _StopRequested = value
                If _StopRequested AndAlso CurrentProgress IsNot Nothing Then _
                    CurrentProgress.Caption = "Stopping..."

                NotifyPropertyChanged("StopRequested")
            End If
        End Set
    End Property

    Private _CurrentProgress As ProgressItem
    Property CurrentProgress As ProgressItem
        Get
            Return _CurrentProgress
        End Get
        Set(value As ProgressItem)
            ' A current value of Nothing always counts as a change, so assigning Nothing again
            ' still raises PropertyChanged.
            If (_CurrentProgress Is Nothing OrElse Not _CurrentProgress.Equals(value)) Then
                _CurrentProgress = value
                NotifyPropertyChanged("CurrentProgress")
            End If
        End Set
    End Property

    Private _OverallProgress As ProgressItem
    Property OverallProgress As ProgressItem
        Get
            Return _OverallProgress
        End Get
        Set(value As ProgressItem)
            If (_OverallProgress Is Nothing OrElse Not _OverallProgress.Equals(value)) Then
                _OverallProgress = value
                NotifyPropertyChanged("OverallProgress")
            End If
        End Set
    End Property

    Public Class CreatePreviewFilesParams
        Public StartId As Integer
        Public EndId As Integer
        Public WC As WaitCursor
        Public SilentMode As Boolean
        Public TransferFormat As Object = MediaTransferFormatEnum.FullQuality

    End Class

    Public Structure CreatePreviewFilesResult
        Public FilesCreated As Integer
        Public FilesUpToDate As Integer
    End Structure

    ''' <summary>
    ''' Returns how many parts were created and how many were already current. Both counts are
    ''' returned even after a stop, a disk-full abort or an unexpected error.
    ''' </summary>
    Function CreatePreviewFiles(database As MyriadDatabase, params As CreatePreviewFilesParams) As ObjectResult(Of CreatePreviewFilesResult)
        ___BRDebug.EnterMethod()
        With params
            StopRequested = False
            If OverallProgress IsNot Nothing Then _
                OverallProgress.Caption = "Reading available items..."
            Dim count As Integer
            Dim upToDateCount As Integer
            Try
                Dim previewCreator As New PreviewAudioFileCreator
                Dim sourceMediaFile As String
                Dim sourceMediaFileLastWriteTimeUtc As DateTime
                Dim introFile As String = ""
                AddHandler previewCreator.ProgressChanged, AddressOf FileProgressChanged
                Dim mediaId As Integer = params.StartId
                ' Every item yields three preview parts, so ids 1 to 10 give 30 units of work.
                Dim totalItems As Integer = (params.EndId - params.StartId + 1) * 3
                While mediaId <= params.EndId
                    ' Reads ids in batches of at most 500. For StartId 1 and EndId 1200 the
                    ' batches are 1-500, 501-1000 and 1001-1200. If EndId is below StartId,
                    ' nothing is read.
                    Dim ids As List(Of Integer) = Enumerable.Range(mediaId, Math.Min(500, params.EndId - mediaId + 1)).ToList
                    If StopRequested Then Exit While

                    Dim mediaItems = database.Media.ReadItemsRange(ids(0), ids(ids.Count - 1), 0, False, MediaItem.AdditionalInfoEnum.None, .SilentMode)
                    If mediaItems Is Nothing OrElse mediaItems.Count = 0 Then
                        mediaId += ids.Count
                        If OverallProgress IsNot Nothing Then
                            OverallProgress.Progress = 100.0 * (mediaId / totalItems)
                        End If
                    Else
                        Dim w As Integer = 0
                        For Each mi In mediaItems
                            If StopRequested Then Exit For
                            If OverallProgress IsNot Nothing Then
                                OverallProgress.Caption = $"Checking Media ID {mi.MediaId}..."
                            End If
                            Dim previewWasModified As Boolean = False
                            ' Reset per item so a whole-file intro is never copied into another
                            ' item's previews.
                            introFile = ""
                            ' Only items whose ContentExists equals 10 are processed. Any other
                            ' item is logged, skipped and counted nowhere.
                            If mi Is Nothing OrElse mi.ContentExists <> 10 Then
                                ___BRDebug.Append($"Cannot create preview for Media Id {mi.MediaId} as source media file not found.")
                            Else
                                Dim previewFolder As String = database.FileLocations.GetMediaItemPreviewPath(mi.MediaId)
                                sourceMediaFile = mi.MediaLocation
                                ' The source's write time is the staleness reference.
                                ' CreatePreview stamps each preview with it, so an unchanged
                                ' source keeps its previews current.
                                sourceMediaFileLastWriteTimeUtc = New FileInfo(sourceMediaFile).LastWriteTimeUtc

                                Dim previewMediaFolderAndId As String = Path.Combine(previewFolder, MyriadMedia.GetMediaItemFileTitle(mi.MediaId))
                                ' Order matters. Intro is encoded first so that, when it covers
                                ' the whole file, Body and Extro can copy it instead of encoding
                                ' again.
                                Dim previewFilenames As List(Of Tuple(Of MediaFilePartFlags, String)) = New List(Of Tuple(Of MediaFilePartFlags, String)) From {
                                New Tuple(Of MediaFilePartFlags, String)(MediaFilePartFlags.Intro, previewMediaFolderAndId & "-start-lo.opus"),
                                New Tuple(Of MediaFilePartFlags, String)(MediaFilePartFlags.Body, previewMediaFolderAndId & "-lo.opus"),
                                New Tuple(Of MediaFilePartFlags, String)(MediaFilePartFlags.Extro, previewMediaFolderAndId & "-end-lo.opus")}
                                For Each preview In previewFilenames
                                    ' Exit While ends the whole run, not only this item.
                                    If StopRequested Then Exit While
                                    If CurrentProgress IsNot Nothing Then
                                        CurrentProgress.Progress = 0
                                    End If
                                    Try
                                        If CheckFileExists(preview.Item2) Then
                                            ' A preview whose write time is the same as or later
                                            ' than the source's is current. An older one is
                                            ' deleted and rebuilt, so the target is always absent
                                            ' before the copy or encode below.
                                            If New FileInfo(preview.Item2).LastWriteTimeUtc >= sourceMediaFileLastWriteTimeUtc Then
                                                CurrentProgress.Progress = 100
                                                upToDateCount += 1
                                                Continue For
                                            Else
                                                DFSDelete(preview.Item2)
                                            End If
                                        End If
                                        If CurrentProgress IsNot Nothing Then
                                            CurrentProgress.Caption = "Creating Preview file " & IO.Path.GetFileName(preview.Item2) & "..."
                                        End If
                                        ' A start of 0 means the beginning of the file, and an end
                                        ' of -1 second means its end. Body keeps both, so it
                                        ' always spans the whole file.
                                        Dim sourceIntroOffset As TimeSpan = TimeSpan.FromSeconds(0)
                                        Dim sourceExtroOffset As TimeSpan = TimeSpan.FromSeconds(-1)

                                        Select Case preview.Item1
                                            Case MediaFilePartFlags.Intro
                                                ' The start part runs to the intro end plus the
                                                ' lead-out. For example, intro end 0:08 plus
                                                ' lead-out 0:02 gives 0:10. If that passes the media
                                                ' length, the whole file is used.
                                                sourceExtroOffset = mi.Intro.End + database.DatabaseSettings.Media.PreviewIntroLeadOut
                                                If sourceExtroOffset > mi.MediaLength.Length Then sourceExtroOffset = TimeSpan.FromSeconds(-1)
                                            Case MediaFilePartFlags.Extro
                                                ' The end part starts at the extro start minus the
                                                ' lead-in. For example, 3:20 minus 0:05 gives 3:15.
                                                ' A result at or before zero becomes -1 second,
                                                ' which means the part spans the whole file.
                                                sourceIntroOffset = mi.Extro.Start - database.DatabaseSettings.Media.PreviewExtroLeadIn
                                                If sourceIntroOffset <= TimeSpan.Zero Then sourceIntroOffset = TimeSpan.FromSeconds(-1)
                                            Case MediaFilePartFlags.Body
                                        End Select

                                        ' The part would cover the whole file, and this item's
                                        ' intro was just encoded as the whole file, so a copy
                                        ' gives the same audio.
                                        If sourceIntroOffset.TotalSeconds <= 0 _
                                            AndAlso sourceExtroOffset.TotalSeconds = -1 _
                                            AndAlso previewWasModified Then

                                            ' File.Copy does not overwrite. The target cannot
                                            ' exist here because stale files were deleted above
                                            ' and current ones were skipped.
                                            File.Copy(introFile, preview.Item2)
                                            CurrentProgress.Progress = 100
                                            count += 1
                                            Continue For
                                        End If
                                        Dim params1 As New PreviewAudioFileCreator.CreatePreviewFileParams With {
                                                .BitRate = database.DatabaseSettings.Media.GetAudioFormat(params.TransferFormat).BitRate,
                                                .FilePart = preview.Item1,
                                                .SourceFile = sourceMediaFile,
                                                .DestFile = preview.Item2,
                                                .MediaStart = sourceIntroOffset,
                                                .MediaEnd = sourceExtroOffset
                                                }
                                        previewCreator.CreatePreview(params1)
                                        ' Record the intro only when it was encoded as the whole
                                        ' file and actually written.
                                        If preview.Item1 = MediaFilePartFlags.Intro _
                                                AndAlso sourceIntroOffset.TotalSeconds <= 0 _
                                                AndAlso sourceExtroOffset.TotalSeconds = -1 _
                                                AndAlso CheckFileExists(preview.Item2) Then
                                            introFile = preview.Item2
                                            previewWasModified = True
                                        End If
                                        count += 1
                                    Catch diskFullEx As Exception When diskFullEx.HResult = &H80070070 Or diskFullEx.HResult = &H80070027  ' Disk full
                                        ' In silent mode, a disk-full error is passed over and the
                                        ' next part is tried.
                                        If Not .SilentMode Then
                                            ' Suspends the wait cursor while the dialog is shown.
                                            ' It is restored only when the user chooses to
                                            ' continue.
                                            If .WC IsNot Nothing Then .WC.DisableCursorOverride = True
                                            If MessageBox.Show($"There was a problem creating the Preview for Media Item {mi.MediaId}:" & Environment.NewLine & Environment.NewLine &
                                                        $"""{New Win32Exception(diskFullEx.HResult).Message}""" & Environment.NewLine & Environment.NewLine _
                                                        & "Do you want to continue ?", GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then
                                                Exit While
                                            Else
                                                If .WC IsNot Nothing Then .WC.DisableCursorOverride = False
                                            End If
                                        End If
                                    Catch ex As Exception
                                        ' Any other error for this part is logged and the run
                                        ' moves on. The part is not counted.
                                        ___BRDebug.Append(DebugMode.ErrorReports, $"Could not delete destination preview file for re-creation: {ex.Message}")
                                    Finally
                                        ' Also runs on Continue For and Exit While, so every
                                        ' attempted part advances w.
                                        w += 1
                                        If OverallProgress IsNot Nothing Then OverallProgress.Progress = 100.0 * (w / totalItems)
                                    End Try
                                Next



                            End If
                        Next
                        mediaId += ids.Count
                    End If
                End While
            Catch ex As Exception
                ' Errors outside a single part end the run. They are reported, and the partial
                ' counts are still returned.
                ___BRDebug.AppendException(ex)
                ___BRDebug.ReportError("creating Previews", ex, False)
            Finally
                ' Runs on completion, stop or failure alike, so overall progress always finishes
                ' at 100.
                If CurrentProgress IsNot Nothing Then CurrentProgress.Caption = ""
                If OverallProgress IsNot Nothing Then
                    OverallProgress.Caption = ""
                    OverallProgress.Progress = 100
                End If
            End Try
            Return New ObjectResult(Of CreatePreviewFilesResult)(New CreatePreviewFilesResult With {.FilesCreated = count,
                                                                                .FilesUpToDate = upToDateCount})
        End With
    End Function

    Private Sub FileProgressChanged(sender As Object, e As ProgressChangedEventArgs)
        If CurrentProgress IsNot Nothing Then
            CurrentProgress.Progress = e.ProgressPercentage
        End If
    End Sub

End Class

End Namespace
