' Holds two commands of the media grid control: one replaces a media item's audio with a file the
' user picks, and one exports the selected item as a transport zip file. Both follow the same
' path. They record a usage metric and take the item selected in _AllViewModelItems. They ask for
' a file through a dialog and show a docked progress bar when AppCallback supplies one. The import
' or export then runs in _MyriadDatabase.Media on a background task, and afterwards the bar is
' released and the outcome is reported to the user.
Imports System.ComponentModel
Imports System.Windows
Imports GaldeLio.Common5
Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.MyriadMedia
Imports GaldeLio.Multimedia5
Imports GongSolutions.Wpf.DragDrop
Imports Microsoft.Win32

Partial Public Class MediaGridView
    Inherits System.Windows.Controls.UserControl
    Implements INotifyPropertyChanged
    Implements IViewTileEngine
    Implements IViewTileSmartInfoSource
    Implements IViewTileEditable
    Implements IViewTilePlayout
    Implements IViewTileQae
    Implements IViewTileDatabase
    Implements IViewTileStation
    Implements IViewTileHardware
    Implements IViewTileNotification
    Implements IViewTilePreferences
    Implements IJogable
    Implements IDropTarget

#Region "Replace Audio"
    ''' <summary>
    ''' Replaces the media item's audio with a file selected by the user
    ''' </summary>
    Private Async Sub ReplaceMediaAsync()
        'Track this function usage
        MetricsWatcher.TrackEvent("ImportFile",
            New Dictionary(Of String, String) From {{"callerType", PlayoutCoreShared.GetDelegateCommandCallerType(New StackTrace).ToString}}, Nothing)

        Dim mic As MediaItemViewModel = Nothing
        ' The command needs a non-empty list with a selected item; otherwise it ends quietly
        ' before any dialog appears.
        If _AllViewModelItems Is Nothing OrElse _AllViewModelItems.Count = 0 Then
            Exit Sub
        Else
            mic = _AllViewModelItems.SelectedItem
            If mic Is Nothing Then Exit Sub
        End If

        'Ask the user which audio file to use for the replacement
        Dim ofdMainAudioFile As New Microsoft.Win32.OpenFileDialog
        ' The dialog allows exactly one existing file, so the import below always gets a single
        ' path that exists when chosen.
        With ofdMainAudioFile
            'Filter: Prompt user with available media files.
            .Filter = "All importable files|*.ogg;*.mp2;*.mp3;*.wav;*.wma;*.3g*;*.aac;*.adts;*.m4a;*.mp4|" &
                          "All audio files|*.ogg;*.mp2;*.mp3;*.wav;*.wma;*.3g*;*.aac;*.adts;*.m4a;*.mp4|" &
                          MultimediaApi.GetFormatFilter(AudioFormat.FormatTypeEnum.All, "|") &
                          "All Files|*.*"
            .FilterIndex = 0
            .Title = "Select a file to replace the media item's audio:"
            .CheckFileExists = True
            .Multiselect = False
            .DefaultExt = ""
            .FileName = ""
        End With 'ofdMainAudioFile
        ' Cancelling the dialog (False) ends the command before any progress bar or database work.
        If ofdMainAudioFile.ShowDialog <> True Then Exit Sub

        ' The bar is optional: with no AppCallback, or when none is granted, dpb stays Nothing and
        ' the import runs without progress display.
        Dim dpb As ProgressClass = Nothing
        If AppCallback IsNot Nothing Then
            dpb = AppCallback.RequestDockedProgressBar(Me, IAppCallback.RequestProgressBarStyleEnum.MultiLine)
            If dpb IsNot Nothing Then
                dpb.MultiLineCaption = "Replacing..."
                AppCallback.DisplayDockedProgressBar(Me, dpb)
            End If
        End If

        ' The item is read fresh from the database by id rather than taken from the view model. A
        ' missing item ends the command the same way as answering No, and the default button is
        ' No.
        Dim mediaItem = _MyriadDatabase.Media.ReadItem(mic.MediaId, False)
        If mediaItem Is Nothing OrElse MessageBox.Show(
            $"Are you sure you want to replace the audio for '{mediaItem.ToString}' with the audio from '{ofdMainAudioFile.FileName}'?",
            ___BRGeneral.GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then
            ' The progress bar is already on screen at this point, so it must be handed back
            ' before leaving.
            If AppCallback IsNot Nothing Then AppCallback.ReleaseDockedProgressBar(Me, dpb)
            Exit Sub
        End If

        'Create new import parameters to replace the audio
        Dim paramsMain = New ImportMediaFileParams With {.Flags = ImportMediaFileParams.ImportFlags.SimpleImport}
        ' AutoTop is OR-ed onto SimpleImport only when the database media settings ask for it;
        ' otherwise the import stays a simple one.
        If _MyriadDatabase.DatabaseSettings.Media.ImportAudioAutoTop Then
            paramsMain.Flags = paramsMain.Flags Or ImportMediaFileParams.ImportFlags.AutoTop
        End If

        paramsMain.Progress = dpb
        ' The import runs on a thread-pool task so the UI thread stays free to repaint the
        ' progress bar. The dialog's file name is captured by the lambda.
        Dim resultMainFile As BooleanResult = Await Task.Run(Of BooleanResult)(Function() _MyriadDatabase.Media.ImportMediaFile(mediaItem, ofdMainAudioFile.FileName, paramsMain))
        Await Task.Delay(50)

        ' The bar is released after the import whatever its outcome, and before any message box
        ' appears.
        If AppCallback IsNot Nothing Then
            AppCallback.ReleaseDockedProgressBar(Me, dpb)
            dpb = Nothing
        End If

        'Display the final results
        If resultMainFile?.Result = True Then
            ' Shown only when the result exists and reports True. A failure whose message is
            ' empty, or a missing result, shows nothing.
            MessageBox.Show("The audio for the media item was successfully replaced.", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
        ElseIf resultMainFile?.FailOrExceptionMessage() > "" Then
            MessageBox.Show($"{resultMainFile.FailOrExceptionMessage}", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
        End If
    End Sub 'ReplaceMediaAsync

#End Region 'Replace Audio

#Region "Export Items"

    ''' <summary>
    ''' Export the selected MediaItem as a transport zip file
    ''' </summary>
    Private Async Sub ExportTransportFileAsync()
        'Track this function usage
        MetricsWatcher.TrackEvent("ExportTransportFile",
            New Dictionary(Of String, String) From {{"callerType", PlayoutCoreShared.GetDelegateCommandCallerType(New StackTrace).ToString}}, Nothing)

        ' Without a database or a selected item there is nothing to export.
        If _MyriadDatabase Is Nothing OrElse _AllViewModelItems Is Nothing OrElse _AllViewModelItems.Count = 0 Then Exit Sub
        Dim mic As MediaItemViewModel = _AllViewModelItems.SelectedItem
        ' Items with no playable content are skipped, since a transport file carries the item's
        ' audio.
        If mic Is Nothing OrElse mic.HasPlayableContent = False Then Exit Sub 'No audio; therefore don't offer file export option.

        'Select the destination transport file:
        Dim dlgSaveToFile = New SaveFileDialog
        dlgSaveToFile.Filter = "Transport zip Files|*.zip"
        'Retrieves mediaitems's Titles/Captions but for now not SerialNos as importing a file from a serial no
        'supplier is not supported, so it would be hard/impossible to find the original file (though still possible)
        Dim suggestedTransportFiletitle As String = _MyriadDatabase.DatabaseSettings.Media.GetExportFiletitle(mic.MediaItem, "")
        ' The file name is suggested from the database's export naming settings for this media
        ' item, with ".zip" added.
        dlgSaveToFile.FileName = suggestedTransportFiletitle & ".zip"
        dlgSaveToFile.DefaultExt = "zip"
        dlgSaveToFile.FilterIndex = 0 'The default file type is a transport zip
        dlgSaveToFile.Title = "Export a Transport File"
        dlgSaveToFile.OverwritePrompt = True
        dlgSaveToFile.CheckPathExists = True
        Try
            ' The dialog is owned by the window hosting this control. If showing it throws, the
            ' error is reported and the export is abandoned.
            If dlgSaveToFile.ShowDialog(Window.GetWindow(Me)) <> True Then Exit Sub
        Catch ex As Exception
            ___BRDebug.ReportError("displaying the 'Save as' dialog window to determine the location to Export the transport file to ", ex, False)
            Exit Sub
        End Try
        Try
            ' OverwritePrompt has already asked the user, so an existing file at the target is
            ' removed first. Any failure to delete it is ignored and the export still goes ahead.
            If IO.File.Exists(dlgSaveToFile.FileName) Then
                IO.File.Delete(dlgSaveToFile.FileName)
            End If
        Catch ex As Exception
        End Try

        Dim dpb As ProgressClass = Nothing
        If AppCallback IsNot Nothing Then
            dpb = AppCallback.RequestDockedProgressBar(Me, IAppCallback.RequestProgressBarStyleEnum.MultiLine)
            If dpb IsNot Nothing Then
                dpb.MultiLineCaption = "Exporting..."
                AppCallback.DisplayDockedProgressBar(Me, dpb)
            End If
        End If

        'Export the existing Main file:
        Dim paramsMain = New ExportTransportFileParams              'AudioFormat=Nothing will export the file without re-sampling
        ' When the settings enable a fixed export format, that format is passed on; otherwise the
        ' file keeps its stored format.
        paramsMain.AudioFormat = If(_MyriadDatabase.DatabaseSettings.Media.UseExportTransportFileFormat,
                                    _MyriadDatabase.DatabaseSettings.Media.ExportTransportFileAudioFormat,
                                    Nothing)
        paramsMain.Progress = dpb
        ' Runs on a background task like the import. The awaited value is just True or False, so
        ' no failure text is shown here.
        Dim resultMainFile As Boolean = Await Task.Run(Of Boolean)(Function() _MyriadDatabase.Media.ExportTransportFileAsync(mic.MediaId, dlgSaveToFile.FileName, paramsMain))
        Await Task.Delay(500)

        ' The bar is released after the wait whether or not the export succeeded.
        If AppCallback IsNot Nothing Then
            AppCallback.ReleaseDockedProgressBar(Me, dpb)
            dpb = Nothing
        End If

        'If the export was successful ask if the export folder must be opened to show the new exported file(s):
        If resultMainFile = True Then
            ' The null-conditional chain means a missing user, preferences or media-item
            ' preferences skips the question. It is asked only when the preference is exactly
            ' True.
            If _CurrentUser?.Preferences?.MediaItems?.PromptShowInExplorerAfterExport = True Then
                Dim strFileLocations = $"Your item has been exported to '{dlgSaveToFile.FileName}',{vbNewLine & vbNewLine}Do you want to see it in Explorer?"
                If MessageBox.Show(strFileLocations, ___BRGeneral.GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes Then
                    Try
                        ' Explorer's "/select," switch opens the containing folder with the new
                        ' file highlighted; the path is quoted so spaces survive. Failure to start
                        ' Explorer is silently ignored.
                        System.Diagnostics.Process.Start("explorer.exe", "/select,""" & dlgSaveToFile.FileName & """")
                    Catch ex As Exception

                    End Try
                End If
            End If 'PromptShowInExplorerAfterExport
        End If 'resultMainFile=true
    End Sub 'ExportTransportFileAsync

#End Region 'Export to transport

End Class
