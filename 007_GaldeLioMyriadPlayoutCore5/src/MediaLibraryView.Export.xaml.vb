' Exports the media item selected in the library view, either as a zip transport file or as an
' audio file in a format the user picks. Both handlers follow the same path. They check the view
' model and the selection, ask for a target path with a save dialog and delete any file already
' there. They then show a docked progress bar through AppCallback, run the database export on a
' thread-pool task, release the bar and may offer to show the result in Explorer. The media export
' also fills in a missing audio format from the source file and lets the user tune a copy of it
' before exporting.
Imports Microsoft.Win32
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Extensions
Imports GaldeLio.MyriadDatabaseCore5.Extensions
Imports GaldeLio.MyriadDatabaseCore5
Imports System.ComponentModel
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.Multimedia5.Extensions
Imports GaldeLio.Multimedia5
Imports ___BRDebug
Imports ___BRGeneral
Imports System.Windows.Automation
Imports System.Threading.Tasks

Partial Public Class MediaLibraryView
    Inherits UserControl
    Implements INotifyPropertyChanged
    Implements IViewTileEngine
    Implements IViewTileSmartInfoSource
    Implements IViewTileEditable
    Implements IViewTilePlayout
    Implements IViewTileQae
    Implements IViewTileDatabase
    Implements IViewTileDatabaseBasic
    Implements IViewTileStation
    Implements IViewTileHardware
    Implements IViewTilePreferences
    Implements IViewTileNotification

