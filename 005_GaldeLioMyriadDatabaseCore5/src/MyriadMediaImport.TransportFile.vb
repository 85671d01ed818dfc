' Unpacks a zip-format transport file into a fresh working folder under a media item's audio path,
' then hands the chosen audio file, or a header-only .xml/.lst file, to ImportMediaFileAsync for
' the normal import. The steps run in this order: check the database and media ID, refuse an item
' already in use, let PreviewActionEvent listeners cancel, pick the primary file, reserve the
' item, extract, import, then tidy up. The database reservation is released on the failure paths
' after it is made, and every exit is paired with ExitMethod2 after the EnterMethod2 call.
' ActionEvent reuses the preview event arguments when the import succeeds.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.IO.Compression
Imports System.Windows
Imports GaldeLio.Common5
Imports GaldeLio.Multimedia5
Imports GaldeLio.Directory5
Imports GaldeLio.Directory5.EventItem
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadCore5.DataLocations
Imports GaldeLio.MyriadMediaEngineCore5

Imports Xceed.Wpf.Toolkit

Partial Public Class MyriadMedia
    Implements IMedia, INotifyPropertyChanged

    ''' <summary>
    ''' Unpacks a Transport file into the correct place ready for normal import to occur
    ''' </summary>
    Public Async Function ImportTransportFileAsync(
        mediaId As Integer,
        transportFileName As String,
        params As ImportTransportFileParams,
        Optional silentMode As Boolean = False) _
        As Task(Of ImportMediaFileResult)
        ' Each return path below calls ExitMethod2 before leaving, so the enter/exit trace stays
        ' balanced.
        EnterMethod2(DebugMode.Normal, $"mediaId: {mediaId.ToInvariantString},importFilename: {transportFileName}")

        If _MyriadDatabase Is Nothing Then
            ExitMethod2(DebugMode.Normal, "No MyriadDatabase object")
            Return New ImportMediaFileResult(False, "No Myriad Database Object")
        End If

        If _MyriadDatabase.DatabaseSettings Is Nothing Then
            ExitMethod2(DebugMode.Normal, "No database settings object")
            Return New ImportMediaFileResult(False, "No Myriad Database Settings")
        End If

        ' A missing params object is replaced with defaults, so later reads of WriteHistory, Flags
        ' and the progress items need no null checks.
        If params Is Nothing Then
            params = New ImportTransportFileParams()
        End If

        ' These arguments are built once and raised twice: as the preview before any work, and
        ' wrapped in MyriadMediaActionEventArgs after a successful import.
        Dim mfParams As New MyriadMediaPreviewActionEventArgs(MyriadMediaEventArgsBase.ActionFlags.ImportTransportFile) With {
                    .MediaId = mediaId, .ParamString = transportFileName}

        If Not IsMediaIdValid(mediaId) Then
            If params.WriteHistory Then
                LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.ImportedTransportFile, mediaId, transportFileName, "Invalid Media ID", DirectoryEventStatusEnum.None)
            End If
            ExitMethod2(DebugMode.Normal, "invalid mediaId")
            Return New ImportMediaFileResult(False, $"Invalid Media ID ({mediaId})")
        End If

        ' The status read here decides two things: whether the item counts as in use, and later
        ' whether a new reservation must be made (Nothing) or an existing record is treated as
        ' already reserved.
        Dim itemStatus = Await ReadItemStatusAsync(mediaId, silentMode)
        ' The item is treated as in use only when a status exists, its flag is Normal and its
        ' total length is zero or more; any other existing status falls through and is imported
        ' over.
        If itemStatus IsNot Nothing AndAlso itemStatus.ItemStatus = MediaItem.ItemStatusFlags.Normal AndAlso itemStatus.TotalLength >= TimeSpan.Zero Then
            If params.WriteHistory Then
                LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.ImportedTransportFile, mediaId, transportFileName, "Media item is already in use", DirectoryEventStatusEnum.None)
            End If

            If Not silentMode Then
                HelperWpf.TopMostMessageBox.Show($"The file '{transportFileName}' cannot be imported into Media ID {mediaId.ToInvariantString} because that item is already in use", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            End If
            ExitMethod2(DebugMode.Normal, "media item is already in use")
            Return New ImportMediaFileResult(False, $"Media ID is already in use ({mediaId})")
        End If

        ' When PreventCallbacks is set, no listener can cancel here, and no ActionEvent is raised
        ' at the end.
        If Not params.Flags.HasFlag(ImportTransportFileParams.ImportFlags.PreventCallbacks) Then
            RaiseEvent PreviewActionEvent(Me, mfParams)
            If mfParams.Cancel Then
                If params.WriteHistory Then
                    LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.ImportedTransportFile, mediaId, transportFileName, "Cancelled", DirectoryEventStatusEnum.None)
                End If
                ExitMethod2(DebugMode.Normal, "Cancelled")
                ' A cancel by a listener returns Success True with "Cancelled", so callers must
                ' check the reason text to tell it apart from a real import.
                Return New ImportMediaFileResult(True, "Cancelled")
            End If
        End If

        ' The unpack progress item is prepared only when an overall Progress is supplied and no
        ' unpack item exists yet, so a caller-provided item is left as it is.
        If params.Progress IsNot Nothing And params.CheckUnpackTransportFileProgress Is Nothing Then
            params.PrepareProgress(_MyriadDatabase, transportFileName)
        End If

        Try
            ' Does a path exist for the media ID, if not create it
            Dim audioPath As String = GetMediaItemBasePath(mediaId, LocationTypeEnum.AudioPath)
            ' The GUID gives a new folder name on each call, and the trailing backslash matters
            ' twice: the path check during extraction compares against it, and the primary file's
            ' full path is later built by plain string concatenation.
            Dim workingFolder As String = Path.Combine(audioPath, Guid.NewGuid.ToString()) & "\"

            ' Unpack the transport file to the working folder
            Dim primaryImportFile As String = ""
            ' Tentative, set this to true if there's a reservation made (so we know to release it on failure)
            Dim isItemReserved As Boolean = False

            ' The archive stays open only for file selection and extraction; returns inside this
            ' block dispose it, and an error opening a non-zip file falls to the outer Catch.
            Using zipArchive As Compression.ZipArchive = IO.Compression.ZipFile.Open(transportFileName, IO.Compression.ZipArchiveMode.Read)
                ' Find media files in the unpacking folder
                Dim foundFiles As IEnumerable(Of Compression.ZipArchiveEntry) =
                    From f In zipArchive.Entries
                    Where AudioFormat.GetAudioFormatTypeFromFileExtension(f.FullName) <> AudioFormat.FormatTypeEnum.None Or _
                        Path.GetExtension(f.FullName).Equals(".xml", StringComparison.InvariantCultureIgnoreCase) Or _
                        Path.GetExtension(f.FullName).Equals(".lst", StringComparison.InvariantCultureIgnoreCase)
                    Select f

                ' An archive with none of those entries is rejected before any reservation or
                ' folder exists, so nothing needs undoing here.
                If foundFiles.Count = 0 Then
                    If params.WriteHistory Then
                        LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.ImportedTransportFile, mediaId, transportFileName, "no media or information files in transport file", DirectoryEventStatusEnum.None)
                    End If
                    If params.CheckUnpackTransportFileProgress IsNot Nothing Then
                        params.CheckUnpackTransportFileProgress.Success = ProgressItem.SuccessEnum.Failed
                    End If
                    If Not silentMode Then
                        HelperWpf.TopMostMessageBox.Show($"This is not a valid Transport File", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    End If
                    ExitMethod2(DebugMode.Normal, "not a valid transport file")
                    Return New ImportMediaFileResult(False, $"'{transportFileName}' is not a valid Transport file")
                End If

                ' Only entries that are both an audio media type and a known audio format are
                ' candidates for the primary import file; each is paired with its format type.
                Dim formats = (From f In foundFiles
                               Where MultimediaApi.GetMediaTypeFromFileExtension(f.FullName) = MultimediaApi.MediaTypeEnum.AudioFormat And AudioFormat.GetAudioFormatTypeFromFileExtension(f.FullName) <> AudioFormat.FormatTypeEnum.None
                               Select New Tuple(Of String, AudioFormat.FormatTypeEnum)(f.FullName, AudioFormat.GetAudioFormatTypeFromFileExtension(f.FullName))).ToArray

                ' Zero candidates leaves primaryImportFile empty, which later means a header-only
                ' import; one candidate is used directly; several need a choice.
                Select Case formats.Count
                    Case 0
                        ' Do nothing

                    Case 1
                        ' Primary Import File found
                        primaryImportFile = formats.First.Item1

                    Case Else
                        ' If there's more than 1 primary import file, and user prompt is not prohibited, ask the person which one we should use - otherwise use the primary format
                        If Not silentMode Then
                            ' Each candidate is offered in archive order: Yes picks it and stops,
                            ' No moves to the next, Cancel stops without choosing.
                            For Each format As Tuple(Of String, AudioFormat.FormatTypeEnum) In formats
                                Dim answer = HelperWpf.TopMostMessageBox.Show($"Do you want to import '{format.Item1}'", GetApplicationTitle, MessageBoxButton.YesNoCancel, MessageBoxImage.Question)
                                If answer = MessageBoxResult.Cancel Then
                                    Exit For
                                ElseIf answer = MessageBoxResult.Yes Then
                                    primaryImportFile = format.Item1
                                    Exit For
                                End If
                            Next

                            ' Declining every candidate, or cancelling, fails the import; no
                            ' reservation has been made yet, so only history and progress are
                            ' updated.
                            If primaryImportFile = "" Then
                                If params.WriteHistory Then
                                    LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.ImportedTransportFile, mediaId, transportFileName, "user didn't choose a file to import", DirectoryEventStatusEnum.None)
                                End If
                                If params.CheckUnpackTransportFileProgress IsNot Nothing Then
                                    params.CheckUnpackTransportFileProgress.Success = ProgressItem.SuccessEnum.Failed
                                End If
                                ExitMethod2(DebugMode.Normal, "couldn't find a file to import in the transport file")
                                Return New ImportMediaFileResult(False, $"Couldn't find a file to import in the transport file '{transportFileName}'")
                            End If
                        Else
                            ' Silent mode is in effect

                            'Get the preferred format to use when multiple File Import formats are found - use the Primary Format (should be .M4A)
                            primaryImportFile = (From f In formats
                                                 Where f.Item2 = AudioFormat.FormatTypeEnum.MfCompatible
                                                 Select f.Item1).FirstOrDefault

                            If String.IsNullOrWhiteSpace(primaryImportFile) Then
                                'Desired format hasn't been found, so default to whatever has been found
                                primaryImportFile = formats.First.Item1
                            End If
                        End If
                End Select

                ' Reservation happens only after the file choice, so the user prompts above never
                ' leave a reserved item behind.
                If itemStatus Is Nothing Then
                    ' Reserve the item in the database
                    isItemReserved = Await ReserveItemAsync(mediaId, MediaItem.ItemStatusFlags.ReservedForImport, "Importing", "", $"Importing '{Path.GetFileName(transportFileName)}'", "On " & My.Computer.Name, My.Computer.Name, silentMode)
                Else
                    ' An existing status that was not in use is flagged as reserved, so the
                    ' failure paths below release it just like a fresh reservation.
                    isItemReserved = True
                End If

                If params.CheckUnpackTransportFileProgress IsNot Nothing Then
                    ' The unpack progress is split: 25 marks selection and reservation done, and
                    ' extraction fills the remaining 75.
                    params.CheckUnpackTransportFileProgress.Progress = 25
                End If

                ' Wipe out the working folder and start again
                If Directory.Exists(workingFolder) Then
                    Try
                        My.Computer.FileSystem.DeleteDirectory(workingFolder, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    Catch ex As Exception
                        If isItemReserved Then
                            ReleaseReservedItemAsync(mediaId, silentMode)
                            isItemReserved = False
                        End If

                        If params.WriteHistory Then
                            LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.ImportedTransportFile, mediaId, transportFileName, $"Couldn't empty working folder '{workingFolder}'", DirectoryEventStatusEnum.None)
                        End If
                        ' ReportErrorTopMost returns the message text, which becomes the failure
                        ' reason of the result.
                        Dim emptyWorkingFolderEx = ReportErrorTopMost($"emptying the working folder ('{workingFolder}') to unpack the transport file '{transportFileName}' into", ex, silentMode)
                        Try
                            ' Directory.Delete without recursion removes the folder only if it is
                            ' empty; any error is ignored because the failure is already reported.
                            Directory.Delete(workingFolder)
                        Catch endEx As Exception
                            'Do nothing
                        End Try

                        ExitMethod2(DebugMode.Normal, "failed to empty working folder")
                        Return New ImportMediaFileResult(False, emptyWorkingFolderEx)
                    End Try

                End If

                ' Create the working folder
                If Not SharedMethods.CreateDirectory(workingFolder, silentMode) Then
                    If isItemReserved Then
                        Await ReleaseReservedItemAsync(mediaId, silentMode)
                        isItemReserved = False
                    End If
                    If params.WriteHistory Then
                        LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.ImportedTransportFile, mediaId, transportFileName, $"couldn't create working folder '{workingFolder}'", DirectoryEventStatusEnum.None)
                    End If
                    ExitMethod2(DebugMode.Normal, "failed to create working folder")
                    Return New ImportMediaFileResult(False, $"Couldn't create the working folder '{workingFolder}'")
                End If

                ' Remove the media extension from the primary import filename (.ZIP will add this back on)
                ' Get the files in the TransportFile
                Try
                    Dim primaryFileNameWithoutExtension As String = Path.GetFileNameWithoutExtension(primaryImportFile)
                    Dim foundFilesToUnzip As ReadOnlyCollection(Of Compression.ZipArchiveEntry)
                    ' An empty primary name means a header-only import, so every entry in the
                    ' archive is extracted.
                    If primaryFileNameWithoutExtension = "" Then
                        foundFilesToUnzip = zipArchive.Entries
                    Else
                        ' Entries are matched on the name without folder or extension, so song.m4a
                        ' also brings along song.xml or song.lst, including those stored in
                        ' subfolders of the archive.
                        foundFilesToUnzip = New ReadOnlyCollection(Of Compression.ZipArchiveEntry)(zipArchive.Entries.Where(Function(f) Path.GetFileNameWithoutExtension(f.FullName) = primaryFileNameWithoutExtension).ToList)
                    End If

                    Dim fullWorkingFolder As String = Path.GetFullPath(workingFolder)
                    For index As Integer = 0 To foundFilesToUnzip.Count - 1
                        Dim fileToUnzip As Compression.ZipArchiveEntry = foundFilesToUnzip(index)
                        ' Entry names may hold relative parts such as "..\"; resolving the full
                        ' path first lets the check below reject entries that would land outside
                        ' the working folder.
                        Dim outputFile As String = Path.GetFullPath(Path.Combine(workingFolder, fileToUnzip.FullName))
                        ' Comparing against the full working folder with its trailing separator
                        ' also rejects a sibling folder whose name merely begins with the same
                        ' GUID.
                        If Not outputFile.StartsWith(fullWorkingFolder, StringComparison.OrdinalIgnoreCase) Then
                            Throw New IOException($"The entry '{fileToUnzip.FullName}' lies outside the working folder")
                        End If
                        fileToUnzip.ExtractToFile(outputFile)
                        ' Extracted files are marked temporary because they are only staging
                        ' copies for the import step.
                        GeneralEx.SetTemporaryFileAttribute(outputFile)
                        If params.CheckUnpackTransportFileProgress IsNot Nothing Then
                            ' VB "/" divides as floating point; with 2 entries the progress goes
                            ' 25 + 1/2 * 75 = 62.5, then 25 + 2/2 * 75 = 100.
                            params.CheckUnpackTransportFileProgress.Progress = 25 + (index + 1) / foundFilesToUnzip.Count * 75
                        End If
                    Next
                    If params.CheckUnpackTransportFileProgress IsNot Nothing Then
                        params.CheckUnpackTransportFileProgress.Success = ProgressItem.SuccessEnum.Success
                    End If
                Catch ex As Exception
                    ' Any extraction failure, including the outside-folder check above, releases
                    ' the reservation, logs it and tries to remove the working folder.
                    If isItemReserved Then
                        ReleaseReservedItemAsync(mediaId, silentMode)
                        isItemReserved = False
                    End If
                    If params.WriteHistory Then
                        LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.ImportedTransportFile, mediaId, transportFileName, $"couldn't unpack into working folder '{workingFolder}'", DirectoryEventStatusEnum.None)
                    End If
                    Dim unpackEx As String = ReportErrorTopMost($"unpacking the Transport File '{transportFileName}' into the folder '{workingFolder}'", ex, silentMode)
                    Try
                        Directory.Delete(workingFolder)
                    Catch endEx As Exception
                        'Do nothing
                    End Try
                    ExitMethod2(DebugMode.Normal, "failed to unpack transport file")
                    Return New ImportMediaFileResult(False, unpackEx)
                End Try
            End Using

            ' New list of files after unpacking the TF
            Dim workingFiles() = (From f In Directory.EnumerateFiles(workingFolder, "*.*", SearchOption.AllDirectories)
                                  Select f).ToArray

            ' Now can do the normal import
            Dim importParams As New ImportMediaFileParams

            ' For a string, "> """ is true for any non-empty value; the chosen entry name is
            ' relative to the archive, so it is joined to the working folder to give a full path.
            If primaryImportFile > "" Then
                ' Tell the import function the full path of the file to import
                primaryImportFile = workingFolder & primaryImportFile
            Else
                ' Read header info only
                primaryImportFile = (From f In workingFiles
                                     Where Path.GetExtension(f).Equals(".xml", StringComparison.InvariantCultureIgnoreCase) Or _
                            Path.GetExtension(f).Equals(".lst", StringComparison.InvariantCultureIgnoreCase)
                                     Select f).FirstOrDefault
                importParams.IsHeaderOnlyImport = True
            End If

            With importParams
                .Progress = params.Progress
                .ScanFileProgress = params.ScanFileProgress
                .ImportFileProgress = params.ImportFileProgress
                .PostImportActionsProgress = params.PostImportActionsProgress
                .CreatePeakFileProgress = params.CreatePeakFileProgress
                ' The transport file name supplies a fallback title, for example
                ' "C:\In\Jingle.zip" gives "Jingle".
                .FallbackTitle = Path.GetFileNameWithoutExtension(transportFileName)
                .PreserveLastModifiedDate = params.PreserveLastModifiedDate
                ' DeleteOriginal here lets the import remove the unpacked copy in the working
                ' folder; the transport file's own DeleteOriginal flag is not forwarded and is
                ' handled after the import instead.
                .Flags = .Flags Or ImportMediaFileParams.ImportFlags.DeleteOriginal
                .Flags = .Flags Or ImportMediaFileParams.ImportFlags.ReadInformation
                ' The remaining transport flags are mapped one by one to their import equivalents;
                ' only these four are passed on.
                If params.Flags.HasFlag(ImportTransportFileParams.ImportFlags.PromptToConvert) Then
                    .Flags = .Flags Or ImportMediaFileParams.ImportFlags.PromptToConvert
                End If
                If params.Flags.HasFlag(ImportTransportFileParams.ImportFlags.PreventCallbacks) Then
                    .Flags = .Flags Or ImportMediaFileParams.ImportFlags.PreventCallbacks
                End If
                If params.Flags.HasFlag(ImportTransportFileParams.ImportFlags.SetFileAttrTemporary) Then
                    .Flags = .Flags Or ImportMediaFileParams.ImportFlags.SetFileAttrTemporary
                End If
                If params.Flags.HasFlag(ImportTransportFileParams.ImportFlags.AutoTop) Then
                    .Flags = .Flags Or ImportMediaFileParams.ImportFlags.AutoTop
                End If
                .Settings = params.Settings
            End With

            ' Import into the normal media item folder
            Dim Result = Await ImportMediaFileAsync(mediaId, primaryImportFile, importParams, silentMode)

            ' This flag tracks only the tidy-up steps and feeds TidyingUpProgress; it never
            ' changes the result returned to the caller.
            Dim importSucceeded As Boolean = True

            ' Delete the original TF if successful
            If Result.Success Then
                ' The transport file is deleted only after a successful import, and a failed
                ' delete marks tidy-up as failed without failing the import.
                If params.Flags.HasFlag(ImportTransportFileParams.ImportFlags.DeleteOriginal) Then
                    Try
                        FileIO.FileSystem.DeleteFile(transportFileName)
                        If params.TidyingUpProgress IsNot Nothing Then
                            params.TidyingUpProgress.Progress = 50
                        End If
                    Catch ex As Exception
                        importSucceeded = False
                    End Try
                End If
            Else
                If params.WriteHistory Then
                    LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.ImportedTransportFile, mediaId, transportFileName, $"Failed to import the media item to the database '{Result.FailureReason}'", DirectoryEventStatusEnum.None)
                End If
            End If

            ' Delete the working folder to save disk space
            Try
                ' The working folder is removed whether or not the import succeeded, since its
                ' files were only staging copies.
                FileIO.FileSystem.DeleteDirectory(workingFolder, FileIO.DeleteDirectoryOption.DeleteAllContents)
            Catch ex As Exception
                importSucceeded = False
            End Try

            ' TidyingUpProgress ends at 100 in every case, with Success or Failed depending on the
            ' two delete attempts above.
            If params.TidyingUpProgress IsNot Nothing Then
                params.TidyingUpProgress.Progress = 100
                If importSucceeded Then
                    params.TidyingUpProgress.Success = ProgressItem.SuccessEnum.Success
                Else
                    params.TidyingUpProgress.Success = ProgressItem.SuccessEnum.Failed
                End If
            End If

            ' Success is recorded in history and announced through ActionEvent; a failure instead
            ' releases the reservation so the media ID can be used again.
            If Result.Success Then
                If params.WriteHistory Then
                    LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.ImportedTransportFile, mediaId, transportFileName, "", DirectoryEventStatusEnum.Success)
                End If
                If Not params.Flags.HasFlag(ImportTransportFileParams.ImportFlags.PreventCallbacks) Then
                    RaiseEvent ActionEvent(Me, New MyriadMediaActionEventArgs(mfParams))
                End If
            Else
                If isItemReserved Then
                    Await ReleaseReservedItemAsync(mediaId, silentMode)
                    isItemReserved = False
                End If
            End If

            ExitMethod2(DebugMode.Normal, $"Result: {Result.ToString}")
            Return Result

        Catch ex As Exception
            ' Errors not caught by the inner handlers, such as a file that cannot be opened as a
            ' zip archive, end up here, and the reported message becomes the failure reason.
            Dim Ex2 = ReportErrorTopMost($"opening the transport file '{transportFileName}'", ex, silentMode)
            ExitMethod2(DebugMode.Normal, "Failed opening transport file")
            Return New ImportMediaFileResult(False, Ex2)

        End Try

    End Function

End Class
