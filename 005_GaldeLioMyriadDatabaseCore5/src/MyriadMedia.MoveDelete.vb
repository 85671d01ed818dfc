' Moves a media item onto another media id. It checks both ids and edit rights, deletes whatever
' item holds the destination, renames and moves the source's primary files, rewrites the source
' record under the destination id, then deletes the source record. For adverts, the advert lines
' are saved again against the moved item. Most failure paths log a failed Moved entry to history,
' and every return path pairs EnterMethod with ExitMethod and a reason. When silentMode is set,
' message boxes and file dialogs are suppressed and the flag is passed on to each storage call.
Imports System.ComponentModel
Imports System.IO
Imports System.Threading.Tasks
Imports System.Windows
Imports GaldeLio.Common5
Imports GaldeLio.Directory5
Imports GaldeLio.MyriadCore5.DataLocations
Imports GaldeLio.MyriadDatabaseCore5.Adverts
Imports GaldeLio.MyriadMediaEngineCore5

Partial Public Class MyriadMedia
    Implements INotifyPropertyChanged, IMedia


#Region "Public Methods"


    ' Move media item files
    Public Async Function MoveItemAsync(sourceMediaId As Integer, destMediaId As Integer, progress As ProgressClass, silentMode As Boolean) As Task(Of Boolean)
        ' The source and destination ids identify this call in EnterMethod, and each exit path
        ' passes a reason to ExitMethod.
        Dim thisMethod As String = $"Source:{sourceMediaId}, Dest:{destMediaId}"
        Call EnterMethod(thisMethod)

        If Not IsMediaIdValid(sourceMediaId) Then
            Call ExitMethod("Invalid Source MediaId")
            Return False ' No action
        End If

        If Not IsMediaIdValid(destMediaId) Then
            Call ExitMethod("Invalid Dest MediaId")
            Return False ' No action
        End If

        ' Moving onto the same id is rejected because the later delete of the destination would
        ' delete the source item itself.
        If sourceMediaId.Equals(destMediaId) Then
            If Not silentMode Then
                HelperWpf.TopMostMessageBox.Show($"You cannot move a Media item onto itself", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            End If
            Call ExitMethod("Move to self")
            Return False ' No action
        End If

        ' Both items must be editable: the destination is deleted and overwritten, and the source
        ' record is removed at the end.
        If Not DbCoreShared.CanEditMediaItem(sourceMediaId, _MyriadDatabase.CurrentUser, silentMode) Then
            LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.Moved, sourceMediaId, destMediaId.ToString, "No permissions to edit source item", EventItem.DirectoryEventStatusEnum.Failed)
            Call ExitMethod("No permissions to source mediaId")
            Return False ' No action
        End If

        If Not DbCoreShared.CanEditMediaItem(destMediaId, _MyriadDatabase.CurrentUser, silentMode) Then
            LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.Moved, sourceMediaId, destMediaId.ToString, "No permissions to edit destination item", EventItem.DirectoryEventStatusEnum.Failed)
            Call ExitMethod("No permissions to destination mediaId")
            Return False ' No action
        End If

        Dim moveProgress As ProgressItem = Nothing
        Dim finaliseProress As ProgressItem = Nothing

        ' The caller's first progress action is reused and relabelled "Moving files", or one is
        ' created if there is none. A separate "Finalising" action is always added.
        If progress IsNot Nothing Then
            moveProgress = progress.Actions.FirstOrDefault
            If moveProgress Is Nothing Then
                moveProgress = New ProgressItem
                progress.AddAction(moveProgress)
            End If
            moveProgress.Caption = "Moving files"

            finaliseProress = New ProgressItem("Finalising")
            progress.AddAction(finaliseProress)
        End If

        ' The full source item is loaded before the destination is deleted, so a missing source
        ' aborts before anything is changed.
        Dim sourceItem As MediaItem = ReadEntireItem(sourceMediaId, silentMode)
        If sourceItem Is Nothing Then
            LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.Moved, sourceMediaId, destMediaId.ToString, "Source item not found", EventItem.DirectoryEventStatusEnum.Failed)
            Call ExitMethod("No Source Media item found")
            Return False ' No action
        End If

        Dim sourceAdvert As Advert = Nothing
        ' The advert is read now, while the source id still exists, and linked to the loaded item
        ' so its lines can be saved under the new id later.
        If sourceItem.ItemType = MediaItemTypes.Advert Then
            sourceAdvert = Await MyriadDatabase.AdvertsStorage.ReadAdvertAsync(sourceMediaId, Nothing, False, silentMode)
            If sourceAdvert IsNot Nothing Then
                sourceAdvert.MediaItem = sourceItem
            End If
        End If

        ' Only a negative TotalLength counts as empty here, so an item of exactly zero length
        ' passes this check.
        If sourceItem.TotalLength < TimeSpan.Zero Then
            LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.Moved, sourceMediaId, destMediaId.ToString, "Source item is empty", EventItem.DirectoryEventStatusEnum.Failed)
            If Not silentMode Then
                HelperWpf.TopMostMessageBox.Show(String.Format("Media item {0} is empty so cannot be moved to {1}", sourceMediaId, destMediaId), GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            End If
            Call ExitMethod("Source media item is empty")
            Return False ' No action
        End If

        ' Any existing destination item is deleted before any file is touched. If that fails, the
        ' move stops with the source unchanged.
        Dim deleteSuccess = Await _MyriadDatabase.Media.DeleteItemAsync(destMediaId, Nothing, silentMode)
        If Not deleteSuccess Then
            LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.Moved, sourceMediaId, destMediaId.ToString, "Couldn't delete destination", EventItem.DirectoryEventStatusEnum.Failed)
            Call ExitMethod("Failed to delete any existing item")
            Return False
        End If

        ' files
        Dim sourceDirFiles As Collections.Generic.List(Of String) = GetMediaItemFiles(sourceMediaId, LocationTypeEnum.Primary, True)
        Dim sourceDataPath As String = GetMediaItemBasePath(sourceMediaId, LocationTypeEnum.Primary)
        If sourceDataPath > "" AndAlso Not sourceDataPath.EndsWith("\") Then sourceDataPath &= "\"
        Dim destDataPath As String = GetMediaItemBasePath(destMediaId, LocationTypeEnum.Primary)
        If destDataPath > "" AndAlso Not destDataPath.EndsWith("\") Then destDataPath &= "\"

        ' first move files.  Must occur before WriteItem as that will rename MediaLocation to point to the target folder before it is created!!!!
        If sourceDirFiles?.Count > 0 Then

            Dim sourceTitle As String = GetMediaItemFileTitle(sourceMediaId)
            Dim destTitle As String = GetMediaItemFileTitle(destMediaId)
            Dim renamedFiles As New Generic.List(Of Tuple(Of String, String, String))
            ' The file names are worked out on a thread-pool task. renamedFiles is filled with
            ' tuples, and the rollback below treats Item1 as the original path and Item2 as the
            ' renamed path.
            Dim filesReadyToMove = Await Task.Run(
                Function()
                    Return _MyriadDatabase.Directories.CalculateMovedFileNamesAsync(sourceDirFiles, sourceTitle, destTitle, renamedFiles, silentMode:=silentMode)
                End Function)
            ' If the names could not be prepared, each renamed file is moved back to its original
            ' name. A failure on one file is swallowed so the rest are still restored.
            If Not filesReadyToMove Then
                For Each renamedFile In renamedFiles
                    Dim sourceFile As String = renamedFile.Item1
                    Dim renamedFile2 As String = renamedFile.Item2
                    Try
                        If silentMode Then
                            System.IO.File.Move(renamedFile2, sourceFile)
                        Else
                            Microsoft.VisualBasic.FileIO.FileSystem.MoveFile(renamedFile2, sourceFile, FileIO.UIOption.AllDialogs, FileIO.UICancelOption.ThrowException)
                        End If
                    Catch ex As Exception
                    End Try
                Next
                Call ExitMethod("Failed to move file")
                Return False
            End If

            ' The same file list is passed to MoveFilesAsync, which must run before WriteItem
            ' repoints MediaLocation.
            Dim filesWereMoved As Boolean = Await Task.Run(
                Function()
                    Return _MyriadDatabase.Directories.MoveFilesAsync(sourceDirFiles, silentMode:=silentMode)
                End Function)
            If Not filesWereMoved Then
                LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.Moved, sourceMediaId, destMediaId.ToString, "Failed to move files", EventItem.DirectoryEventStatusEnum.Failed)
                Call ExitMethod("Failed to move files")
                Return False
            End If

        End If

        ' now write the item
        With sourceItem
            ' The record is retargeted by rebuilding MediaLocation from the destination base path
            ' and file title while keeping the old extension. For example, a source ending in
            ' ".wav" still ends in ".wav".
            .MediaId = destMediaId
            .MediaLocation = GetMediaItemBasePath(destMediaId, LocationTypeEnum.Primary) & "\" & GetMediaItemFileTitle(destMediaId) & IO.Path.GetExtension(.MediaLocation)
            .CheckContentExists()
        End With

        ' Only SilentMode is added here, so this write records history as normal. The later delete
        ' uses the inhibit flags.
        Dim writeFlags As WriteMediaItemFlags = WriteMediaItemFlags.None
        If silentMode Then
            writeFlags = writeFlags Or WriteMediaItemFlags.SilentMode
        End If

        If Not WriteItem(sourceItem, MediaItem.AdditionalInfoEnum.Full, writeFlags) Then
            LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.Moved, sourceMediaId, destMediaId.ToString, "Failed to write to destination item", EventItem.DirectoryEventStatusEnum.Failed)
            Call ExitMethod("Failed to write dest item")
            Return False
        End If

        ' Reference is reset to 0 on every advert line before the lines are written against the
        ' moved item.
        If sourceAdvert IsNot Nothing Then
            For Each advertLine In sourceAdvert.Lines
                advertLine.Reference = 0
            Next
            Await MyriadDatabase.AdvertsStorage.WriteAdvertLinesAsync(sourceItem, sourceAdvert.Lines, silentMode)
        End If

        ' Progress moves halfway through what remains: 0 becomes 50, and 40 becomes 70.
        If finaliseProress IsNot Nothing Then finaliseProress.Progress += (100 - finaliseProress.Progress) / 2

        ' The source record is deleted without a history entry or recycling. This delete's result
        ' is not checked before success is logged.
        Dim writeFlags2 As WriteMediaItemFlags = WriteMediaItemFlags.InhibitWriteHistory Or WriteMediaItemFlags.InhibitRecycle
        If silentMode Then
            writeFlags2 = writeFlags2 Or WriteMediaItemFlags.SilentMode
        End If

        Await DeleteItemAsync(sourceMediaId, Nothing, writeFlags2)

        LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.Moved, sourceMediaId, destMediaId.ToString, "", EventItem.DirectoryEventStatusEnum.Success)

        ' Listeners receive the old id as the item, the new id in ParamValue, and the rewritten
        ' item in ParamObject.
        RaiseEvent ActionEvent(Me, New MyriadMediaActionEventArgs(sourceMediaId, MyriadMediaEventArgsBase.ActionFlags.ItemMoved) With {.ParamValue = destMediaId, .ParamObject = sourceItem})

        If finaliseProress IsNot Nothing Then
            finaliseProress.Progress = 100
            finaliseProress.Success = ProgressItem.SuccessEnum.Success
        End If
        Call ExitMethod("Success")
        Return True
    End Function

    ' Delete media item
    Public Async Function DeleteItemAsync(mediaId As Integer, progress As ProgressClass, silentMode As Boolean) As Task(Of Boolean)
        ' Converts the boolean silentMode into write flags and hands off to the flag-based
        ' DeleteItemAsync overload.
        Dim writeFlags As WriteMediaItemFlags = WriteMediaItemFlags.None
        If silentMode Then
            writeFlags = writeFlags Or WriteMediaItemFlags.SilentMode
        End If
        Return Await DeleteItemAsync(mediaId, progress, writeFlags)
    End Function

#End Region

End Class
