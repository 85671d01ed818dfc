' Places an audio file at the storage location for a media id and updates the media item's timings
' to match. It either copies or moves the file unchanged, or runs it through CopyAudioFile to
' change format, auto-top, normalise or trim it. The choice depends on parameter overrides, the
' media range's normalise settings, the database's default format and the item's own timings.
' After a conversion, intro, loop, hook and extro markers are shifted by any audio cut from the
' start. Every path then clears a read-only flag and may force or auto-scan an extro. Each early
' failure return releases a reserved item and yields a failed ImportMediaFileResult.
Imports System.IO
Imports System.Text
Imports System.Windows
Imports GaldeLio.Common5
Imports GaldeLio.Directory5
Imports GaldeLio.Directory5.EventItem
Imports GaldeLio.Multimedia5
Imports GaldeLio.MyriadMediaEngineCore5

Partial Public Class MyriadMedia
    Implements IMedia

#Region "Methods"

    ''' <summary>
    ''' newMediaItem is edited in place and returned on success. isReserved tells the failure paths
    ''' to release the item's reservation. mediaRange supplies normalise settings when no override
    ''' is given and is read from the database if Nothing. mediaIsEntireFile stretches the media end
    ''' to the new file length after a conversion. resetExtroToLength collapses the extro onto that
    ''' end.
    ''' </summary>
    Public Async Function ImportMediaFileIntoMediaLocationAsync(mediaId As Integer, newMediaItem As MediaItem, importFileName As String, params As ImportMediaFileParams, isReserved As Boolean, mediaRange As MediaRange, mediaIsEntireFile As Boolean, resetExtroToLength As Boolean, silentMode As Boolean) As Task(Of ImportMediaFileResult)

        'Import other file into the 'AudioFile' path for the media, given by newMediaItem


        Dim preConvertNormalisePercent As Single

        'Here we can find out what is going on!
        EnterMethod2(DebugMode.Normal, "")

        ' Progress items are prepared only when an overall progress exists and the scan item has
        ' not been created yet, so params that are already prepared are left alone.
        If params.Progress IsNot Nothing And params.ScanFileProgress Is Nothing Then
            params.PrepareProgress(_MyriadDatabase, importFileName)
        End If

        ' Starts True and is cleared when a forced media length or the item's own in and out
        ' points define the timing. This stops auto-top from moving start points the caller has
        ' already set.
        Dim autoTop As Boolean

        'Default to the format the jingle wall is using
        Dim newFormat = _MyriadDatabase.DatabaseSettings.Media.NewAudioFormat

        'Default to just doing the safe "copy" of the file
        Dim doConvert = False
        ' Set either by explicit trim times or later by auto-top discarding leading audio; either
        ' way it triggers the marker shift after conversion.
        Dim doTrim As Boolean = False

        autoTop = True

        Dim normaliseMode = NormaliseModeEnum.Disabled

        ' An explicit override wins. Otherwise the media range's normalise mode and level apply,
        ' and when no range is found normalisation stays disabled with a level of 0.
        Select Case params.NormaliseModeOverride
            Case ImportMediaFileParams.NormaliseModeOverrideEnum.Peak
                normaliseMode = NormaliseModeEnum.Peak
                preConvertNormalisePercent = params.NormaliseOverridePercent
            Case ImportMediaFileParams.NormaliseModeOverrideEnum.Rms
                normaliseMode = NormaliseModeEnum.RMS
                preConvertNormalisePercent = params.NormaliseOverridePercent
            Case ImportMediaFileParams.NormaliseModeOverrideEnum.Disabled
                'Do Nothing...
            Case Else
                If mediaRange Is Nothing Then
                    mediaRange = _MyriadDatabase.Media.ReadMediaRangeForId(mediaId)
                End If
                If mediaRange IsNot Nothing Then
                    normaliseMode = mediaRange.Settings.NormaliseMode
                    preConvertNormalisePercent = mediaRange.Settings.NormaliseLevel
                End If
        End Select

        ' A value of -1 second means no trim; these values reach the copy only when doTrim is set.
        Dim trimStart = TimeSpan.FromSeconds(-1)
        Dim trimEnd = TimeSpan.FromSeconds(-1)

        With newMediaItem
            ' Each condition can only turn conversion on; none of them turns it off.
            If MultimediaApi.DoesAudioFileNeedMfConversion(importFileName) Then doConvert = True
            ' This is tested while autoTop is still True, so the AutoTop flag forces a conversion
            ' even when the timing branches below later clear autoTop and the auto-top itself is
            ' skipped.
            If autoTop AndAlso (params.Flags And ImportMediaFileParams.ImportFlags.AutoTop) <> 0 Then doConvert = True
            ' Normalising to a level of 0 is treated as no normalisation and does not force a
            ' conversion.
            If normaliseMode <> NormaliseModeEnum.Disabled AndAlso preConvertNormalisePercent > 0 Then doConvert = True

            ' Formats are compared only when nothing else already forces a conversion, a default
            ' format exists, and the caller has not asked to keep the original format. An item
            ' with no known format is always converted.
            If Not doConvert AndAlso newFormat IsNot Nothing AndAlso (params.Flags And ImportMediaFileParams.ImportFlags.UseOriginalFormat) = 0 Then
                'JC: Check if the bit rates match (otherwise file is possibly VBR, which we don't make at import anymore)
                If .AudioFormat Is Nothing Then
                    doConvert = True
                ElseIf .AudioFormat.Equals(newFormat) Then
                    'OK, formats are identical
                Else
                    'Formats are not identical
                    doConvert = True
                    'OK, we need to see if we ask the user if they want to convert
                    If (params.Flags And ImportMediaFileParams.ImportFlags.PromptToConvert) <> 0 And silentMode = False Then
                        ' The user is asked only when PromptToConvert is set and the call is not
                        ' silent; otherwise a format mismatch converts without asking.
                        Dim sb As New StringBuilder
                        sb.AppendLine(String.Format("'{0}' is currently a '{1}' format file", Path.GetFileName(.MediaLocation), .AudioFormat.ToString))
                        sb.AppendLine()
                        sb.AppendLine(String.Format("Do you want the audio to be converted to the AudioWall's Format ('{0}')?", newFormat.ToString))
                        Select Case HelperWpf.TopMostMessageBox.Show(sb.ToString(), GetApplicationTitle, MessageBoxButton.YesNoCancel, MessageBoxImage.Question)
                            ' Cancelling returns before any file is touched, releasing the
                            ' reservation first.
                            Case MessageBoxResult.Cancel
                                If isReserved Then
                                    Await ReleaseReservedItemAsync(mediaId, silentMode)
                                    isReserved = False
                                End If
                                ExitMethod2(DebugMode.Normal, "user cancelled at format conversion")
                                Return New ImportMediaFileResult(False, "User cancelled format conversion")
                            Case MessageBoxResult.Yes
                                doConvert = True
                            Case Else ' No
                                'The import object is in the desired format, even though
                                'the user did not want us to convert it
                                doConvert = False
                                ' Choosing No makes the item's own format the target, so a
                                ' conversion forced later by trimming keeps the original format.
                                newFormat = .AudioFormat
                        End Select
                    End If
                End If
            End If


            ' A missing trim start means zero and a missing end means the whole length. For
            ' example, start 2 s with no end on a 180 s item cuts 2 s to 180 s.
            If params.TrimStartTime IsNot Nothing Or params.TrimEndTime IsNot Nothing Then
                trimStart = If(params.TrimStartTime, TimeSpan.Zero)
                trimEnd = If(params.TrimEndTime, .TotalLength)

                doConvert = True
                doTrim = True
            ElseIf params.Settings.ForceMediaLength IsNot Nothing Then
                ' A forced length only rewrites the item's markers; it causes no conversion and
                ' turns off auto-top.
                .MediaLength.Start = params.Settings.ForceMediaLength.Start
                .MediaLength.End = params.Settings.ForceMediaLength.End
                .CheckTimings()
                autoTop = False
            ' The item already marks a region smaller than the file: its start is after zero, or
            ' its end is not within the 0.25 tolerance of the total length. Only autoTop is
            ' cleared here, so doTrim stays as it was.
            ElseIf .MediaLength.Start > TimeSpan.Zero Or Not IsTimeNear(.MediaLength.End, .TotalLength, 0.25) Then
                trimStart = .MediaLength.Start
                trimEnd = .MediaLength.End
                autoTop = False
            End If

        End With

        Append($"DoConvert={doConvert},DoTrim={doTrim}", DebugMode.Normal, DebugIndent.None)
        Dim destinationFilename As String
        ' In the no-conversion path, the destination name takes its format type from the import
        ' file's extension.
        If Not doConvert Then
            'We don't need to do any conversions so will just copy the file into place
            If params.ScanFileProgress IsNot Nothing Then
                params.ScanFileProgress.Progress = 100
                params.ScanFileProgress.Success = ProgressItem.SuccessEnum.Success
            End If
            If params.ImportFileProgress IsNot Nothing Then
            End If

            'Copy the original file to the correct location
            destinationFilename = GetItemFilename(mediaId, AudioFormat.GetAudioFormatTypeFromFileExtension(importFileName))
            Try
                ' DeleteOriginal moves the file instead of copying it. Silent mode uses plain File
                ' calls with no UI, while interactive mode shows only error dialogs and throws if
                ' the user cancels.
                If (params.Flags And ImportMediaFileParams.ImportFlags.DeleteOriginal) <> 0 Then
                    If silentMode Then
                        File.Move(importFileName, destinationFilename)
                    Else
                        Microsoft.VisualBasic.FileIO.FileSystem.MoveFile(importFileName, destinationFilename, Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.UICancelOption.ThrowException)
                    End If
                Else
                    If silentMode Then
                        File.Copy(importFileName, destinationFilename)
                    Else
                        Microsoft.VisualBasic.FileIO.FileSystem.CopyFile(importFileName, destinationFilename, Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.UICancelOption.ThrowException)
                    End If
                End If
                If params.ImportFileProgress IsNot Nothing Then
                    params.ImportFileProgress.Progress = 100
                    params.ImportFileProgress.Success = ProgressItem.SuccessEnum.Success
                End If
            Catch ex As Exception
                ' Any copy or move exception ends up here and returns the message produced by
                ' ReportErrorTopMost.
                If isReserved Then
                    ReleaseReservedItemAsync(mediaId, silentMode)
                    isReserved = False
                End If
                If params.ImportFileProgress IsNot Nothing Then params.ImportFileProgress.Success = ProgressItem.SuccessEnum.Failure

                If params.WriteHistory Then
                    LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.ImportedMediaFile, mediaId, params.InformationFilename, ex.Message, DirectoryEventStatusEnum.Failure)
                End If
                Dim errorMessage = ReportErrorTopMost($"copying the file '{importFileName}' to '{destinationFilename}'", ex, silentMode)
                ExitMethod2(DebugMode.Normal, "failed during copy/move file into place")
                Return New ImportMediaFileResult(False, errorMessage)
            End Try


            ' MediaLocation changes only after the file has been placed successfully.
            newMediaItem.MediaLocation = destinationFilename
        Else

            'We have to do some sort of conversion
            destinationFilename = GetItemFilename(mediaId, newFormat.FormatType)

            Dim copyFile As New CopyAudioFile
            ' When an information filename is supplied, its name labels the progress description
            ' instead of the import file's name.
            If params.InformationFilename > "" Then
                copyFile.CopyDescription = "Importing '" & Path.GetFileName(params.InformationFilename) & "'"
            Else
                copyFile.CopyDescription = "Importing '" & Path.GetFileName(importFileName) & "'"
            End If

            ' Handlers are attached only for progress items that exist; the same conditions detach
            ' them after a successful conversion.
            If params.ScanFileProgress IsNot Nothing Then
                AddHandler copyFile.ScanAudioStartEvent, AddressOf params.OnScanStartEvent
                AddHandler copyFile.ScanAudioProgressEvent, AddressOf params.OnScanProgressEvent
                AddHandler copyFile.ScanAudioEndEvent, AddressOf params.OnScanEndEvent
            End If
            If params.ImportFileProgress IsNot Nothing Then
                AddHandler copyFile.AddAudioStartEvent, AddressOf params.OnAddAudioStartEvent
                AddHandler copyFile.AddAudioProgressEvent, AddressOf params.OnAddAudioProgressEvent
                AddHandler copyFile.AddAudioEndEvent, AddressOf params.OnAddAudioEndEvent
            End If

            ' Auto-top needs both autoTop still set and the AutoTop flag. The 0.5 threshold is
            ' fixed here.
            If autoTop AndAlso (params.Flags And ImportMediaFileParams.ImportFlags.AutoTop) <> 0 Then
                Append("AutoTop=True", DebugMode.Normal, DebugIndent.None)
                copyFile.AutoTop = True
                copyFile.AutoTopThreshold = 0.5 'Made this bigger so people don't get their heads blown off!
            End If


            ' The level check mirrors the one that forced the conversion, so normalisation is
            ' applied exactly when it caused or joined the conversion.
            If normaliseMode <> NormaliseModeEnum.Disabled AndAlso preConvertNormalisePercent > 0 Then
                copyFile.Normalise = True
                copyFile.NormalisePercentage = preConvertNormalisePercent

                Select Case normaliseMode
                    Case NormaliseModeEnum.Peak
                        copyFile.NormalisationMode = CopyAudioFile.NormaliseModeEnum.Peak
                    Case NormaliseModeEnum.RMS
                        copyFile.NormalisationMode = CopyAudioFile.NormaliseModeEnum.Rms
                End Select
            End If

            ' The destination file is written with the Normal and Temporary attributes.
            Dim copyParams = New CopyAudioFile.CopyAudioFileParams() With {
                .DestinationFormat = newFormat,
                .DestFileAttributes = IO.FileAttributes.Normal Or IO.FileAttributes.Temporary
            }

            ' Trim times are passed only for explicit trims, never for the sentinel -1 values.
            If doTrim Then
                'Trim file as well
                copyParams.StartTime = trimStart
                copyParams.EndTime = trimEnd
            End If

            Append($"Copying audio into {destinationFilename} with T attribute", DebugMode.Maximum, DebugIndent.None)


            Try
                ' A non-success result is handled without an exception: release, history entry,
                ' optional message box, then a failure result carrying the copier's last error.
                If copyFile.CopyAudioFile(importFileName, destinationFilename, copyParams, silentMode) <> CopyAudioFile.CopyResultEnum.Success Then

                    If isReserved Then
                        Await ReleaseReservedItemAsync(mediaId, silentMode)
                        isReserved = False
                    End If

                    If params.WriteHistory Then
                        LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.ImportedMediaFile, mediaId, params.InformationFilename, copyFile.GetLastErrorDescription, DirectoryEventStatusEnum.Failure)
                    End If

                    If silentMode = False Then
                        If params.ImportFileProgress IsNot Nothing Then params.ImportFileProgress.Success = ProgressItem.SuccessEnum.Failure
                        HelperWpf.TopMostMessageBox.Show($"The file '{importFileName}' cannot be imported because '{copyFile.GetLastErrorDescription}'", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    End If
                    ExitMethod2(DebugMode.Normal, "failed during copyAudioFile call")

                    Return New ImportMediaFileResult(False, $"'{importFileName}' could not be imported because '{copyFile.GetLastErrorDescription}'")
                End If
            Catch ex As Exception
                ' This exception path mirrors the non-success path but reports through
                ' ReportError.
                If isReserved Then
                    ReleaseReservedItemAsync(mediaId, silentMode)
                    isReserved = False
                End If
                If params.WriteHistory Then
                    LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.ImportedMediaFile, mediaId, params.InformationFilename, copyFile.GetLastErrorDescription, DirectoryEventStatusEnum.Failure)
                End If
                If silentMode = False Then If params.ImportFileProgress IsNot Nothing Then params.ImportFileProgress.Success = ProgressItem.SuccessEnum.Failure
                Dim errorText = ReportError($"importing '{importFileName}'", ex, silentMode)
                ExitMethod2(DebugMode.Normal, "exception during copyAudioFile call")
                Return New ImportMediaFileResult(False, errorText)
            End Try


            With newMediaItem
                .MediaLocation = destinationFilename
                ' The total length is re-read from the written file because trimming and auto-top
                ' change it.
                .TotalLength = Multimedia5Shared.ReadAudioFileLength(destinationFilename)

                ' Only the end marker moves to the new total length; the start marker is handled
                ' by the shift below.
                If mediaIsEntireFile Then
                    .MediaLength.End = .TotalLength
                    If resetExtroToLength Then .Extro.SetStartAndEnd(.TotalLength, .TotalLength)
                End If

                ' When auto-top cut leading audio and no explicit trim was made, that cut becomes
                ' trimStart so the markers are shifted by it.
                If Not doTrim Then
                    If copyFile.AutoTop Then
                        If copyFile.AutoTopTimeDiscarded > TimeSpan.Zero Then
                            doTrim = True
                            trimStart = copyFile.AutoTopTimeDiscarded
                        End If
                    End If

                End If

                'Account for the autoTrim shift of the entire media
                If doTrim And trimStart > TimeSpan.Zero Then
                    'Push everything back into zero range
                    .MediaLength.Start = TimeSpan.Zero

                    ' Markers at zero count as unset and stay zero; set markers move back by
                    ' trimStart and clamp at zero. For example, with a 1.5 s cut, an intro at 4 s
                    ' becomes 2.5 s and one at 1 s becomes 0.
                    If .Intro.Start > TimeSpan.Zero Then .Intro.Start = Max(.Intro.Start - trimStart, TimeSpan.Zero)
                    If .Intro.Middle > TimeSpan.Zero Then .Intro.Middle = Max(.Intro.Middle - trimStart, TimeSpan.Zero)
                    If .Intro.End > TimeSpan.Zero Then .Intro.End = Max(.Intro.End - trimStart, TimeSpan.Zero)

                    ' A loop's markers are shifted only when its start is set.
                    For Each loop1 In .Loops
                        If loop1.Start > TimeSpan.Zero Then
                            If loop1.Start > TimeSpan.Zero Then loop1.Start = Max(loop1.Start - trimStart, TimeSpan.Zero)
                            If loop1.Middle > TimeSpan.Zero Then loop1.Middle = Max(loop1.Middle - trimStart, TimeSpan.Zero)
                            If loop1.End > TimeSpan.Zero Then loop1.End = Max(loop1.End - trimStart, TimeSpan.Zero)
                        End If
                    Next

                    If .Hook.Start > TimeSpan.Zero Then .Hook.Start = Max(.Hook.Start - trimStart, TimeSpan.Zero)
                    If .Hook.Middle > TimeSpan.Zero Then .Hook.Middle = Max(.Hook.Middle - trimStart, TimeSpan.Zero)
                    If .Hook.End > TimeSpan.Zero Then .Hook.End = Max(.Hook.End - trimStart, TimeSpan.Zero)

                    ' An existing extro is either collapsed onto the media end or shifted back,
                    ' with its end pinned to the media end.
                    If .Extro.Start > TimeSpan.Zero Then
                        If resetExtroToLength Then
                            .Extro.SetStartAndEnd(.MediaLength.End, .MediaLength.End)
                        Else
                            .Extro.Start = Max(.Extro.Start - trimStart, TimeSpan.Zero)
                            .Extro.End = .MediaLength.End
                            resetExtroToLength = False
                        End If
                    End If
                ElseIf mediaIsEntireFile Then
                    ' This is the path with no shift: the end is stretched to the whole file when
                    ' the media covers the entire file.
                    .MediaLength.End = .TotalLength
                    If resetExtroToLength Then .Extro.SetStartAndEnd(.TotalLength, .TotalLength)
                End If


                ' Runs after every marker change so that CheckTimings sees the final values.
                .CheckTimings()
            End With


            ' Detaching the handlers stops this copier from calling the params' progress handlers
            ' any further.
            If params.ScanFileProgress IsNot Nothing Then
                RemoveHandler copyFile.ScanAudioStartEvent, AddressOf params.OnScanStartEvent
                RemoveHandler copyFile.ScanAudioProgressEvent, AddressOf params.OnScanProgressEvent
                RemoveHandler copyFile.ScanAudioEndEvent, AddressOf params.OnScanEndEvent
            End If
            If params.ImportFileProgress IsNot Nothing Then
                RemoveHandler copyFile.AddAudioStartEvent, AddressOf params.OnAddAudioStartEvent
                RemoveHandler copyFile.AddAudioProgressEvent, AddressOf params.OnAddAudioProgressEvent
                RemoveHandler copyFile.AddAudioEndEvent, AddressOf params.OnAddAudioEndEvent
            End If


        End If

        ' The read-only flag is cleared after both the copy and the conversion paths. Failures to
        ' read or change the attributes are ignored and do not fail the import.
        Try
            'Anyway, free it off now!
            Dim mediaFileAttributes = File.GetAttributes(destinationFilename)
            If (mediaFileAttributes And IO.FileAttributes.ReadOnly) <> 0 Then
                Append($"Removing the readonly flag on '{destinationFilename}'", DebugMode.Normal, DebugIndent.None)
                Try
                    File.SetAttributes(destinationFilename, mediaFileAttributes And Not IO.FileAttributes.ReadOnly)
                Catch ex As Exception
                End Try
            End If
        Catch ex As Exception

        End Try
        ' A forced offset is measured from the media end and passed through ToRange with the media
        ' start and end as bounds. For example, an offset of -5 s with an end at 180 s gives an
        ' extro starting at 175 s.
        If params.Settings?.ForceExtroOffsetFromMediaEnd IsNot Nothing Then
            With newMediaItem
                .Extro.SetStartAndEnd(ToRange(.MediaLength.End + params.Settings.ForceExtroOffsetFromMediaEnd.Value, .MediaLength.Start, .MediaLength.End), .MediaLength.End)
                resetExtroToLength = False
            End With
        ElseIf params.Settings?.ForceExtro IsNot Nothing Then
            With newMediaItem
                ' An absolute forced extro start goes through the same ToRange bounds, with its
                ' end again at the media end.
                .Extro.SetStartAndEnd(ToRange(params.Settings.ForceExtro.Value, .MediaLength.Start, .MediaLength.End), .MediaLength.End)
                resetExtroToLength = False
            End With
        Else
            'And check the extro has been set
            If Not params.IsHeaderOnlyImport AndAlso ((params.Flags And ImportMediaFileParams.ImportFlags.ForceAutoExtro) = ImportMediaFileParams.ImportFlags.ForceAutoExtro Or
                        _MyriadDatabase.DatabaseSettings.Media.AlwaysAutoExtroOnImport) Then
                'If a file already appears to have an Extro, lets leave it
                If newMediaItem.Extro.Length < TimeSpan.FromSeconds(0.01) Then
                    ' Reached only for full imports where ForceAutoExtro or the database's
                    ' always-auto-extro setting applies, and only when the existing extro is
                    ' shorter than 10 ms.
                    Dim scanTimeOffsetExtro As TimeSpan
                    Append("Scanning for extro", DebugMode.Normal, DebugIndent.None)

                    Dim copyFile = New CopyAudioFile()
                    If params.PostImportActionsProgress IsNot Nothing Then
                        AddHandler copyFile.ScanAudioStartEvent, AddressOf params.OnExtroScanStartEvent
                        AddHandler copyFile.ScanAudioProgressEvent, AddressOf params.OnExtroScanProgessEvent
                        AddHandler copyFile.ScanAudioEndEvent, AddressOf params.OnExtroScanEndEvent
                    End If
                    copyFile.CopyDescription = "Scanning '" & newMediaItem.ItemTitle & "' for Extro"
                    ' The scan covers the file up to the media end using the database threshold. A
                    ' cancelled or failed scan leaves the extro unchanged and the import still
                    ' succeeds.
                    Dim copyResult = copyFile.AutoFindExtro(newMediaItem.MediaLocation, newMediaItem.MediaLength.End,
                                               _MyriadDatabase.DatabaseSettings.Media.AutoExtroThresholdPercent, scanTimeOffsetExtro)
                    If copyResult = CopyAudioFile.CopyResultEnum.Cancelled Then
                    ElseIf copyResult <> CopyAudioFile.CopyResultEnum.Success Then

                    ElseIf scanTimeOffsetExtro > TimeSpan.Zero Then
                        ' Only the extro start is set from the scan; a zero result keeps the
                        ' existing extro.
                        newMediaItem.Extro.Start = scanTimeOffsetExtro
                    End If
                    ' Post-import progress is marked complete at 100 whatever the scan's outcome.
                    If params.PostImportActionsProgress IsNot Nothing Then
                        RemoveHandler copyFile.ScanAudioStartEvent, AddressOf params.OnExtroScanStartEvent
                        RemoveHandler copyFile.ScanAudioProgressEvent, AddressOf params.OnExtroScanProgessEvent
                        RemoveHandler copyFile.ScanAudioEndEvent, AddressOf params.OnExtroScanEndEvent
                        params.PostImportActionsProgress.Progress = 100
                        params.PostImportActionsProgress.Success = ProgressItem.SuccessEnum.Success
                    End If
                Else
                    ' With no scan needed, the post-import step is reported complete straight
                    ' away.
                    If params?.PostImportActionsProgress IsNot Nothing Then
                        params.PostImportActionsProgress.Progress = 100
                        params.PostImportActionsProgress.Success = ProgressItem.SuccessEnum.Success
                    End If
                End If
            End If

        End If
        ExitMethod2(DebugMode.Normal, "Success")
        ' Success returns the same item instance that was passed in, now carrying the new location
        ' and the adjusted timings.
        Return New ImportMediaFileResult(True, "", newMediaItem)
    End Function
#End Region
End Class
