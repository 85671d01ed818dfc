' Packs one media item into a zip transport file and reports the outcome as a Boolean. It checks
' the database, parameters and media id, then raises a preview event that can cancel the export
' unless callbacks are suppressed. It reads the item, plus its advert lines for adverts, and
' removes any existing destination file. It stages files in a fresh working folder under the
' item's base path. The archive then receives, in order, the exported media file, an XML metadata
' file, related audio files and any caller-supplied extra files, with each stage running only
' while every earlier one succeeded.
Imports System.IO
Imports System.IO.Compression
Imports System.Xml.Linq
Imports GaldeLio.Common5
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadDatabaseCore5.Adverts
Imports GaldeLio.Multimedia5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.Directory5

Partial Public Class MyriadMedia
    Implements IMedia



    ''' <summary>
    ''' Returns True on success and also when a preview handler cancels, in which case no file is
    ''' written. It returns False when the database or its settings are missing, the id is invalid,
    ''' the name is empty, the item can't be read, the old file or working folder can't be handled,
    ''' or opening the archive throws. A stage that fails after the archive opens also gives False,
    ''' but the archive is still closed and left on disk holding the entries added so far.
    ''' </summary>
    Public Async Function ExportTransportFileAsync(mediaId As Integer, transportFileName As String, params As ExportTransportFileParams, Optional silentMode As Boolean = False) As Task(Of Boolean)

        ___BRDebug.EnterMethod(DebugMode.Error, $"mediaId {mediaId.ToInvariantString}, transportFileName:{transportFileName}")

        If _MyriadDatabase Is Nothing Then
            ___BRDebug.ExitMethod("No MyriadDatabase object")
            Return False
        End If

        If _MyriadDatabase.DatabaseSettings Is Nothing Then
            ___BRDebug.ExitMethod("No database settings object")
            Return False
        End If

        ' Defaults replace a missing params object, so later code can read Flags, Progress,
        ' WriteHistory and the other members without null checks.
        If params Is Nothing Then
            params = New ExportTransportFileParams
        End If

        ' These event args are built before validation so that the same object can be wrapped and
        ' passed to ActionEvent at the end, carrying the id and file name the preview handlers
        ' saw.
        Dim previewEventArgs = New MyriadMediaPreviewActionEventArgs(MyriadMediaEventArgsBase.ActionFlags.ExportTransportFile) With {
            .MediaId = mediaId,
            .ParamString = transportFileName
        }
        If Not IsMediaIdValid(mediaId) Then
            If params.WriteHistory Then
                LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.ExportedTransportFile, mediaId, transportFileName, "Invalid Media ID")
            End If
            ___BRDebug.ExitMethod("invalid media id")
            Return False
        End If
        Dim pars = params
        ' PreventCallbacks is tested as a bit in Flags; when it is set, neither the preview event
        ' here nor the final ActionEvent is raised.
        If (pars.Flags And ExportFileParams.ExportFlags.PreventCallbacks) = 0 Then
            RaiseEvent PreviewActionEvent(Me, previewEventArgs)
            ' A cancelled export counts as handled rather than failed, so it returns True after
            ' optionally logging "Cancelled".
            If previewEventArgs.Cancel = True Then
                If pars.WriteHistory Then
                    LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.ExportedTransportFile, mediaId, transportFileName, "Cancelled")
                End If
                ___BRDebug.ExitMethod("Cancelled")
                Return True
            End If
        End If

        ' The empty-name check comes after the preview event, so handlers can be called with an
        ' empty ParamString.
        If transportFileName = "" Then
            ___BRDebug.ExitMethod("no transportFileName specified")
            Return False
        End If

        'read media item
        Dim item = ReadEntireItem(mediaId, silentMode)
        If item Is Nothing Then
            ___BRDebug.ExitMethod("no media Item read from database")
            Return False
        End If

        'get advert lines
        Dim advertlines As List(Of AdvertLine) = Nothing
        ' Only advert items load advert lines; for other types the list stays Nothing and the XML
        ' step adds nothing.
        If item.ItemType = MediaItemTypes.Advert Then


            advertlines = Await _MyriadDatabase.AdvertsStorage.ReadAllAdvertLinesAsync(mediaId, silentMode:=silentMode)
        End If


        'Make sure the destination file does not exist. If it does, delete it
        If File.Exists(transportFileName) Then
            Try
                ' The existing file has to go because ZipFile.Open in Create mode opens with
                ' CreateNew and throws if the file is already there.
                If DbCoreShared.UseDFSCompatibility Then
                    GeneralEx.DFSDelete(transportFileName)
                Else
                    File.Delete(transportFileName)
                End If

            Catch ex As Exception
                If pars.WriteHistory Then
                    LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.ExportedTransportFile, mediaId, transportFileName, "file already exists and couldn't be deleted")
                End If
                ReportErrorTopMost($"deleting the existing file '{transportFileName}'", ex, silentMode)
                ___BRDebug.ExitMethod("couldn't delete existing file")
                Return False
            End Try
        End If

        'the working folder is named with a guid, so it can't collide with existing items on the disk
        Dim workingFolder = Path.Combine(GetMediaItemBasePath(mediaId), Guid.NewGuid.ToString) & "\"
        ' The folder name is a new GUID, so this branch only matters in the unlikely case that
        ' such a folder already exists.
        If Directory.Exists(workingFolder) Then
            Try
                My.Computer.FileSystem.DeleteDirectory(workingFolder, FileIO.DeleteDirectoryOption.DeleteAllContents)
            Catch ex As Exception
                If params.WriteHistory Then
                    LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.ExportedTransportFile, mediaId, transportFileName, $"Couldn't empty working folder '{workingFolder}'")
                End If
                ReportErrorTopMost($"emptying the working folder ('{workingFolder}') to unpack the transport file '{transportFileName}' into", ex, silentMode)
                ' Directory.Delete without recursion succeeds only on an empty folder, and its
                ' failure is ignored. The method returns False either way.
                Try
                    'in case it was empty, or mostly so
                    Directory.Delete(workingFolder)
                Catch ex1 As Exception
                    'no never mind, we tried
                End Try
                ___BRDebug.ExitMethod("failed to empty working folder")
                Return False
            End Try
        End If

        If Not SharedMethods.CreateDirectory(workingFolder, silentMode) Then
            If params.WriteHistory Then
                LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.ExportedTransportFile, mediaId, transportFileName, $"couldn't create working folder '{workingFolder}'")
            End If
            ___BRDebug.ExitMethod(DebugMode.Error, $"failed to create workingfolder {workingFolder}")
            Return False

        End If

        ' This flag gates every stage below, so the first failure skips all remaining stages while
        ' the archive is still closed normally.
        Dim success = True
        If pars.Progress IsNot Nothing Then
            pars.Progress.AddAction($"Opening transport file ")
        End If

        Try


            ' The Using block disposes the archive, which finishes the zip, before the working
            ' folder is removed. An exception anywhere inside goes to the outer Catch.
            Using archive = ZipFile.Open(transportFileName, ZipArchiveMode.Create)

                If pars.Progress IsNot Nothing Then
                    pars.Progress.CurrentActionProgress = 100
                    pars.Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Success
                End If

                'export media file
                If item.ContentExists = MediaItem.ContentExistsEnum.Yes Then

                    ' workingFolder already ends in a backslash, so the title is appended
                    ' directly, giving for example "<base>\<guid>\<title>.wav".
                    Dim filenameTitle = workingFolder & GetMediaItemFileTitle(mediaId)
                    ' With no requested format, or one equal to the item's own, the extension is
                    ' taken from the stored media file. Otherwise it comes from the requested
                    ' format type, which implies a conversion during export.
                    If params.AudioFormat Is Nothing OrElse params.AudioFormat.Equals(item.AudioFormat) Then
                        ___BRDebug.Append("export using original format", DebugMode.Normal, DebugIndent.None)
                        filenameTitle &= Path.GetExtension(item.MediaLocation)
                    Else
                        ___BRDebug.Append($"export to format '{params.AudioFormat.ToString}'", DebugMode.Normal, DebugIndent.None)
                        filenameTitle &= "." & AudioFormat.GetAudioFileExtension(params.AudioFormat.FormatType)
                    End If
                    Dim exportFileParams = New ExportFileParams With {
                        .AudioFormat = params.AudioFormat,
                        .Progress = params.Progress
                    }

                    ' Only the format and progress settings are passed on. The exported copy lands
                    ' in the working folder, and the entry below is created from that copy.
                    success = ExportMediaFile(mediaId, filenameTitle, exportFileParams, silentMode)

                    If success Then
                        Try
                            If pars.Progress IsNot Nothing Then
                                pars.Progress.AddAction("Adding media file")
                                pars.Progress.CurrentActionProgress = 0
                            End If

                            Dim entry As ZipArchiveEntry
                            ' The optional compression level applies only to this media entry; the
                            ' metadata and other files are added with the library default.
                            If params.CompressionLevel.HasValue Then
                                entry = archive.CreateEntryFromFile(filenameTitle, Path.GetFileName(filenameTitle), params.CompressionLevel.Value)
                            Else
                                entry = archive.CreateEntryFromFile(filenameTitle, Path.GetFileName(filenameTitle))
                            End If

                            ' A Nothing entry is treated as a failure so that the later stages are
                            ' skipped.
                            If entry IsNot Nothing Then
                                If pars.Progress IsNot Nothing Then
                                    pars.Progress.CurrentActionProgress = 100
                                    pars.Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Success
                                End If
                            Else
                                If pars.Progress IsNot Nothing Then pars.Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Failed
                                success = False
                            End If
                        Catch ex As Exception
                            If pars.Progress IsNot Nothing Then pars.Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Failed
                            ReportErrorTopMost($"adding the file '{filenameTitle}' to the transport file '{transportFileName}'", ex, silentMode)
                            success = False
                        End Try
                    End If
                End If

                'export item XML
                If success Then
                    If pars.Progress IsNot Nothing Then
                        pars.Progress.AddAction("Adding metadata")
                        pars.Progress.CurrentActionProgress = 0
                    End If
                    ' The entry name is taken from Path.GetFileName, so only the file title and
                    ' ".xml" end up inside the archive.
                    Dim filename = workingFolder & "\" & GetMediaItemFileTitle(mediaId) & ".xml"
                    Try

                        ' DeLocalised keeps only file names, for the package metadata.
                        Dim xml = item.Xml(FieldContentsTypeEnum.DeLocalised)
                        'add advert lines to xml
                        If advertlines IsNot Nothing AndAlso advertlines.Any Then
                            ' The advert lines are added as one advertLines element after the last
                            ' node of the item XML. If that XML had no nodes, LastNode would be
                            ' Nothing and the resulting exception is caught below as an export
                            ' failure.
                            xml.LastNode.AddAfterSelf(New XElement("advertLines", advertlines.Select(Function(l) l.GetXml)))
                        End If
                        ' The XML is written to disk first because CreateEntryFromFile reads from
                        ' a path.
                        File.WriteAllText(filename, xml.ToString)
                        ' The inner Try separates archive errors from XML or disk-write errors, so
                        ' each is reported with its own message.
                        Try
                            Dim entry = archive.CreateEntryFromFile(filename, Path.GetFileName(filename))
                            If entry Is Nothing Then
                                success = False
                            End If

                        Catch ex As Exception
                            ReportErrorTopMost($"adding the file '{filename}' to the transport file '{transportFileName}'", ex, silentMode)
                            success = False
                        End Try
                    Catch ex As Exception
                        ReportErrorTopMost($"exporting the info for media item {mediaId} to {filename}", ex, silentMode)
                        success = False
                    End Try
                    If pars.Progress IsNot Nothing Then
                        If success Then
                            pars.Progress.CurrentActionProgress = 100
                            pars.Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Success
                        Else
                            pars.Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Failed
                        End If
                    End If
                End If


                'export other files
                If success Then
                    ' allFiles:=False is passed, so this list is the related files such as intros,
                    ' not necessarily every file of the item.
                    Dim files = GetMediaItemFiles(mediaId, allFiles:=False)
                    If files IsNot Nothing AndAlso files.Count > 0 Then
                        If pars.Progress IsNot Nothing Then
                            pars.Progress.AddAction("Adding any other related files")
                            pars.Progress.CurrentActionProgress = 0
                        End If
                        'these are any other files such as intros etc

                        For n = 1 To files.Count
                            Dim itemFile = files(n - 1)
                            Dim ext = Path.GetExtension(itemFile).ToLower
                            ' A file is considered only when its extension maps to an audio format
                            ' type. Files with the listed extensions are then skipped, with the
                            ' extension compared in lower case.
                            If AudioFormat.GetAudioFormatTypeFromFileExtension(itemFile) <> AudioFormat.FormatTypeEnum.None Then

                                Select Case ext

                                    Case ".xml", ".lst", ".inf", ".reapeaks", ".pk"
                                        'don't want this stuff
                                    Case Else

                                        Try
                                            Dim entry = archive.CreateEntryFromFile(itemFile, Path.GetFileName(itemFile))
                                            If entry IsNot Nothing Then
                                                If pars.Progress IsNot Nothing Then
                                                    ' Progress follows position in the list, using
                                                    ' floating division: the 2nd of 3 files sets about
                                                    ' 66.7. Skipped files don't report progress, but the
                                                    ' next added file reports by its own position.
                                                    pars.Progress.CurrentActionProgress = 100 * (n / files.Count)
                                                End If
                                            Else

                                                success = False
                                                ' Leaving the loop on the first failed entry means
                                                ' the remaining files are not added, and the final
                                                ' progress is marked Failed.
                                                Exit For
                                            End If
                                        Catch ex As Exception
                                            ReportErrorTopMost($"adding the file '{itemFile}' to the transport file '{transportFileName}'", ex, silentMode)
                                            success = False
                                            Exit For
                                        End Try
                                End Select
                            End If
                        Next
                        If pars.Progress IsNot Nothing Then
                            If success Then
                                pars.Progress.CurrentActionProgress = 100
                                pars.Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Success
                            Else
                                pars.Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Failed
                            End If
                        End If
                    End If

                End If

                ' Extra files are added exactly as given, with no extension filter, each under its
                ' bare file name.
                If success AndAlso params.ExtraFiles IsNot Nothing AndAlso params.ExtraFiles.Count > 0 Then

                    If pars.Progress IsNot Nothing Then
                        pars.Progress.AddAction("Adding other related information")
                        pars.Progress.CurrentActionProgress = 0
                    End If
                    For n = 1 To params.ExtraFiles.Count
                        Dim extraFile = params.ExtraFiles(n - 1)
                        Dim ext = Path.GetExtension(extraFile).ToLower
                        Try
                            'this is if we specify any other files
                            Dim entry = archive.CreateEntryFromFile(extraFile, Path.GetFileName(extraFile))
                            If entry IsNot Nothing Then
                                If pars.Progress IsNot Nothing Then
                                    ' This uses the same position-based percentage as the
                                    ' related-files loop.
                                    pars.Progress.CurrentActionProgress = 100 * (n / params.ExtraFiles.Count)
                                End If
                            Else

                                success = False
                                Exit For
                            End If
                        Catch ex As Exception
                            ReportErrorTopMost($"adding the file '{extraFile}' to the transport file '{transportFileName}'", ex, silentMode)
                            success = False
                            Exit For
                        End Try
                    Next
                    If pars.Progress IsNot Nothing Then
                        If success Then
                            pars.Progress.CurrentActionProgress = 100
                            pars.Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Success
                        Else
                            pars.Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Failed
                        End If
                    End If
                End If


            End Using

            ' Cleanup runs after the archive is closed so that none of the staged files are still
            ' open. Any failure here is swallowed and does not change the result.
            If Directory.Exists(workingFolder) Then
                Try
                    My.Computer.FileSystem.DeleteDirectory(workingFolder, FileIO.DeleteDirectoryOption.DeleteAllContents)
                Catch ex As Exception
                    Try
                        'might be an empty directory
                        Directory.Delete(workingFolder)
                    Catch ex1 As Exception
                        'may well be a subfolder in it
                    End Try
                End Try
            End If

            If params.WriteHistory Then
                ' A single history entry records the final status, OK or Failed, with an empty
                ' message.
                LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.ExportedTransportFile, mediaId, transportFileName, "", If(success, EventItem.DirectoryEventStatusEnum.OK, EventItem.DirectoryEventStatusEnum.Failed))
            End If
            ' ActionEvent fires only for a successful export with callbacks allowed, and it reuses
            ' the preview args.
            If success AndAlso (pars.Flags And ExportFileParams.ExportFlags.PreventCallbacks) = 0 Then
                RaiseEvent ActionEvent(Me, New MyriadMediaActionEventArgs(previewEventArgs))
            End If

            ___BRDebug.ExitMethod("result:" & success.ToString)
            Return success

        Catch ex As Exception
            ' This Catch handles a failure to create the zip and any exception not caught by an
            ' inner stage. It marks the current progress action Failed and returns False.
            If pars.Progress IsNot Nothing Then pars.Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Failed
            ReportErrorTopMost($"creating the zip file '{transportFileName}'", ex, silentMode)
            If params.WriteHistory Then
                LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.ExportedTransportFile, mediaId, transportFileName, "Failed to create zip file")
            End If
            ___BRDebug.ExitMethod("failed")
            Return False
        End Try

    End Function

End Class
