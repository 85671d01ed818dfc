Imports System.IO
Imports System.Xml
Imports System.Xml.Linq
Imports System.Data
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports System.Threading

Imports GaldeLio.Common5
Imports GaldeLio.Directory5

Imports GaldeLio.HardwareServiceCore5
Imports GaldeLio.HardwareServiceCore5.HSCRequestClasses


Imports GaldeLio.MyriadMediaEngineCore5

Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadCore5.DataLocations

Partial Public Class MyriadMedia
  Implements IMedia, INotifyPropertyChanged
#Region "Write to Database"


  ''' <summary>
  ''' Returns False for an invalid id, missing rights, a file that cannot be opened exclusively,
  ''' or any database or file failure. Returns True once the transaction commits.
  ''' </summary>
  Public Async Function DeleteItemAsync(ByVal mediaId As Integer, ByVal progress As ProgressClass, ByVal flags As WriteMediaItemFlags) As Task(Of Boolean) Implements IMedia.DeleteItemAsync

    Dim ret As Boolean

    '--------------------------------------------------------------------------------------
    ' THIS MUST BE DONE AFTER YOU FIGURE OUT THE MEDIA FILE YOU ARE GOING TO CHANGE THE NAME OF
    '--------------------------------------------------------------------------------------
    BRDebug.EnterMethod(String.Format("mediaid:{0}, Flags:{1}", mediaId, flags.ToString))

    ' Any nonzero result of the And converts to True. Silent mode suppresses error reporting and
    ' the move dialogs.
    Dim silentMode As Boolean = flags And WriteMediaItemFlags.SilentMode ' no events generated, no errors
    ' History is written unless InhibitWriteHistory is set. An invalid id returns before any
    ' history is logged.
    Dim writeHistory As Boolean = (flags And WriteMediaItemFlags.InhibitWriteHistory) = 0

    If Not IsMediaIdValid(mediaId) Then
      BRDebug.ExitMethod("Invalid MediaId")
      Return False
    End If


    ' The rights check runs unless BypassSecurity is set. A refusal is logged to history when
    ' allowed.
    If (flags And WriteMediaItemFlags.BypassSecurity) = 0 Then
      If Not DbCoreShared.CanEditMediaItem(mediaId, _MyriadDatabase.CurrentUser, silentMode) Then
        '-----------------------------------------------------------------------
        '   No access to insert in the destination category - fail
        '-----------------------------------------------------------------------

        If writeHistory Then LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.Deleted, mediaId, "", "No permissions to delete item", EventItem.DirectoryEventStatusEnum.ErrorCode)


        BRDebug.ExitMethod("No permissions to destination mediaId")
        Return False
      End If
    End If
    '-----------------------------------------------------------
    ' Flag we want to recycle
    '-----------------------------------------------------------
    ' try and get the entire item (in case we need to recycle it)
    ' by default we do not need the entire item
    '------------------------------------------------------------
    Dim wantToRecycle As Boolean = False
    Dim mitm As MediaItem = Nothing

    ' The full item is read only when recycling is enabled and not inhibited. Otherwise mitm
    ' stays Nothing, fn stays empty, and the in-use check below is skipped.
    If _MyriadDatabase.DatabaseSettings.Media.RecycleDeletedMedia And (flags And WriteMediaItemFlags.InhibitRecycle) = 0 Then
      wantToRecycle = True
      ' If the read returns Nothing, the in-use check, the XML export and the recycle path are
      ' all skipped.
      mitm = ReadEntireItem(mediaId, silentMode)

    End If
    '------------------------------------------------
    ' now try and see if we can get a "file"
    '------------------------------------------------------------
    ' get the file if it exists
    '------------------------------------------------------------
    Dim fn As String = ""

    If mitm IsNot Nothing Then
      Select Case mitm.ContentType
        ' Only audio and video file items are checked for a file in use.
        Case MyriadMediaEngineCore5.MediaItem.ContentTypesEnum.AudioFile, MyriadMediaEngineCore5.MediaItem.ContentTypesEnum.VideoFile
          fn = mitm.MediaLocation
      End Select
    End If


    '-----------------------------------------------------------
    ' If we have a media file, try and lock it exclusively
    '-----------------------------------------------------------
    If fn > "" AndAlso File.Exists(fn) Then
      '-----------------------------------------------------------
      ' See if the file is in use, so the item cannot be deleted
      '-----------------------------------------------------------

      Try
        ' FileShare.None makes the open fail with an IOException while any other handle is open
        ' on the file. The stream closes at once, so this only probes the file and holds no lock
        ' afterwards.
        Using fs As New System.IO.FileStream(fn, FileMode.Open, FileAccess.Read, FileShare.None)


        End Using
      Catch ex As IOException


        ' An IOException here usually means the file is open elsewhere, so deletion stops before
        ' anything is changed.
        BRDebug.ReportError(String.Format(
                                           "deleting media item {0}, this is usually caused by it being in use somewhere,",
                                           mediaId), ex, silentMode)

        If writeHistory Then LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.Deleted, mediaId, "", $"Couldn't exclusively lock the file: '{ex.Message}'", EventItem.DirectoryEventStatusEnum.ErrorCode)


        BRDebug.ExitMethod("item in use")
        Return False


      Catch ex As Exception
        ' Other errors, such as access being denied, also stop the delete before anything is
        ' changed.
        BRDebug.ReportError(String.Format(
                               "deleting the media item '{0}'",
                               mediaId), ex, silentMode)

        If writeHistory Then LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.Deleted, mediaId, "", $"General error accessing the file: '{ex.Message}'", EventItem.DirectoryEventStatusEnum.ErrorCode)


        BRDebug.ExitMethod("item in use")
        Return False

      End Try
    End If

    '-----------------------------------------------------------
    ' At This Point We COULD Delete The Item
    '-----------------------------------------------------------
    '-----------------------------------------------------------
    ' Get a List Of All The File Paths Attached To This Item - OK?
    '-----------------------------------------------------------
    Dim files As List(Of String) = GetMediaItemFiles(mediaId, LocationTypeEnum.All, True)
    '-----------------------------------------------------------
    ' Start The Progress
    '-----------------------------------------------------------
    Dim progItm As ProgressItem = Nothing
    If progress IsNot Nothing Then
      ' The first existing action is reused as this item's progress line. A new one is added
      ' only when the list is empty.
      progItm = (From mp As ProgressItem In progress.Actions).FirstOrDefault

      If progItm Is Nothing Then
        progItm = New ProgressItem
        progress.AddAction(progItm)
      End If
      progItm.Caption = "Deleting Media Item " & mediaId.ToInvariantString


    End If

    '-----------------------------------------------------------
    ' Dump the item.xml (so you could reconstruct pretty
    ' easily if you wanted to
    '-----------------------------------------------------------
    '-----------------------------------------------------------
    '  Now let's see if we can get a database connection
    '-----------------------------------------------------------
    ' Now Delete From The Database
    '-----------------------------------------------------------
    '-----------------------------------------------------------
    ' The recycle code might have a termination path.
    '-----------------------------------------------------------
    ' We will do it AFTER we have started to delete the item,
    ' That way we are already "good to go" with tomorrows delete
    '-----------------------------------------------------------
    ' As soon as you recycle or delete the file, you
    ' cant restore the item if something goes wrong!!
    '-----------------------------------------------------------
    ' WILL OVERWRITE IT IF WE DELETE
    Try
      Dim recyclePath As String = ""

      ' An empty recyclePath also turns off file recycling below. Files are then deleted even
      ' though wantToRecycle is True.
      If wantToRecycle AndAlso mitm IsNot Nothing AndAlso mitm.TotalLength >= TimeSpan.Zero Then
        recyclePath = GetMediaItemRecyclePath(mediaId, DateTime.Now, True, silentMode)
        If recyclePath > "" Then
          ' The details are exported before any row is deleted. A failed write is only reported,
          ' and deletion continues without the XML.
          Dim fullPath As String = recyclePath & "\" & GetMediaItemFileTitle(mediaId) & ".xml"
          Try
            File.WriteAllText(fullPath, mitm.Xml(MyriadMediaEngineCore5.FieldContentsTypeEnum.Full).ToString)
            If progItm IsNot Nothing Then
              progItm.Progress = 10.0#
            End If
          Catch ex As Exception
            BRDebug.ReportError(
              String.Format("exporting the info for media item {0} to {1}", mediaId, fullPath), ex, silentMode)
          End Try
        End If
      End If

      ' A failed connection is caught by the outer Catch, after the XML may already have been
      ' written.
      Dim mmConn As SqlConnection = Await _MyriadDatabase.GetNewDbConnectionAsync(False)

      Using newConn As SqlConnection = mmConn
        '-----------------------------------------------------------
        ' Start To Delete it all here
        '-----------------------------------------------------------
        Using tran As SqlTransaction = newConn.BeginTransaction
          ' The XML literal's Value is sent as one batch, so all nine deletes share one command,
          ' one parameter and the transaction.
          Dim sql_all As XElement = <sql> 
                                        DELETE FROM [Media]             WHERE [MediaId]=@MediaId;
                                        DELETE FROM [MediaArtists]      WHERE [MediaId]=@MediaId;
                                        DELETE FROM [MediaNotes]        WHERE [MediaId]=@MediaId;
                                        DELETE FROM [MediaCustomFields] WHERE [MediaId]=@MediaId;
                                        DELETE FROM [MediaInfos]        WHERE [MediaId]=@MediaId;
                                        DELETE FROM [MediaScheduling]   WHERE [MediaId]=@MediaId;
                                        DELETE FROM [MediaAttributes]   WHERE [MediaId]=@MediaId;
                                        DELETE FROM [MediaDeck]         WHERE [MediaId]=@MediaId;
                                        DELETE FROM [AdvertLines]       WHERE [MediaId]=@MediaId;
                                    </sql>

          Using cmd As New SqlCommand(sql_all.Value, newConn, tran)
            cmd.Parameters.Add("@MediaId", SqlDbType.Int).Value = mediaId
            Dim committed As Boolean = False


            Try
              Dim recCnt As Integer = Await DatabaseFn.ExecuteNonQueryRetryAsync(cmd, 5, 250)


              BRDebug.Append($"deleted {recCnt} items")

              '---------------------------------------------------------------
              '  A Return Code Of Zero Means The Media Item Does Not Exist
              '---------------------------------------------------------------
              Dim hasDeleted As Boolean = False


              ' A negative count skips the DeletedMedia row and all file handling. The
              ' transaction still commits and True is returned, but the cache, history and
              ' ActionEvent are left alone because hasDeleted stays False.
              If recCnt < 0 Then
                '-------------------------------------------------------------
                ' If the return code is less than zero
                ' There Is Another User Who Has The Item Open So Don't Do Anything
                '-------------------------------------------------------------
              Else
                ' recCnt is the total across all nine DELETE statements. Zero means no table
                ' held the item, yet the file loop below still runs and can set hasDeleted.
                If recCnt > 0 Then
                  '-------------------------------------------------------------
                  ' add an item to the deleteditems table
                  ' it flags a file to be deleted
                  ' When it gets across to the hwservice, the hwservice will delete it!!
                  ' dont delete something with a 0 on the end of the fail
                  '-------------------------------------------------------------
                  hasDeleted = True

                  '-------------------------------------------------
                  ' this goes the table with a flag for the people who look for
                  ' done files
                  '-------------------------------------------------
                  Dim sql As String = "IF NOT EXISTS(SELECT TOP 1 1 FROM [DeletedMedia] WHERE MediaId=@MediaId )
  BEGIN 
    INSERT INTO [dbo].[DeletedMedia]
           ([MediaId],[DeleteDateUtc])
     VALUES
           (@MediaId ,@DeleteDateUtc)
  END