#Region "File Export"


    Private Async Sub ExportTransportFileAsync()
        ' The caller type comes from the current stack trace, so the metric records which command
        ' route started the export.
        Dim callerType = PlayoutCoreShared.GetDelegateCommandCallerType(New StackTrace)
        Dim properties = New Dictionary(Of String, String) From {{"callerType", callerType.ToString}}
        ' The event is tracked before any guard, so attempts that return early are still counted.
        MetricsWatcher.TrackEvent("ExportTransportFile", properties, Nothing)

        ' The null-conditional also returns when the view model itself is Nothing, so the later
        ' direct _ViewModel accesses are covered.
        If _ViewModel?.MyriadMedia Is Nothing Then Return
        If _ViewModel.FilteredDisplayItems Is Nothing OrElse _ViewModel.FilteredDisplayItems.Count = 0 Then Return
        Dim selectedItem = _ViewModel.FilteredDisplayItems.SelectedItem
        ' Items without playable content are skipped silently, with no message.
        If selectedItem Is Nothing OrElse Not selectedItem.HasPlayableContent Then Return
        Dim oSaveFileDialog As New SaveFileDialog

        oSaveFileDialog.Filter = "Transport zip Files|*.zip"
        ' The suggested name is the settings' export title for the item plus ".zip", e.g. a title
        ' of "Song" gives "Song.zip".
        Dim exportFiletitle = _ViewModel.MyriadDatabaseBasic.DatabaseSettings.Media.GetExportFiletitle(selectedItem.MediaItem, "")
        oSaveFileDialog.FileName = exportFiletitle & ".zip"

        oSaveFileDialog.DefaultExt = "zip"
        oSaveFileDialog.FilterIndex = 0
        oSaveFileDialog.Title = "Export a Transport File"
        oSaveFileDialog.OverwritePrompt = True
        oSaveFileDialog.CheckPathExists = True

        Try
            ' Cancelling returns False, so Not makes the condition true and the method leaves.
            ' Passing the owning window keeps the dialog modal to this view's window.
            If Not oSaveFileDialog.ShowDialog(Window.GetWindow(Me)) Then Exit Sub
        Catch ex As Exception
            ReportError("displaying the 'Save as' dialog window to determine the location to Export the transport file to ", ex, False)
            Exit Sub
        End Try

        Try
            ' The dialog has already confirmed the overwrite, so the old file is removed here. A
            ' failure is swallowed and left to surface from the export.
            If File.Exists(oSaveFileDialog.FileName) Then
                File.Delete(oSaveFileDialog.FileName)
            End If
        Catch ex As Exception
            ' do nothing, we will get an error in the export later if we already want to export BUT it was handle here !!
        End Try

        ' Progress stays Nothing when there is no AppCallback or it supplies no bar, and the
        ' export parameters then carry Nothing.
        Dim myProgress As ProgressClass = Nothing
        If AppCallback IsNot Nothing Then
            myProgress = AppCallback.RequestDockedProgressBar(Me, IAppCallback.RequestProgressBarStyleEnum.MultiLine)
            If myProgress IsNot Nothing Then
                myProgress.MultiLineCaption = "Exporting..."
                AppCallback.DisplayDockedProgressBar(Me, myProgress)
            End If
        End If

        ' A specific audio format is passed only when the settings enable a transport file format;
        ' otherwise Nothing is passed.
        Dim myParams = New MyriadMedia.ExportTransportFileParams With
            {
                .AudioFormat = If(_ViewModel.MyriadDatabaseBasic.DatabaseSettings.Media.UseExportTransportFileFormat,
                                _ViewModel.MyriadDatabaseBasic.DatabaseSettings.Media.ExportTransportFileAudioFormat,
                                Nothing),
                .Progress = myProgress
            }

        ' The export runs on the thread pool so the UI thread stays responsive. The Await resumes
        ' on the UI context, so the progress and dialog calls below run there. success holds the
        ' export's Boolean result.
        Dim success = Await Task.Run(Function() _
                                         MyriadDatabase.Media.ExportTransportFileAsync(selectedItem.MediaId, oSaveFileDialog.FileName, myParams))
        ' The half-second wait keeps the progress bar on screen briefly after the export ends.
        Await Task.Delay(500)

        If AppCallback IsNot Nothing Then
            ' The release mirrors the request above. It is called whenever AppCallback exists,
            ' even if no bar was handed out.
            AppCallback.ReleaseDockedProgressBar(Me, myProgress)
            myProgress = Nothing
        End If

        If success Then
            ' AndAlso short-circuits, so a disabled preference, or any Nothing link in the chain,
            ' skips the prompt. The prompt's default button is No.
            If _ViewModel?.CurrentUser?.Preferences?.MediaItems?.PromptShowInExplorerAfterExport _
             AndAlso MessageBox.Show($"Your item has been exported to '{oSaveFileDialog.FileName}',{vbCrLf}{vbCrLf}Do you want to see it in Explorer?",
                                    GetApplicationTitle(),
                                    MessageBoxButton.YesNo,
                                    MessageBoxImage.Question,
                                    MessageBoxResult.No) = MessageBoxResult.Yes _
             Then
                Try
                    ' "/select," opens Explorer with the file highlighted, and the path is quoted
                    ' so spaces survive.
                    Process.Start("explorer.exe", "/select,""" & oSaveFileDialog.FileName & """")
                Catch ex As Exception
                    ' ignore the exception since we are justy displaying it anyway and un important
                End Try
            End If
        End If
    End Sub


    Private Async Sub ExportMediaFileAsync()

        ' Here the metric is sent only after the export runs, with the format added, so early
        ' returns are not tracked.
        Dim callerType = PlayoutCoreShared.GetDelegateCommandCallerType(New StackTrace)
        Dim properties = New Dictionary(Of String, String) From {{"callerType", callerType.ToString}}

        If _ViewModel?.MyriadMedia Is Nothing Then Return
        If _ViewModel.FilteredDisplayItems Is Nothing OrElse _ViewModel.FilteredDisplayItems.Count = 0 Then Return
        Dim selectedItem = _ViewModel.FilteredDisplayItems.SelectedItem
        If selectedItem Is Nothing Then Return
        Dim myMediaItem = selectedItem.MediaItem

        ' Items with zero or negative total length are rejected before any dialog appears.
        If myMediaItem.TotalLength <= TimeSpan.Zero Then
            MessageBox.Show("There is no media to export!", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return
        End If

        ' we can only export audio files for now
        Select Case myMediaItem.ContentType
            ' The AudioFile case is empty so execution carries on past End Select, and every other
            ' content type returns with a message.
            Case MediaItem.ContentTypesEnum.AudioFile
            Case Else
                MessageBox.Show("You can currently only export Audio items", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Return
        End Select

        ' fetch a file name
        Dim myAudioFormat As AudioFormat
        Dim myExportFilename As String

        If myMediaItem.AudioFormat Is Nothing Then
            ' The format read from the source file is stored back on the item, so a later export
            ' of the same item skips this read.
            myMediaItem.AudioFormat = AudioFormat.ReadFromAudioFile(myMediaItem.MediaLocation)
            If myMediaItem.AudioFormat Is Nothing Then
                MessageBox.Show("The audio format could not be read from the file!", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Exit Sub
            End If
        End If

        Dim oSaveFileDialog As New SaveFileDialog
        ' The suggestion keeps the source extension, e.g. title "Song" with a location ending
        ' ".wav" gives "Song.wav".
        myExportFilename = _ViewModel.MyriadDatabaseBasic.DatabaseSettings.Media.GetExportFiletitle(selectedItem.MediaItem, "") &
                           IO.Path.GetExtension(myMediaItem.MediaLocation)
        With oSaveFileDialog
            ' The filter covers WAV and MP3 through the combined flag. A trailing "|" is trimmed
            ' because the dialog rejects a filter string whose parts are not paired.
            Dim myFilter = MultimediaApi.GetFormatFilter(AudioFormat.FormatTypeEnum.Wav Or AudioFormat.FormatTypeEnum.Mp3, "|")
            If Right(myFilter, 1) = "|" Then
                myFilter = myFilter.Remove(myFilter.Count - 1)
            End If
            .Filter = myFilter
            .FilterIndex = 0
            .FileName = myExportFilename
            .Title = "Export media File"
            .OverwritePrompt = True
            .CheckPathExists = True

            Try
                If Not .ShowDialog(Window.GetWindow(Me)) Then Exit Sub
            Catch ex As Exception
                ReportError("displaying the 'Save as' dialog window to determine the location to Export the transport file to ", ex, False)
                Exit Sub
            End Try

            myExportFilename = .FileName
        End With

        ' The target format comes from the chosen extension, and an unrecognised extension ends
        ' the export silently.
        Dim myFormatType = AudioFormat.GetAudioFormatTypeFromFileExtension(myExportFilename)
        If myFormatType = AudioFormat.FormatTypeEnum.None Then Exit Sub

        ' create a copy of the original format the file last had but with a new export file format
        Dim myExportAudioFormat As AudioFormat
        ' Working on a copy keeps the item's stored format unchanged when the chooser edits it.
        myExportAudioFormat = myMediaItem.AudioFormat.GetCopy
        myExportAudioFormat.FormatType = myFormatType
        Select Case myExportAudioFormat.FormatType
            Case AudioFormat.FormatTypeEnum.Mp3,
                 AudioFormat.FormatTypeEnum.Mp2
                ' MP3 and MP2 default to 320 and MfCompatible to 256, while other types keep the
                ' bit rate copied from the source.
                myExportAudioFormat.BitRate = 320

            Case AudioFormat.FormatTypeEnum.MfCompatible
                myExportAudioFormat.BitRate = 256
        End Select

        ' Cancelling the chooser leaves before anything on disk is touched.
        If Not myExportAudioFormat.ShowFormatChooser(Window.GetWindow(Me), myFormatType, AudioFormat.FormatChooserSectionEnum.FF_ALL) Then Exit Sub

        Try
            ' The existing file goes only once the export is sure to run.
            If File.Exists(myExportFilename) Then
                File.Delete(myExportFilename)
            End If
        Catch ex As Exception
            ' Unlike the transport export, a failed delete is reported and stops the export.
            ReportError($"deleting the existing file '{myExportFilename}'", ex, False)
            Exit Sub
        End Try

        ' from here on, myExportFilename is assumed to be safe

        Dim myParams = New MyriadMedia.ExportFileParams With
            {
                .AudioFormat = myExportAudioFormat
            }

        Dim myProgress As ProgressClass = Nothing

        If AppCallback IsNot Nothing Then
            myProgress = AppCallback.RequestDockedProgressBar(Me, IAppCallback.RequestProgressBarStyleEnum.MultiLine)
            If myProgress IsNot Nothing Then
                myProgress.MultiLineCaption = "Exporting..."
                AppCallback.DisplayDockedProgressBar(Me, myProgress)
            End If
        End If

        ' The progress bar is attached here because the parameters were built before it was
        ' requested.
        myParams.Progress = myProgress

        Dim success = Await Task.Run(Function() _
                                         MyriadDatabase.Media.ExportMediaFile(selectedItem.MediaId, myExportFilename, myParams))
        Await Task.Delay(500)

        ' The same properties dictionary from the start of the method gets an extra "exportFormat"
        ' entry holding the chosen format.
        properties("exportFormat") = myExportAudioFormat.ToString()
        MetricsWatcher.TrackEvent("ExportMediaFile", properties, Nothing)

        If AppCallback IsNot Nothing Then
            AppCallback.ReleaseDockedProgressBar(Me, myProgress)
            myProgress = Nothing
        End If

        If success Then
            ' if we give the user the option then open the window to the item
            If _ViewModel?.CurrentUser?.Preferences?.MediaItems?.PromptShowInExplorerAfterExport _
             AndAlso MessageBox.Show($"Your item has been exported to '{myExportFilename}',{vbCrLf}{vbCrLf}Do you want to see it in Explorer?",
                                    GetApplicationTitle(),
                                    MessageBoxButton.YesNo,
                                    MessageBoxImage.Question,
                                    MessageBoxResult.No) = MessageBoxResult.Yes _
            Then
                Try
                    ' Any failure to start Explorer is ignored, since the export itself has
                    ' already succeeded.
                    Process.Start("explorer.exe", "/select,""" & myExportFilename & """")
                Catch ex As Exception
                    ' ignnore the exception since we are justy displaying it anyway and un important
                End Try
            End If
        End If
    End Sub

#End Region

End Class
