' Two cleanup routines for media. DeleteExpiredMediaAsync asks ReadIdsInUse for the Ids in a range
' whose DeleteDateUtc has passed. It deletes each one through the database's Media object, counts
' successes and failures, writes a history entry and a duration metric.
' CleanupMediaRecycleFolderAsync walks the Recycle folder of every media location and removes
' dated subfolders older than the configured number of days, then any item folders left empty. The
' first routine takes _DeleteExpiredMediaSemaphore, and both stop early when their token is
' cancelled.
#If Not MINIMAL_BUILD Then
Imports GaldeLio.BRadHelperFunctions
#End If
Imports System.ComponentModel

Imports System.Data.SqlClient
Imports GaldeLio.Common5
Imports Newtonsoft.Json

Partial Public Class MyriadMedia
    Implements IMedia, INotifyPropertyChanged


    Public Async Function DeleteExpiredMediaAsync(startMediaId As Integer, endMediaId As Integer, progress As ProgressClass, ct As Threading.CancellationToken, silentMode As Boolean) As Task(Of DeleteExpiredMediaResult)
        ___BRDebug.EnterMethod2(DebugMode.Normal, "")
        Dim result As New DeleteExpiredMediaResult
        ' If the semaphore is not acquired within five seconds, the untouched result is returned
        ' and Success is never set to True.
        If Not Await _DeleteExpiredMediaSemaphore.WaitAsync(5000) Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "Already running")
            Return result
        End If
        Try
            Dim sw = Stopwatch.StartNew
            Dim mdb = _MyriadDatabase

            ' Zero means "open ended". For example, start 0 and end 0 with MaxMediaId 5000 become
            ' 1 to 5000.
            If startMediaId = 0 Then startMediaId = 1
            If endMediaId = 0 Then endMediaId = mdb.DatabaseSettings.Media.MaxMediaId

            startMediaId = ToRange(startMediaId, 1, mdb.DatabaseSettings.Media.MaxMediaId)
            ' The lower bound passed for the end is the already adjusted start, so the range is
            ' not reversed.
            endMediaId = ToRange(endMediaId, startMediaId, mdb.DatabaseSettings.Media.MaxMediaId)

            Dim dtUtcNow = Date.UtcNow

            Dim DeleteAfterDateUtc = Date.UtcNow

            Dim q As String = Nothing
            Dim prams As List(Of SqlParameter) = Nothing
            ' q starts as Nothing, so the concatenation gives a filter fragment that begins with
            ' AND. It is handed to ReadIdsInUse with its matching parameter.
            q = q & " AND ([DeleteDateUtc] IS NOT NULL AND [DeleteDateUtc]<@DeleteAfterDateUtc)"
            If prams Is Nothing Then prams = New List(Of SqlParameter)

            prams.Add(New SqlParameter("@DeleteAfterDateUtc", SqlDbType.DateTime) With {.Value = DeleteAfterDateUtc})

            ' A Nothing result ends the run without marking Success.
            Dim ids = ReadIdsInUse(startMediaId, endMediaId, False, q, prams, silentMode)
            If ids Is Nothing Then
                ___BRDebug.ExitMethod2(DebugMode.Normal, "No media Ids returned")
                Return result
            End If

            For Each id In ids
                ' On cancellation the loop just stops, so the partial counts are still logged and
                ' the run is still marked successful.
                If ct.IsCancellationRequested Then Exit For

                If progress IsNot Nothing Then
                    progress.CurrentActionSuccess = ProgressItem.SuccessEnum.NotFinished
                    progress.CurrentActionCaption = "Deleting Media item " & id.ToString
                End If
                If Await mdb.Media.DeleteItemAsync(id, progress, silentMode) Then
                    result.ItemsDeleted += 1
                    If progress IsNot Nothing Then progress.CurrentActionSuccess = ProgressItem.SuccessEnum.SUCCESS

                Else
                    result.FailedCount += 1
                    If progress IsNot Nothing Then progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Failed

                End If

            Next

            sw.Stop()
            ' History is only written when at least one delete was attempted. For example, 5
            ' deleted and 2 failed logs "Deleted 5 Failed 2" with Fail status.
            If result.ItemsDeleted > 0 Or result.FailedCount > 0 Then mdb.LogActionToHistory(SecurityLogging.AppAreaIdsEnum.Media, SecurityLogging.MediaEventIdsEnum.UpdateItems, startMediaId, endMediaId, ($"Deleted {result.ItemsDeleted}") & If(result.FailedCount > 0, $" Failed {result.FailedCount}", ""), If(result.FailedCount <> 0, Directory5.EventItem.DirectoryEventStatusEnum.Fail, Directory5.EventItem.DirectoryEventStatusEnum.Success))

            mdb.MetricsWatcher.TrackMetric("DeleteExpiredMediaDuration", sw.ElapsedMilliseconds, Nothing)


            ' When nothing qualified for deletion, the progress item is still closed as
            ' successful.
            If result.ItemsDeleted = 0 AndAlso result.FailedCount = 0 AndAlso progress IsNot Nothing Then progress.CurrentActionSuccess = ProgressItem.SuccessEnum.SUCCESS

            result.Success = True
            ___BRDebug.ExitMethod2(DebugMode.Normal, "")
            Return result
        Catch ex As Exception
            ' Counts gathered before the exception are returned, but Success stays unset.
            ___BRDebug.ReportError("deleting expired Media items", ex, True)
            ___BRDebug.ExitMethod2(DebugMode.Normal, "Error")
            Return result
        Finally
            ' Runs on every path after the semaphore was acquired, so a later call can proceed.
            _DeleteExpiredMediaSemaphore.Release()
        End Try

    End Function


    Friend Async Function CleanupMediaRecycleFolderAsync(token As Threading.CancellationToken) As Task
        ___BRDebug.EnterMethod2(DebugMode.Normal, "")
        Dim mdb = _MyriadDatabase
        ' The null-conditional chain also covers a missing database object or settings.
        If mdb?.DatabaseSettings?.Media Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "No MyriadDatabase Object")
            Return
        End If

        If Not mdb.DatabaseSettings.Media.UseDeleteRecycledItemsAfterDays Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "Media Recycle cleanup disabled")
            Return
        End If

        ' After yielding, the settings are checked again because they can disappear while the
        ' caller carries on.
        Await Task.Yield()

        If mdb.DatabaseSettings?.Media Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "Database has closed")
            Return
        End If

        ' A setting of 0 or less is raised to one day.
        Dim deleteAfterDays = Max(mdb.DatabaseSettings.Media.DeleteRecycledItemsAfterDays, 1)

        ' The primary media path comes first, followed by any additional location paths.
        Dim mediaLocations As New List(Of String)({mdb.FileLocations.Media})
        If mdb?.FileLocations?.AdditionalMediaLocations IsNot Nothing AndAlso mdb.FileLocations.AdditionalMediaLocations.Count > 0 Then
            mediaLocations.AddRange(mdb.FileLocations.AdditionalMediaLocations.Select(Function(l) l.Path))
        End If

        For Each mediaLocation In mediaLocations
            ' Nothing or empty paths compare as not greater than "" and are skipped.
            If mediaLocation > "" Then
                Dim recycleFolder = IO.Path.Combine(mediaLocation, "Recycle")
                If ___BRGeneral.CheckDirectoryIsValid(recycleFolder, True) = ___BRGeneral.CheckDirectoryResultsEnum.Valid Then
                    Try
                        ' The expected layout is Recycle, then one folder per item, then folders
                        ' named by date.
                        For Each itemFolder In IO.Directory.EnumerateDirectories(recycleFolder, "*.*", IO.SearchOption.TopDirectoryOnly)
                            If token.IsCancellationRequested Then Return

                            Try
                                For Each dateFolder In IO.Directory.EnumerateDirectories(itemFolder)
                                    If token.IsCancellationRequested Then Return

                                    Dim folderDate = ParseDate(IO.Path.GetFileName(dateFolder))
                                    ' Names that give Date.MinValue are left alone. With 30 days,
                                    ' a folder dated 40 days ago is deleted, while one dated 20
                                    ' days ago is kept.
                                    If folderDate > Date.MinValue AndAlso Date.UtcNow > folderDate.AddDays(deleteAfterDays) Then
                                        ___BRDebug.Append($"Deleting Recycled item  '{dateFolder}'", DebugMode.Normal, DebugIndent.None)
                                        Try
                                            ' A failed delete is reported, and the loop moves on
                                            ' to the next date folder.
                                            IO.Directory.Delete(dateFolder, True)
                                        Catch ex As Exception
                                            ___BRDebug.ReportError($"deleting the folder '{dateFolder}' from the Media Recycle folder", ex, True)
                                        End Try

                                        Await Task.Yield()
                                    End If
                                Next
                            Catch ex As Exception
                                ___BRDebug.ReportError($"checking the folder '{itemFolder}' for recycled media items that need to be deleted", ex, True)
                            End Try

                            Try
                                ' The item folder is removed only once no date subfolders remain.
                                ' The non-recursive delete fails if files are left, and that error
                                ' is ignored.
                                If Not HasItems(IO.Directory.EnumerateDirectories(itemFolder)) Then IO.Directory.Delete(itemFolder)
                            Catch ex As Exception
                            End Try
                        Next
                    Catch ex As Exception
                        ___BRDebug.ReportError($"checking the folder '{recycleFolder}' for media items that have been recycled and need to be deleted", ex, True)
                    End Try
                End If
            End If
        Next

        ___BRDebug.ExitMethod2(DebugMode.Normal, "")
    End Function


End Class