ELSE
  BEGIN
    UPDATE [dbo].[DeletedMedia]
      SET [DeleteDateUtc] = @DeleteDateUtc  WHERE MediaId=@MediaId
  END"

                  ' This inserts or refreshes the DeletedMedia row in the same transaction. Its
                  ' errors are only reported, always silently, and the delete goes on.
                  Using cmd1 As New SqlCommand(sql, newConn, tran)
                    cmd1.Parameters.AddWithValue("@MediaId", mediaId)
                    cmd1.Parameters.AddWithValue("@DeleteDateUtc", Date.UtcNow)
                    Try
                      Await cmd1.ExecuteNonQueryAsync
                    Catch ex As SqlException
                      BRDebug.ReportError(String.Format("adding media item {0} to the DeletedMedia list", mediaId), ex, True)
                    Catch ex As Exception
                      BRDebug.ReportError(String.Format("adding media item {0} to the DeletedMedia list", mediaId), ex, True)
                    End Try
                  End Using

                End If

                ' The database step counts as the first 10 percent.
                If progItm IsNot Nothing Then
                  progItm.Progress = 10.0#
                End If

                '-----------------------------------------------------------
                ' now get rid of each of the files
                '-----------------------------------------------------------

                Dim basePath As String = GetMediaItemBasePath(mediaId, LocationTypeEnum.All)
                If files IsNot Nothing Then
                  For i As Integer = 0 To files.Count - 1

                    Dim filepath As String = files.Item(i)
                    '---------------------------------------------------
                    ' if we want to recycle then recycle it, unless we have
                    ' already done so with the .xml
                    '---------------------------------------------------

                    If wantToRecycle And recyclePath > "" Then
                      ' While recycling, .xml files are neither moved nor deleted and do not set
                      ' hasDeleted. The item's details were already written as XML into the
                      ' recycle folder.
                      Select Case System.IO.Path.GetExtension(filepath).ToLower
                        Case ".xml"
                        Case Else

                          BRDebug.Append($"recycling file {filepath}")
                          ' This assumes every file sits under basePath plus one separator. For
                          ' example, base "D:\Media\12" and file "D:\Media\12\a\b.wav" give
                          ' "a\b.wav". A path shorter than that throws here, outside the inner
                          ' Try, and the outer Catch handles it.
                          Dim rightpath As String = filepath.Substring(basePath.Length + 1)
                          Dim newFilePath As String = recyclePath & "\" & rightpath
                          Dim path As String = System.IO.Path.GetDirectoryName(newFilePath)
                          Try
                            ' CreateDirectory does nothing if the folder already exists, and it
                            ' creates any missing parent folders.
                            Directory.CreateDirectory(path)

                            Try
                              If silentMode Then
                                ' File.Move throws if the target already exists. MoveFile shows
                                ' error dialogs only, and a cancel there throws, which this
                                ' Catch turns into a rollback.
                                File.Move(filepath, newFilePath)
                              Else
                                FileIO.FileSystem.MoveFile(filepath, newFilePath, FileIO.UIOption.OnlyErrorDialogs, FileIO.UICancelOption.ThrowException)
                              End If

                            Catch ex As Exception
                              ' Rolling back restores only the database rows. Files already
                              ' moved or deleted earlier in this loop stay where they are, and
                              ' the method returns False.
                              tran.Rollback()

                              If progItm IsNot Nothing Then
                                progItm.Success = ProgressItem.SuccessEnum.Failed
                              End If


                              If writeHistory Then LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.Deleted, mediaId, "", $"Couldn't recycle file: '{ex.Message}'", EventItem.DirectoryEventStatusEnum.ErrorCode)


                              BRDebug.ReportError(String.Format("recycle the file '{0}' for media item {1} to '{2}'", filepath, mediaId, newFilePath), ex, silentMode)
                              BRDebug.ExitMethod("Failed to recycle file")

                              Return False
                            End Try

                          Catch ex As Exception
                            tran.Rollback()

                            If progItm IsNot Nothing Then
                              progItm.Success = ProgressItem.SuccessEnum.Failed
                            End If

                            If writeHistory Then LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.Deleted, mediaId, "", $"Couldn't create recycle folder: '{ex.Message}'", EventItem.DirectoryEventStatusEnum.ErrorCode)

                            BRDebug.ReportError(String.Format("creating the folder '{0}' to recycle media item {1} into", path, mediaId), ex, silentMode)
                            BRDebug.ExitMethod("Failed to create recycle folder")

                            Return False
                          End Try

                          hasDeleted = True

                      End Select
                    Else
                      ' if not recycling, just delete the file
                      BRDebug.Append($"Deleting file {filepath}")
                      Try
                        ' Either call's failure rolls back the rows, as in the recycle branch.
                        If DbCoreShared.UseDFSCompatibility Then
                          GeneralEx.DFSDelete(filepath)
                        Else
                          File.Delete(filepath)
                        End If
                        hasDeleted = True
                      Catch ex As Exception
                        tran.Rollback()

                        If progItm IsNot Nothing Then
                          progItm.Success = ProgressItem.SuccessEnum.Failed
                        End If

                        If writeHistory Then LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.Deleted, mediaId, "", $"Couldn't delete file: '{ex.Message}'", EventItem.DirectoryEventStatusEnum.ErrorCode)
                        BRDebug.ReportError(String.Format("deleting the file '{0}' for media item {1} ", filepath, mediaId), ex, silentMode)
                        BRDebug.ExitMethod("Failed to delete file")

                        Return False
                      End Try
                    End If

                    If progItm IsNot Nothing Then
                      ' Progress runs from 10 to 100 across the files. With 4 files, finishing
                      ' the second gives 10 + 90 * 2 / 4 = 55.
                      progItm.Progress = 10.0# + (90.0# * ((i + 1) / files.Count))
                    End If
                  Next
                End If
              End If
              ' The commit runs only after every file has been moved or deleted, so a file
              ' failure rolls back the row deletes.
              tran.Commit()
              committed = True

              ' The cache, history and ItemDeleted event are updated only if rows or files were
              ' actually removed.
              If hasDeleted Then
                CacheRemove(mediaId)

                ' The message names the recycle folder only when wantToRecycle is set and that
                ' path is not empty.
                If writeHistory Then LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.Deleted, mediaId, "", If(Not wantToRecycle OrElse recyclePath = "", "", $"Recycled to: '{recyclePath}'"), EventItem.DirectoryEventStatusEnum.Success)

                RaiseEvent ActionEvent(Me, New MyriadMediaActionEventArgs(mediaId, MyriadMediaEventArgsBase.ActionFlags.ItemDeleted))
              End If

              If progItm IsNot Nothing Then
                progItm.Progress = 100.0#
                progItm.Success = ProgressItem.SuccessEnum.Success
              End If
              BRDebug.ExitMethod("Success")

              Return True
            Catch ex As Exception
              ' Failures outside the per-file handlers, including the row deletes, roll back
              ' here. After the commit the item is already deleted, so a failure is only reported.
              If committed Then
                BRDebug.ReportError(String.Format("completing the delete of media item {0}", mediaId), ex, silentMode)
                BRDebug.ExitMethod("Success")
                Return True
              End If
              tran.Rollback()

              If progItm IsNot Nothing Then
                progItm.Success = ProgressItem.SuccessEnum.Failed
              End If


              BRDebug.ReportError(String.Format("deleting media item {0} from the Database", mediaId), ex, silentMode)
              BRDebug.ExitMethod("failed to delete item")
              Return False
            End Try
          End Using
        End Using
      End Using
    Catch ex As Exception
      '-----------------------------------------------------------
      '  Cant get a database connection
      '-----------------------------------------------------------
      BRDebug.ReportError(String.Format("getting a connection to the database to delete media item {0}", mediaId), ex, silentMode)
      BRDebug.ExitMethod("Failed")
      ' This also catches exceptions thrown while handling the inner errors.
      Return False

    End Try


  End Function

#End Region
End Class
