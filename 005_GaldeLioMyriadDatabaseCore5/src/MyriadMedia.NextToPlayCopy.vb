' These routines handle two jobs for media items. The first records which related info entry of a
' rotating item plays next. It raises PreviewActionEvent so a handler can cancel, updates matching
' cached items, then rewrites the InfoState flags in MediaInfos and raises ActionEvent. The second
' copies one media item onto another id. It checks the ids and permissions, deletes the
' destination, writes the source's data under the new id, copies advert lines and files, and
' deletes the destination again if the file copy fails. Progress goes to the first action of the
' supplied ProgressClass.
Imports HelperWpf
Imports GaldeLio.MyriadDatabaseCore5.LicensingEnums
Imports GaldeLio.MyriadDatabaseCore5.Sport
Imports GaldeLio.MyriadCore5
Imports System.Collections.Concurrent
Imports System.Threading.Tasks
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports GaldeLio.Common5
Imports GaldeLio.Directory5
Imports GaldeLio.HardwareServiceCore5
Imports GaldeLio.MyriadDatabaseCore5.Adverts
Imports GaldeLio.MyriadDatabaseCore5.Contacts
Imports GaldeLio.MyriadDatabaseCore5.CuePoints
Imports GaldeLio.MyriadDatabaseCore5.SharedAttributes
Imports GaldeLio.MyriadDatabaseCore5.LogsReports
Imports GaldeLio.MyriadDatabaseCore5.Marketing
Imports GaldeLio.MyriadDatabaseCore5.NotesAudit
Imports GaldeLio.MyriadDatabaseCore5.Productions
Imports GaldeLio.MyriadDatabaseCore5.Songs
Imports GaldeLio.MyriadDatabaseCore5.Spots
Imports GaldeLio.MyriadDatabaseCore5.Tasks
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadMediaEngineCore5.MediaItem
Imports GaldeLio.Multimedia5

Partial Public Class MyriadMedia
  Implements IMedia


#Region "Next To Play"

  ''' <summary>
  ''' Write the Next To Play index to the database
  ''' </summary>
  Async Function WriteMediaListItemNextToPlayAsync(mediaId As Integer, nextToPlayIndex As Integer, silentMode As Boolean) As Task(Of Boolean)
    Dim MethodParams As String = $"mediaId {mediaId}, nextToPlayIndex {nextToPlayIndex}, silentMode {silentMode}"
    EnterMethod(DebugMode.Verbose, MethodParams)

    ' The same args object later builds the ActionEvent args, so listeners of both events see the
    ' same id, flag and index.
    Dim PreviewArgs1 As New MyriadMediaPreviewActionEventArgs(mediaId, MyriadMediaEventArgsBase.ActionFlags.RotatingItemNextToPlayChanged) With {.ParamValue = nextToPlayIndex}

    RaiseEvent PreviewActionEvent(Me, PreviewArgs1)
    ' Return (Nothing) in a Task(Of Boolean) yields False, because that is the default Boolean
    ' value.
    If PreviewArgs1.Cancel Then
      ExitMethod("Cancelled by PreviewEvent")
      Return (Nothing)
    End If

    ' Cache keys are pairs, and an entry matches when either part equals mediaId. The cache is
    ' changed before the database write, so the cached index holds the new value even if the write
    ' below fails.
    Dim ReadItemCacheLocal = From kvp In _ReadItemCache
                             Where kvp.Key.Item1 = mediaId _
                                OrElse kvp.Key.Item2 = mediaId
    ' ToList fixes the matching entries into a list before the loop sets the index on each one.
    For Each kvp In ReadItemCacheLocal.ToList
      If kvp.Value.MediaItem IsNot Nothing Then kvp.Value.MediaItem.SelectedRelatedMediaItemIndex = nextToPlayIndex
    Next

    Try
      Using c = Await _MyriadDatabase.GetNewDbConnectionAsync(False).ConfigureAwait(False)
        ' The chosen index gets state 1 and every other index of the item gets 0. The WHERE clause
        ' only touches rows whose state really changes. For example, with indexes 0, 1 and 2
        ' holding states 1, 0 and 0, choosing 2 updates rows 0 and 2, so rowsAffected is 2.
        ' Choosing an index that is already set updates nothing but still returns True. An index
        ' with no row clears all flags.
        Dim CmdText = "UPDATE MediaInfos
SET InfoState =(CASE 
  WHEN (InfoIndex=@infoIndex) THEN 
    1
  ELSE
    0
  END)
WHERE ((MediaId=@mediaId) 
 AND ((InfoIndex=@infoIndex AND InfoState<>1) 
 OR (InfoIndex<>@infoIndex AND InfoState<>0))
)"


        Using Cmd = New SqlClient.SqlCommand(CmdText, c)
          Cmd.Parameters.AddWithValue("@mediaId", mediaId)
          Cmd.Parameters.AddWithValue("@infoIndex", nextToPlayIndex)

          Try
            Dim rowsAffected = Await DatabaseFn.ExecuteNonQueryRetryAsync(Cmd, 5, 250).ConfigureAwait(False)

            ' The event is raised only when the update finished without an exception.
            RaiseEvent ActionEvent(Me, New MyriadMediaActionEventArgs(PreviewArgs1))

            ExitMethod($"updated {rowsAffected} rows")
            Return (True)
          Catch ex As Exception
            ReportError($"updating the 'next to play' information for the rotating Media item '{mediaId}'", ex, silentMode)
            Return (False)
          End Try
        End Using
      End Using
    Catch ex As Exception
      ' This outer handler covers failures to get or open the connection.
      ReportError("opening a connection to the database to update the Rotating Item Next To Play information", ex, silentMode)
      ExitMethod("failed")
      Return (False)
    End Try


  End Function

#End Region
#Region "Copy"

  Public Async Function CopyItemAsync(sourceMediaId As Integer, destMediaId As Integer, progress As ProgressClass, silentMode As Boolean) As Task(Of Boolean)
    Dim MethodParams As String = $"Source: {sourceMediaId}, Dest:{destMediaId}"
    EnterMethod(MethodParams)

    ' Each guard below returns False without touching either item.
    If Not IsMediaIdValid(sourceMediaId) Then
      ExitMethod($"Invalid Source MediaId")
      Return (Nothing)
    End If

    If Not IsMediaIdValid(destMediaId) Then
      ExitMethod($"Invalid Dest MediaId")
      Return (Nothing)
    End If

    ' A self-copy has to be stopped here, because the destination delete further on would
    ' otherwise remove the source.
    If sourceMediaId.Equals(destMediaId) Then
      If Not silentMode Then
        TopMostMessageBox.Show($"You cannot copy a Media item onto itself", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
      End If

      ExitMethod("copy to self")
      Return (Nothing)
    End If

    ' Only the destination's edit rights are checked, and a refusal is written to the history log.
    If Not DbCoreShared.CanEditMediaItem(destMediaId, _MyriadDatabase.CurrentUser, silentMode) Then
      LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.Copied, sourceMediaId.ToString, destMediaId.ToString, "No permissions to edit destination item", EventItem.DirectoryEventStatusEnum.Failed)
      ExitMethod("No permissions to destination mediaId")
      Return (Nothing)
    End If

    'for the actions progress
    Dim Action1 As ProgressItem = Nothing
    ' Progress reuses the first existing action, or adds one if there is none. Action1 stays
    ' Nothing when no progress object is given, so later uses check it first.
    If progress IsNot Nothing Then
      Action1 = progress.Actions.FirstOrDefault
      If Action1 Is Nothing Then
        Action1 = New ProgressItem
        progress.AddAction(Action1)
      End If
      Action1.Caption = "Copying files"
    End If

    Dim SourceMediaItem = ReadEntireItem(sourceMediaId, silentMode)
    If SourceMediaItem Is Nothing Then
      LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.Copied, sourceMediaId.ToString, destMediaId.ToString, "Source item not found", EventItem.DirectoryEventStatusEnum.Failed)
      ExitMethod("No Source Media item found")
      Return (Nothing)
    End If

    Dim SourceAdvert As Adverts.Advert = Nothing
    If SourceMediaItem.ItemType = MediaItemTypes.Advert Then
      ' Advert data is read on its own and tied to the source item, so its lines can be written
      ' against the destination later.
      SourceAdvert = Await MyriadDatabase.AdvertsStorage.ReadAdvertAsync(sourceMediaId, Nothing, False, silentMode)
      If SourceAdvert IsNot Nothing Then
        SourceAdvert.MediaItem = SourceMediaItem
      End If
    End If


    'make sure there is something to copy
    If SourceMediaItem.TotalLength < TimeSpan.Zero Then
      ' This branch runs only for a negative TotalLength; a zero length carries on to the copy.
      LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.Copied, sourceMediaId.ToString, destMediaId.ToString, "Source item is empty", EventItem.DirectoryEventStatusEnum.Failed)
      If Not silentMode Then
        TopMostMessageBox.Show($"Media item {sourceMediaId} is empty so cannot be copied to {destMediaId}", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
      End If
      ExitMethod("Source media item is empty")
      Return (Nothing)
    End If


    ' The existing destination is removed before anything is written, so any failure after this
    ' point leaves the destination without its earlier content.
    Dim DeleteResult = Await _MyriadDatabase.Media.DeleteItemAsync(destMediaId, Nothing, silentMode)
    If Not DeleteResult Then
      LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.Copied, sourceMediaId.ToString, destMediaId.ToString, "Couldn't delete destination", EventItem.DirectoryEventStatusEnum.Failed)
      ExitMethod($"Failed to delete any existing item")
      Return (Nothing)
    End If

    ' The file list is taken while the item still carries the source id, since MediaId is switched
    ' to the destination just below.
    Dim SourceFiles = GetMediaItemFiles(sourceMediaId, , True)

    With SourceMediaItem
      .MediaId = destMediaId

      If Not String.IsNullOrWhiteSpace(.MediaLocation) Then
        Try
          ' Only the file name of the source location is kept, and an exception from GetFileName
          ' leaves OriginalMediaLocation unchanged.
          .OriginalMediaLocation = Path.GetFileName(.MediaLocation)
        Catch ex As Exception
          'nevermind
        End Try

      End If
      ' The extension still comes from the source location at this point. A source ending in
      ' ".wav" therefore gets the destination base path and file title plus ".wav".
      .MediaLocation = GetMediaItemBasePath(destMediaId) & "\" & GetMediaItemFileTitle(destMediaId) & Path.GetExtension(.MediaLocation())

      .CheckContentExists()
      .CreatedDateTime = DateTime.Now

      ' When external references must be unique, a non-empty reference is cleared so the copy does
      ' not repeat the source's value.
      If MyriadDatabase.DatabaseSettings.Media.ExternalReferencesMustBeUnique Then
        If .ExternalReference > "" Then .ExternalReference = Nothing
      End If

    End With

    Dim WriteFlags As WriteMediaItemFlags = WriteMediaItemFlags.None
    If silentMode Then WriteFlags = (WriteFlags Or WriteMediaItemFlags.SilentMode)

    ' The item goes out with full additional info under the destination id, creating the
    ' destination record from the source data.
    Dim Result = WriteItem(SourceMediaItem, MediaItem.AdditionalInfoEnum.Full, WriteFlags)
    If Not Result Then
      LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.Copied, sourceMediaId.ToString, destMediaId.ToString, "Failed to write to destination item", EventItem.DirectoryEventStatusEnum.Failed)

      ExitMethod("Failed to write dest item")
      Return (Nothing)
    End If

    If SourceAdvert IsNot Nothing Then
      ' Line references are set to zero so the lines are stored as new lines for the destination
      ' and not matched to the source's lines.
      For Each Line In SourceAdvert.Lines
        Line.Reference = 0
      Next
      Result = Await MyriadDatabase.AdvertsStorage.WriteAdvertLinesAsync(SourceMediaItem, SourceAdvert.Lines, silentMode)
    End If


    Dim SourceBasePath = GetMediaItemBasePath(sourceMediaId)
    ' A backslash is added to non-empty base paths so CopyItemFiles gets folder prefixes it can
    ' join to file titles.
    If SourceBasePath > "" AndAlso Not SourceBasePath.EndsWith("\") Then SourceBasePath &= "\"
    Dim DestBasePath = GetMediaItemBasePath(destMediaId)
    If DestBasePath > "" AndAlso Not DestBasePath.EndsWith("\") Then DestBasePath &= "\"

    ' With no source files, the file copy is skipped and the copy still counts as a success.
    If SourceFiles IsNot Nothing AndAlso SourceFiles.Count > 0 Then
      Dim SourceFileTitle = GetMediaItemFileTitle(sourceMediaId)
      Dim DestFileTitle = GetMediaItemFileTitle(destMediaId)

      'there ARE files so start copy
      If Not Await Task.Run(Function()
                              'if is one is a URL and another is on a LAN then it can be abandoned here
                              If (SourceBasePath Like "http://*" OrElse SourceBasePath Like "https://*") = False Then
                                'can't do these checks on a URL (won't connect to the folder)
                                ' For a source not matched as a URL, the destination folder must be reachable,
                                ' otherwise the copy is abandoned.
                                If Not IO.Directory.Exists(DestBasePath) Then Return False
                              End If

                              ' The file copy runs on a worker thread, with copyAllFiles set so
                              ' all of the item's files are included.
                              If Not CopyItemFiles(SourceBasePath, DestBasePath, SourceFileTitle, DestFileTitle, silentMode, Action1, copyAllFiles:=True) Then Return False
                              Return True
                            End Function) Then
        'Delete the destination file if it was created AND NOTHING ELSE
        If Action1 IsNot Nothing Then Action1.Success = ProgressItem.SuccessEnum.Failed
        ' The newly written destination is deleted, so a failed file copy leaves no half-copied
        ' item behind, and the method returns False.
        Dim DeleteResult1 = Await DeleteItemAsync(destMediaId, Nothing, silentMode)
        ExitMethod("Failed to create destination file folder")
        Return (Nothing)
      End If
    End If

    LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.Copied, sourceMediaId.ToString, destMediaId.ToString, "", EventItem.DirectoryEventStatusEnum.Success)

    ' The event is keyed by the source id. ParamValue carries the destination id, and ParamObject
    ' holds the item, which now bears the destination id.
    RaiseEvent ActionEvent(Me, New MyriadMediaActionEventArgs(sourceMediaId, MyriadMediaEventArgsBase.ActionFlags.ItemCopied) With {.ParamValue = destMediaId, .ParamObject = SourceMediaItem})


    If Action1 IsNot Nothing Then Action1.Success = ProgressItem.SuccessEnum.Success

    ExitMethod("Success")
    Return (True)

  End Function

#End Region

End Class
