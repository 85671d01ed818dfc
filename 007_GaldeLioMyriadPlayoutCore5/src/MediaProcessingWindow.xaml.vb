' Builds a list of per-media processing actions (normalising, peak file generation, auto-extro and
' writing metadata into the file) from the supplied parameters, then runs them one at a time on
' background tasks while showing each action's status, progress and a final summary. ListActions
' turns the parameters into the ProcessingItems collection and marks any action that cannot apply
' as Skipped. DoProcessingAsync binds each remaining action to its worker method and runs the
' actions in list order, updating the shared Progress object as it goes. The _IsProcessing flag
' and the _event handle, which is reset and set around each run, coordinate cancellation from the
' OK button and stop the window from closing mid-run. Results can be copied to the clipboard or
' exported as a CSV file.
Option Explicit On

Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports GaldeLio.Common5
Imports GaldeLio.Multimedia5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5

''' <summary>
''' Mass Media Processing Window
''' </summary>
Partial Public Class MediaProcessingWindow
    Implements INotifyPropertyChanged, IDisposable

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' Used to reread media items, look up normalisation settings from media ranges, read the
    ''' auto-extro threshold and save results.
    ''' </summary>
    Private _myriadDatabase As MyriadDatabase

    ''' <summary>
    ''' Starts signalled. DoProcessingAsync resets it when a run begins and sets it only after the
    ''' summary message is dismissed, so a non-signalled state means a run is active or still
    ''' unwinding after a cancel.
    ''' </summary>
    Private _event As New System.Threading.ManualResetEvent(True)
    ''' <summary>
    ''' Created afresh at the start of each run with tag copying on. NormaliseMedia sets its
    ''' DestinationFormat for each item just before copying.
    ''' </summary>
    Private _CopyAudioFileParams As CopyAudioFile.CopyAudioFileParams

    ''' <summary>
    ''' While true, the processing loop does not scroll the list to the current action, so the list
    ''' is not moved under the user's pointer.
    ''' </summary>
    Private _mouseInListView As Boolean
    ''' <summary>
    ''' Set when the user cancels a run and cleared when a new run starts. Only when it is set does
    ''' the summary include a cancelled count.
    ''' </summary>
    Private _cancelled As Boolean

    Public Sub New(params As MassMediaProcessingParams, myriadDatabase As MyriadDatabase)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _myriadDatabase = myriadDatabase

        ' Assigning the property rather than the field builds the action list through ListActions.
        ' This works from the constructor because VB runs the export command's field initialiser
        ' before the constructor body, so the ProcessingItems setter can raise CanExecuteChanged
        ' on it.
        Me.ProcessingParams = params


    End Sub

    ''' <summary>
    ''' Produces one item for each enabled action on each media item, then replaces ProcessingItems
    ''' with the whole new list. Any statuses from an earlier run are discarded.
    ''' </summary>
    Private Sub ListActions()

        Dim allList As New List(Of MassMediaProcessingItem)

        For index = 0 To Me.ProcessingParams.Items.Count - 1

            Dim mms = Me.ProcessingParams.Items(index)

            Dim media = mms.MediaItem
            ' Refreshes ContentExists, which each enabled action below checks.
            media.CheckContentExists()

            If Me.ProcessingParams.NormaliseMedia Then
                Dim pi As New MassMediaProcessingItem
                pi.MediaItem = media
                pi.Action = MassMediaProcessingItem.ProcessActionEnum.Normalise
                ' Each enabled action gets an item even when it cannot run. Non-audio or missing
                ' content is marked Skipped with a reason, so it stays visible in the list and the
                ' export, but OkButton_Click and DoProcessingAsync pass over it.
                If media.ContentType <> MediaItem.ContentTypesEnum.AudioFile Then
                    pi.Status = MassMediaProcessingItem.ProcessStatusEnum.Skipped
                    pi.ResultDescription = "Media will not normalise - not an audio file"
                ElseIf media.ContentExists <> MediaItem.ContentExistsEnum.Yes Then
                    pi.Status = MassMediaProcessingItem.ProcessStatusEnum.Skipped
                    pi.ResultDescription = "Media will not normalise - media not found"
                End If
                allList.Add(pi)
            End If

            If Me.ProcessingParams.GeneratePeakFiles Then
                Dim pi As New MassMediaProcessingItem
                pi.MediaItem = media
                pi.Action = MassMediaProcessingItem.ProcessActionEnum.GeneratePeakFile
                If media.ContentType <> MediaItem.ContentTypesEnum.AudioFile Then
                    pi.Status = MassMediaProcessingItem.ProcessStatusEnum.Skipped
                    pi.ResultDescription = "Cannot generate peak file - not an audio file"
                ElseIf media.ContentExists <> MediaItem.ContentExistsEnum.Yes Then
                    pi.Status = MassMediaProcessingItem.ProcessStatusEnum.Skipped
                    pi.ResultDescription = "Cannot generate peak file - media not found"
                End If
                allList.Add(pi)
            End If

            If Me.ProcessingParams.AutoExtro Then
                Dim pi As New MassMediaProcessingItem
                pi.MediaItem = media
                pi.Action = MassMediaProcessingItem.ProcessActionEnum.AutoExtro
                If media.ContentType <> MediaItem.ContentTypesEnum.AudioFile Then
                    pi.Status = MassMediaProcessingItem.ProcessStatusEnum.Skipped
                    pi.ResultDescription = "Cannot Auto-Extro - not an audio file"
                ElseIf media.ContentExists <> MediaItem.ContentExistsEnum.Yes Then
                    pi.Status = MassMediaProcessingItem.ProcessStatusEnum.Skipped
                    pi.ResultDescription = "Cannot Auto-Extro - media not found"
                End If
                allList.Add(pi)
            End If

            If Me.ProcessingParams.WriteMetadataToFile Then
                Dim pi As New MassMediaProcessingItem
                pi.MediaItem = media
                pi.Action = MassMediaProcessingItem.ProcessActionEnum.WriteFileMetadata
                If media.ContentType <> MediaItem.ContentTypesEnum.AudioFile Then
                    pi.Status = MassMediaProcessingItem.ProcessStatusEnum.Skipped
                    pi.ResultDescription = "Cannot update file metadata - not an audio file"
                ElseIf media.ContentExists <> MediaItem.ContentExistsEnum.Yes Then
                    pi.Status = MassMediaProcessingItem.ProcessStatusEnum.Skipped
                    pi.ResultDescription = "Cannot update file metadata - media not found"
                End If
                allList.Add(pi)
            End If

        Next

        ' Sorting by MediaId and then by the Action enum's value keeps each media's actions
        ' together. For example, two media items with normalising and peak files enabled give four
        ' items, and both actions for the lower Id come first.
        Me.ProcessingItems = New TrulyObservableCollection(Of MassMediaProcessingItem)(From i In allList Order By i.MediaItem.MediaId, i.Action)

    End Sub
    ''' <summary>
    ''' Declared WithEvents so that any property change on the parameters rebuilds the list through
    ''' _ProcessingParams_PropertyChanged.
    ''' </summary>
    Private WithEvents _ProcessingParams As MassMediaProcessingParams
    Public Property ProcessingParams As MassMediaProcessingParams
        Get
            Return _ProcessingParams
        End Get
        Set(value As MassMediaProcessingParams)
            ' Every assignment rebuilds the list, even when the same parameters object is assigned
            ' again.
            _ProcessingParams = value
            Me.NotifyPropertyChanged("ProcessingParams")
            Me.ListActions()

        End Set
    End Property

    Private _IsProcessing As Boolean
    Public Property IsProcessing As Boolean
        Get
            Return Me._IsProcessing
        End Get
        Set(value As Boolean)
            ' Notifies only on a real change. The cancel path in OkButton_Click writes the field
            ' directly from a background task and raises this notification itself afterwards on
            ' the UI thread.
            If Not Me._IsProcessing.Equals(value) Then
                Me._IsProcessing = value
                Me.NotifyPropertyChanged("IsProcessing")
            End If
        End Set
    End Property

    Private _ProcessingItems As TrulyObservableCollection(Of MassMediaProcessingItem)
    Public Property ProcessingItems() As TrulyObservableCollection(Of MassMediaProcessingItem)
        Get
            Return Me._ProcessingItems
        End Get
        Set(value As TrulyObservableCollection(Of MassMediaProcessingItem))
            ' Raising CanExecuteChanged makes the export command re-run CanExportCsv, so export
            ' becomes available once the list has at least one item.
            If Me._ProcessingItems Is Nothing OrElse Not Me._ProcessingItems.Equals(value) Then
                Me._ProcessingItems = value
                Me.NotifyPropertyChanged("ProcessingItems")
                Me.ExportCsvCommand.RaiseCanExecuteChanged()
            End If
        End Set
    End Property

    Private _Progress As New ProgressClass
    Public Property Progress() As ProgressClass
        Get
            Return Me._Progress
        End Get
        Set(value As ProgressClass)
            If Me._Progress Is Nothing OrElse Not Me._Progress.Equals(value) Then
                Me._Progress = value
                Me.NotifyPropertyChanged("Progress")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Set to "Cancel" by DoProcessingAsync while a run is active, and set back when the run ends
    ''' or is cancelled.
    ''' </summary>
    Private _OkButtonCaption As String = "Start Processing Media"
    Public Property OkButtonCaption As String
        Get
            Return Me._OkButtonCaption
        End Get
        Set(value As String)
            If Me._OkButtonCaption Is Nothing OrElse Not Me._OkButtonCaption.Equals(value) Then
                Me._OkButtonCaption = value
                Me.NotifyPropertyChanged("OkButtonCaption")
            End If
        End Set
    End Property

    Private Sub Ribbon_Loaded(sender As Object, e As RoutedEventArgs)
        DevCompRibbon.SetupRibbon(CType(sender, DevComponents.WpfRibbon.Ribbon), True)
    End Sub

    Private Sub Ribbon_MouseUp(sender As Object, e As MouseButtonEventArgs)
        If e.ChangedButton = MouseButton.Right And e.ButtonState = MouseButtonState.Released Then
            ' This is to disable the default context menu, do not remove
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Enabled only when CanExportCsv finds items. It is re-queried each time ProcessingItems is
    ''' replaced.
    ''' </summary>
    Private _ExportCsvCommand As New Prism.Commands.DelegateCommand(AddressOf ExportCsvAsync, AddressOf CanExportCsv)
    Public ReadOnly Property ExportCsvCommand As Prism.Commands.DelegateCommand
        Get
            Return Me._ExportCsvCommand
        End Get
    End Property

    Private Function CanExportCsv() As Boolean
        Return Me.ProcessingItems IsNot Nothing AndAlso Me.ProcessingItems.Any
    End Function

    ''' <summary>
    ''' Opens the window modelessly so its owner stays usable. The window disposes itself when
    ''' closed.
    ''' </summary>
    Public Overloads Shared Sub Show(owner As FrameworkElement, params As MassMediaProcessingParams, myriadDatabase As MyriadDatabase)
        Dim w As New MediaProcessingWindow(params, myriadDatabase) With {.Owner = owner}
        w.Show()
    End Sub

    ''' <summary>
    ''' Normalises an audio file by copying it to a temporary file with normalisation applied, then
    ''' putting the copy in place of the original and stamping the database item as updated. Every
    ''' outcome is reported through the item's Status and ResultDescription rather than by throwing.
    ''' </summary>
    Private Sub NormaliseMedia(item As MassMediaProcessingItem)

        If item IsNot Nothing Then

            ' Rereads the full item from the database rather than using the listed one. The method
            ' fails early if the item is gone, has no audio format, or has an Id outside every
            ' media range, because the range supplies the normalisation mode and level.
            Dim media = _myriadDatabase.Media.ReadEntireItem(item.MediaItem.MediaId, False)
            If media Is Nothing Then
                item.Status = MassMediaProcessingItem.ProcessStatusEnum.Failed
                item.ResultDescription = "Failed to read Media item"
                Return
            End If
            If media?.AudioFormat Is Nothing Then
                item.Status = MassMediaProcessingItem.ProcessStatusEnum.Failed
                item.ResultDescription = "Invalid or missing Media file"
                Return
            End If

            Dim mr = _myriadDatabase.Media.ReadMediaRangeForId(media.MediaId)
            If mr Is Nothing Then
                item.Status = MassMediaProcessingItem.ProcessStatusEnum.Failed
                item.ResultDescription = "Media Id not in a range, no normalisation settings"
                Return
            End If

            ' The handlers are held in locals so that Finally can detach exactly the delegates
            ' that were attached.
            Dim scanAudioStart As CopyAudioFile.ScanAudioStartEventEventHandler = Nothing
            Dim scanAudioProgress As CopyAudioFile.ScanAudioProgressEventEventHandler = Nothing
            Dim addAudioProgress As CopyAudioFile.AddAudioProgressEventEventHandler = Nothing
            Dim scanAudioEnd As CopyAudioFile.ScanAudioEndEventEventHandler = Nothing

            ' The temporary file goes in the same folder as the media and takes the extension for
            ' its audio format, so the later Move stays inside one directory.
            Dim tempFilename = GetTempFilename(IO.Path.GetDirectoryName(media.MediaLocation), AudioFormat.GetAudioFileExtension(media.AudioFormat.FormatType))
            Dim c As New CopyAudioFile
            Try

                c.Normalise = True
                c.AutoTop = False
                c.CopyDescription = True
                c.NormalisationMode = mr.Settings.NormaliseMode
                c.NormalisePercentage = mr.Settings.NormaliseLevel

                ' Sets the output format to the source's format on the params object shared by the
                ' whole run.
                Me._CopyAudioFileParams.DestinationFormat = media.AudioFormat

                scanAudioStart = Sub(ByRef cancel As Boolean)
                                     item.Status = MassMediaProcessingItem.ProcessStatusEnum.Processing
                                     item.ResultDescription = "Starting..."
                                 End Sub
                AddHandler c.ScanAudioStartEvent, scanAudioStart
                ' Each progress tick checks _IsProcessing. Once OkButton_Click clears that flag,
                ' setting cancel stops the copy, CopyAudioFile returns Cancelled, and the item is
                ' marked Cancelled below.
                scanAudioProgress = Sub(percentComplete As Single, ByRef cancel As Boolean)
                                        item.Progress = CInt(percentComplete)
                                        item.ResultDescription = $"Scanning {ToInvariantString(percentComplete)}%..."
                                        If Not Me._IsProcessing Then
                                            cancel = True
                                        End If
                                    End Sub
                AddHandler c.ScanAudioProgressEvent, scanAudioProgress
                addAudioProgress = Sub(percentComplete As Single, ByRef cancel As Boolean)
                                       item.Progress = CInt(percentComplete)
                                       item.ResultDescription = $"Normalising {ToInvariantString(percentComplete)}%..."
                                       If Not Me._IsProcessing Then
                                           cancel = True
                                       End If
                                   End Sub
                AddHandler c.AddAudioProgressEvent, addAudioProgress
                scanAudioEnd = Sub()
                                   item.Progress = 0
                               End Sub
                AddHandler c.ScanAudioEndEvent, scanAudioEnd

                ' Only a Success result replaces the original file. Cancelled and every other
                ' result leave the original untouched.
                Dim cr = c.CopyAudioFile(media.MediaLocation, tempFilename, Me._CopyAudioFileParams, True)
                If cr = CopyAudioFile.CopyResultEnum.Success Then
                    Try


                        item.ResultDescription = "Renaming..."
                        Try
                            ' The original is deleted first and the temporary file is then moved
                            ' into its name. A failure in either step marks the item Failed with
                            ' the exception message.
                            GeneralEx.DFSDelete(media.MediaLocation)
                            IO.File.Move(tempFilename, media.MediaLocation)
                            ' The status is set to Succeeded before the timestamp write, so if
                            ' that write throws, the catch below turns the status back to Failed.
                            item.Status = MassMediaProcessingItem.ProcessStatusEnum.Succeeded
                            item.ResultDescription = "Updating media item"
                            'slick fix so that the media item updates
                            _myriadDatabase.Media.WriteItemLastUpdatedAsync(media.MediaId, DateTime.UtcNow, True).GetAwaiter().GetResult()

                            item.ResultDescription = ""
                        Catch ex As Exception
                            item.Status = MassMediaProcessingItem.ProcessStatusEnum.Failed
                            item.ResultDescription = ex.Message
                        End Try
                    Catch ex As Exception
                        item.Status = MassMediaProcessingItem.ProcessStatusEnum.Failed
                        item.ResultDescription = cr.ToString
                    End Try
                ElseIf cr = CopyAudioFile.CopyResultEnum.Cancelled Then
                    item.Status = MassMediaProcessingItem.ProcessStatusEnum.Cancelled
                    item.ResultDescription = ""
                Else
                    item.Status = MassMediaProcessingItem.ProcessStatusEnum.Failed
                    item.ResultDescription = cr.ToString
                End If

            Catch ex As Exception
                ' Any exception during setup or copying marks the item Failed and attempts to
                ' delete the temporary file. Errors from that delete are ignored.
                item.Status = MassMediaProcessingItem.ProcessStatusEnum.Failed
                item.ResultDescription = ex.Message
                Try
                    GeneralEx.DFSDelete(tempFilename)
                Catch ex2 As Exception

                End Try
            Finally
                ' Detaches all four handlers whatever the outcome, so the CopyAudioFile instance
                ' keeps no closures over this item.
                RemoveHandler c.ScanAudioStartEvent, scanAudioStart
                RemoveHandler c.ScanAudioProgressEvent, scanAudioProgress
                RemoveHandler c.AddAudioProgressEvent, addAudioProgress
                RemoveHandler c.ScanAudioEndEvent, scanAudioEnd
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Scans the audio file at the listed item's location to build its peak file. Any result other
    ''' than Ok is shown by its enum name.
    ''' </summary>
    Private Sub GeneratePeakFile(item As MassMediaProcessingItem)
        If item IsNot Nothing Then
            Try


                item.Status = MassMediaProcessingItem.ProcessStatusEnum.Processing

                Dim p As New PeakFile
                ' Progress(Of T) captures the current SynchronizationContext when it is
                ' constructed. Because it is built inside Task.Run there is none, so its callbacks
                ' run on thread pool threads rather than the UI thread.
                Dim px As New Progress(Of ProgressReason)(
                    Sub(ByVal pr As ProgressReason)
                        Select Case pr.Reason
                            Case ProgressReason.ReasonEnum.Progress
                                item.Progress = CInt(pr.Progress.CurrentActionProgress)
                            Case ProgressReason.ReasonEnum.Status
                                item.Status = MassMediaProcessingItem.ProcessStatusEnum.Processing
                        End Select
                    End Sub)

                Dim result As PeakFile.PeakFileErrorEnum
                item.ResultDescription = "Creating Peak file..."
                Dim eh As String = ""
                result = p.ScanAudioFile(item.MediaItem.MediaLocation, eh, True, px)

                If result = PeakFile.PeakFileErrorEnum.Ok Then
                    item.Status = MassMediaProcessingItem.ProcessStatusEnum.Succeeded
                    item.ResultDescription = ""
                Else
                    item.Status = MassMediaProcessingItem.ProcessStatusEnum.Failed
                    item.ResultDescription = result.ToString
                End If



            Catch ex As Exception
                item.Status = MassMediaProcessingItem.ProcessStatusEnum.Failed
                item.ResultDescription = ex.Message
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Finds where the extro starts using CopyAudioFile.AutoFindExtro. It works on the listed
    ''' in-memory MediaItem without rereading it, and only the scan start, progress and end handlers
    ''' are attached.
    ''' </summary>
    Private Sub AutoExtro(item As MassMediaProcessingItem)

        If item?.MediaItem Is Nothing Then
            item.Status = MassMediaProcessingItem.ProcessStatusEnum.Failed
            item.ResultDescription = "Invalid or missing Media"
            Return
        End If

        Dim scanAudioStart As CopyAudioFile.ScanAudioStartEventEventHandler = Nothing
        Dim scanAudioProgress As CopyAudioFile.ScanAudioProgressEventEventHandler = Nothing
        Dim addAudioProgress As CopyAudioFile.AddAudioProgressEventEventHandler = Nothing
        Dim scanAudioEnd As CopyAudioFile.ScanAudioEndEventEventHandler = Nothing

        Dim c As New CopyAudioFile
        Try


            scanAudioStart = Sub(ByRef cancel As Boolean)
                                 item.Status = MassMediaProcessingItem.ProcessStatusEnum.Processing
                                 item.ResultDescription = "Starting..."
                             End Sub
            AddHandler c.ScanAudioStartEvent, scanAudioStart
            scanAudioProgress = Sub(percentComplete As Single, ByRef cancel As Boolean)
                                    item.Progress = CInt(percentComplete)
                                    item.ResultDescription = $"Scanning {ToInvariantString(percentComplete)}%..."
                                    If Not Me._IsProcessing Then
                                        cancel = True
                                    End If
                                End Sub
            AddHandler c.ScanAudioProgressEvent, scanAudioProgress
            scanAudioEnd = Sub()
                               item.Progress = 0
                           End Sub
            AddHandler c.ScanAudioEndEvent, scanAudioEnd

            ' The threshold percentage is read from the database settings for each item.
            Dim thres As Single = _myriadDatabase.DatabaseSettings.Media.AutoExtroThresholdPercent
            Dim extro As TimeSpan
            Dim cr = c.AutoFindExtro(item.MediaItem.MediaLocation, thres, extro)
            ' The in-memory item gets the detected extro, running to the media end, only on
            ' Success, when it is also saved to the database.
            If cr = CopyAudioFile.CopyResultEnum.Success Then
                item.MediaItem.Extro.SetStartAndEnd(extro, item.MediaItem.MediaLength.End)
                item.MediaItem.CheckTimings()
                item.ResultDescription = "Updating media item"
                If _myriadDatabase.Media.WriteItem(item.MediaItem, MediaItem.AdditionalInfoEnum.None, MyriadMedia.WriteMediaItemFlags.None) Then
                    item.Status = MassMediaProcessingItem.ProcessStatusEnum.Succeeded
                    item.ResultDescription = ""
                Else
                    item.Status = MassMediaProcessingItem.ProcessStatusEnum.Failed
                    item.ResultDescription = "Failed to save extro"
                End If

            ElseIf cr = CopyAudioFile.CopyResultEnum.Cancelled Then
                item.Status = MassMediaProcessingItem.ProcessStatusEnum.Cancelled
                item.ResultDescription = ""
            Else
                item.Status = MassMediaProcessingItem.ProcessStatusEnum.Failed
                item.ResultDescription = cr.ToString
            End If


        Catch ex As Exception
            item.Status = MassMediaProcessingItem.ProcessStatusEnum.Failed
            item.ResultDescription = ex.Message
        Finally
            RemoveHandler c.ScanAudioStartEvent, scanAudioStart
            RemoveHandler c.ScanAudioProgressEvent, scanAudioProgress
            RemoveHandler c.AddAudioProgressEvent, addAudioProgress
            RemoveHandler c.ScanAudioEndEvent, scanAudioEnd
        End Try


    End Sub


    ''' <summary>
    ''' Writes the item's metadata into its own audio file. It uses the listed item if that is
    ''' already loaded at Full information level, and otherwise rereads the item from the database.
    ''' </summary>
    Private Sub WriteFileMetadata(item As MassMediaProcessingItem)
        If item IsNot Nothing Then
            Try



                Dim media As MediaItem
                Dim md = _myriadDatabase.Media

                item.Status = MassMediaProcessingItem.ProcessStatusEnum.Processing
                media = item.MediaItem
                If item.MediaItem.InformationLevel <> MediaItem.AdditionalInfoEnum.Full Then
                    item.ResultDescription = "Reading Metadata..."
                    media = _myriadDatabase.Media.ReadEntireItem(item.MediaItem.MediaId, False)
                End If
                If media Is Nothing Then
                    item.Status = MassMediaProcessingItem.ProcessStatusEnum.Failed
                    item.ResultDescription = "Media item not found"
                    Return
                End If
                With media
                    If .ContentType <> MediaItem.ContentTypesEnum.AudioFile Then
                        item.Status = MassMediaProcessingItem.ProcessStatusEnum.Failed
                        item.ResultDescription = "Media item is not an audio file"
                        Return
                    End If
                    ' Only Unknown stops here. ListActions has already skipped items whose content
                    ' was not Yes when the list was built.
                    If .ContentExists = MediaItem.ContentExistsEnum.Unknown Then
                        item.Status = MassMediaProcessingItem.ProcessStatusEnum.Failed
                        item.ResultDescription = "Media item file not found"
                        Return
                    End If

                    ' Each write is logged at normal debug level before the file is touched.
                    Append("Writing metadata to file " & .MediaLocation, DebugMode.Normal, DebugIndent.None)

                    If .WriteToFile(.MediaLocation, False) Then
                        item.Status = MassMediaProcessingItem.ProcessStatusEnum.Succeeded
                        item.ResultDescription = ""
                    Else
                        item.Status = MassMediaProcessingItem.ProcessStatusEnum.Failed
                        item.ResultDescription = "Failed to write to file"
                    End If

                End With
            Catch ex As Exception
                item.Status = MassMediaProcessingItem.ProcessStatusEnum.Failed
                item.ResultDescription = ex.Message
            End Try
        End If
    End Sub


    ''' <summary>
    ''' The mouse enter and leave handlers keep _mouseInListView current for the auto-scroll check
    ''' in DoProcessingAsync.
    ''' </summary>
    Private Sub ItemsListView_MouseEnter(sender As Object, e As MouseEventArgs) Handles ItemsListView.MouseEnter
        Me._mouseInListView = True
    End Sub

    Private Sub ItemsListView_MouseLeave(sender As Object, e As MouseEventArgs) Handles ItemsListView.MouseLeave
        Me._mouseInListView = False
    End Sub

    Private Sub ItemsListView_KeyUp(sender As Object, e As KeyEventArgs) Handles ItemsListView.KeyUp
        ' Ctrl+C with neither Alt nor Shift held copies the selected rows as CSV with a header
        ' line. Title, status and info pass through CsvField, while Id and Action are written as
        ' they are. Clipboard errors are ignored.
        If Not My.Computer.Keyboard.AltKeyDown AndAlso
                Not My.Computer.Keyboard.ShiftKeyDown AndAlso
                e.Key = Key.C AndAlso My.Computer.Keyboard.CtrlKeyDown Then

            Dim str As New Text.StringBuilder
            str.AppendLine("Media Id, Title, Action, Status, Info")
            For Each it As MassMediaProcessingItem In Me.ItemsListView.SelectedItems
                str.AppendLine($"{it.MediaItem.MediaId},{CsvField(it.MediaItem.ItemTitle)},{it.Action.ToString},{CsvField(EnumDescription(it.Status))},{CsvField(it.ResultDescription)}")
            Next

            Try
                Clipboard.SetText(str.ToString)
            Catch ex As Exception

            End Try

        End If
    End Sub

    ''' <summary>
    ''' Quotes a field only when it contains a comma, a quote or a line break, and doubles any
    ''' embedded quotes. For example, a,"b" becomes "a,""b""", plain text is returned unchanged, and
    ''' Nothing becomes an empty string.
    ''' </summary>
    Private Shared Function CsvField(value As String) As String
        If value Is Nothing Then Return ""
        If value.IndexOfAny({","c, """"c, ControlChars.Cr, ControlChars.Lf}) < 0 Then Return value
        Return """" & value.Replace("""", """""") & """"
    End Function

    ''' <summary>
    ''' Closing is refused while a run is active or still unwinding after a cancel.
    ''' </summary>
    Private Sub MediaProcessingWindow_Closing(sender As Object, e As ComponentModel.CancelEventArgs) Handles Me.Closing
        ' WaitOne(0) only tests whether the event is signalled and does not block the UI thread.
        If Me._IsProcessing OrElse Not Me._event.WaitOne(0) Then
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' Releases the wait handle and sets the field to Nothing. DoProcessingAsync sets the event
    ''' through ?. so that a Nothing field is skipped.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                Me._event?.Dispose()
                Me._event = Nothing
            End If

        End If
        Me.disposedValue = True
    End Sub


    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
    End Sub
#Region " IDisposable Support "
    Private disposedValue As Boolean ' To detect redundant calls
#End Region

    ''' <summary>
    ''' Closing is refused until any run has set the event, so the handle is disposed here only
    ''' after a run has finished.
    ''' </summary>
    Private Sub MediaProcessingWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        Me.Dispose()
    End Sub

    ''' <summary>
    ''' Any change on the parameters rebuilds the whole list, which discards the statuses of earlier
    ''' actions.
    ''' </summary>
    Private Sub _ProcessingParams_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _ProcessingParams.PropertyChanged
        Me.ListActions()
    End Sub

    ''' <summary>
    ''' Asks for a target file, builds the CSV in memory, and writes the file only if every record
    ''' serialised. Otherwise it reports up to five errors and creates no file.
    ''' </summary>
    Private Async Sub ExportCsvAsync()

        Dim saveF As New Microsoft.Win32.SaveFileDialog
        Dim currDir As String = ""
        saveF.Filter = "CSV File (*.csv)|*.csv"

        If currDir > "" Then
            If CheckDirectoryIsValid(currDir, True) = CheckDirectoryResultsEnum.Valid Then
                saveF.InitialDirectory = currDir
            End If
        End If
        saveF.Title = "Which file do you want to export the report to?"
        saveF.OverwritePrompt = True
        saveF.FileName = "*.csv"
        saveF.DefaultExt = "csv"

        Dim d As Boolean?
        Dim fileName As String
        Try
            d = saveF.ShowDialog(Me)
            If d = False Then Return
            fileName = saveF.FileName
        Catch ex As Exception
            ReportError("displaying the 'Save as' dialog window to determine the location to Export the CSV file to ", ex, False)
            Return
        End Try

        saveF = Nothing

        ' One ReportItem is made for every listed item, including skipped ones. Action and Status
        ' go through EnumDescription.
        Dim a As New List(Of Reports.ReportItem)

        For Each it As MassMediaProcessingItem In Me.ProcessingItems
            Dim ri As New Reports.ReportItem()
            ri.FirstColumn = it.MediaItem.MediaId
            ri.SecondColumn = it.MediaItem.ItemTitle
            ri.ThirdColumn = EnumDescription(it.Action)
            ri.FourthColumn = EnumDescription(it.Status)
            ri.FifthColumn = it.ResultDescription
            a.Add(ri)
        Next

        Dim errorItems As New List(Of String)
        Try
            Using sw As New IO.StringWriter
                ' Uses CsvHelper with the invariant culture. The header row is written explicitly
                ' from the grid's column headers starting at index 1, so the grid's first column
                ' has no header in the file.
                Using csv As New CsvHelper.CsvWriter(sw, New CsvHelper.Configuration.CsvConfiguration(Globalization.CultureInfo.InvariantCulture) With {.HasHeaderRecord = True})
                    For n = 1 To Me.ResultsGrid.Columns.Count - 1
                        csv.WriteField(Me.ResultsGrid.Columns(n).Header)
                    Next
                    Await csv.NextRecordAsync()
                    For Each i As Reports.ReportItem In a
                        ' Each record has its own Try, so a failed record is collected and the
                        ' remaining records are still attempted.
                        Try
                            csv.WriteRecord(i)
                            Await csv.NextRecordAsync()
                        Catch ex As Exception
                            errorItems.Add($"Report Item {i.ToString} : {ex.Message}")
                        End Try
                    Next
                End Using
                If errorItems.Count = 0 Then
                    ' The whole buffer is written in one call, so a partly written export file is
                    ' never left behind.
                    IO.File.WriteAllText(fileName, sw.ToString)
                Else
                    ' At most five errors are listed. For example, 8 errors give "8 items could
                    ' not be written, the first 5 errors" followed by five bullets, while 3 errors
                    ' give "the errors" and three bullets.
                    Dim cnt As Integer = If(errorItems.Count > 5, 5, errorItems.Count)
                    Dim st As String = $"There was an problem exporting results to the file '{fileName}'.  {errorItems.Count} items could not be written, {If(cnt = errorItems.Count, "the", $"the first {cnt}")} errors are shown below:{Environment.NewLine}{Environment.NewLine}"
                    For n = 0 To cnt - 1
                        st &= $"• {errorItems(n)}{Environment.NewLine}"
                    Next
                    st &= $"{Environment.NewLine}{Environment.NewLine}The file was not created."
                    MessageBox.Show(Me, st, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
                    Return
                End If
            End Using

        Catch ex As Exception
            ReportError($"exporting results to the file '{fileName}'", ex, False)
            Return
        End Try

        MessageBox.Show($"Your CSV file has been written to {fileName}", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)

    End Sub

    ''' <summary>
    ''' The same button starts a run, or cancels the run that is in progress.
    ''' </summary>
    Private Async Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click

        ' The cancel branch is also taken when the flag is already false but the event is not yet
        ' set, meaning a cancelled run is still unwinding.
        If Me.IsProcessing OrElse Not Me._event.WaitOne(0) Then
            Me._cancelled = True
            ' Waiting on a background task keeps the UI thread free while the current action
            ' notices the cleared flag and DoProcessingAsync finishes and shows its summary.
            Await Task.Run(
                Sub()
                    ' The field is written directly so that no notification is raised from the
                    ' background thread. It is raised on the UI thread after the Await.
                    Me._IsProcessing = False
                    _event.WaitOne()

                End Sub)
            Me.NotifyPropertyChanged("IsProcessing")
            Me.OkButtonCaption = "Start Processing Media"

        Else
            ' Resets every non-skipped item to Queued with an empty description, so a repeat run
            ' starts clean. Skipped items keep their reasons.
            Using wc As New WaitCursor

                Me._cancelled = False

                Me.IsProcessing = True
                For Each it In Me.ProcessingItems
                    If it.Status <> MassMediaProcessingItem.ProcessStatusEnum.Skipped Then
                        it.Status = MassMediaProcessingItem.ProcessStatusEnum.Queued
                        it.ResultDescription = ""
                    End If
                Next
                Await Me.DoProcessingAsync
                ' After a cancel this property is already false, so no second notification is
                ' raised.
                Me.IsProcessing = False
            End Using
            Me.OkButtonCaption = "Start Processing Media"
        End If

    End Sub

    ''' <summary>
    ''' First binds each action to its worker method, then runs the actions one after another, and
    ''' finally marks unfinished actions as Cancelled and shows a summary. The Reset at the start
    ''' and the Set at the end bracket the whole run.
    ''' </summary>
    Private Async Function DoProcessingAsync() As Task

        ' Marks the run as active for the Closing handler and the OK button.
        Me._event.Reset()
        Me.OkButtonCaption = "Cancel"

        Me.Progress.CurrentActionCaption = "Processing Media..."
        Me.Progress.CurrentActionProgress = 0


        ' A new params object for each run, so settings from one run's items do not carry into the
        ' next run.
        Me._CopyAudioFileParams = New CopyAudioFile.CopyAudioFileParams
        Me._CopyAudioFileParams.CopyTags = True


        ' First pass: skipped items and unknown actions get no delegate, so the second pass passes
        ' over them.
        For num = 0 To Me.ProcessingItems.Count - 1
            Dim i As MassMediaProcessingItem = Me.ProcessingItems(num)
            If i.Status = MassMediaProcessingItem.ProcessStatusEnum.Skipped Then
                i.ProcessingFunction = Nothing
            Else
                Select Case i.Action
                    Case MassMediaProcessingItem.ProcessActionEnum.Normalise
                        i.ProcessingFunction = AddressOf Me.NormaliseMedia
                    Case MassMediaProcessingItem.ProcessActionEnum.GeneratePeakFile
                        i.ProcessingFunction = AddressOf Me.GeneratePeakFile
                    Case MassMediaProcessingItem.ProcessActionEnum.AutoExtro
                        i.ProcessingFunction = AddressOf Me.AutoExtro
                    Case MassMediaProcessingItem.ProcessActionEnum.WriteFileMetadata
                        i.ProcessingFunction = AddressOf Me.WriteFileMetadata
                    Case Else
                        i.ProcessingFunction = Nothing
                End Select
            End If
        Next


        For num = 0 To Me.ProcessingItems.Count - 1
            Dim item = Me.ProcessingItems(num)
            If item.Status <> MassMediaProcessingItem.ProcessStatusEnum.Skipped Then
                ' Brings the current action into view unless the pointer is over the list.
                If Not Me._mouseInListView Then

                    Dim obj = Me.ItemsListView.Items.GetItemAt(num)
                    Me.ItemsListView.ScrollIntoView(obj)

                End If

                Dim totalItems = Me.ProcessingItems.Count

                If item.ProcessingFunction IsNot Nothing Then
                    ' The flag is checked before each action. Once a cancel clears it, the loop
                    ' exits and the remaining actions stay Queued until they are marked Cancelled
                    ' below.
                    If Me._IsProcessing Then
                        ' For example, with num 2 of 8 items the fraction is 0.25, and the caption
                        ' reads action 3 of 8 with 25 percent complete.
                        Dim prog As Double = (num / totalItems)


                        Me.Progress.CurrentActionCaption = $"Processing action {(num + 1).ToString("N0")} of {totalItems.ToString("N0")} ({prog.ToString("P")} complete)..."

                        ' The worker methods are synchronous. Running each one inside Task.Run
                        ' keeps the UI responsive, and awaiting it returns control to the UI
                        ' thread before Progress is updated. Actions never run in parallel.
                        Await Task.Run(
                            Async Function()
                                item.ProcessingFunction.Invoke(item)
                                Await Task.CompletedTask
                            End Function)
                        ' Measures completion after this action. For the example above, (2 + 1) /
                        ' 8 * 100 gives 37.5.
                        Me.Progress.CurrentActionProgress = ((num + 1) / totalItems) * 100

                    Else
                        Exit For
                    End If
                End If

            End If



        Next
        Me.Progress.CurrentActionCaption = "Processing complete"
        Me.Progress.CurrentActionProgress = 100
        For Each it In Me.ProcessingItems
            ' Any action still Processing or Queued is counted as Cancelled, whether the loop
            ' stopped early or a worker left it unfinished.
            If it.Status = MassMediaProcessingItem.ProcessStatusEnum.Processing Or it.Status = MassMediaProcessingItem.ProcessStatusEnum.Queued Then
                it.Status = MassMediaProcessingItem.ProcessStatusEnum.Cancelled
            End If
        Next
        Dim countFinishedOk = Me.ProcessingItems.Where(Function(i) i.Status = MassMediaProcessingItem.ProcessStatusEnum.Succeeded).Count
        Dim countFailed = Me.ProcessingItems.Where(Function(i) i.Status = MassMediaProcessingItem.ProcessStatusEnum.Failed).Count
        Dim msgText As String = $"Processing complete.{Chr(10)}{Chr(10)}"
        msgText &= $"{countFinishedOk.ToString("N0")} {If(countFinishedOk = 1, "action", "actions")} succeeded.{Chr(10)}"
        msgText &= $"{countFailed.ToString("N0")} {If(countFailed = 1, "action", "actions")} failed."

        If Me._cancelled Then
            Dim countCancelled = Me.ProcessingItems.Where(Function(i) i.Status = MassMediaProcessingItem.ProcessStatusEnum.Cancelled).Count
            msgText &= $"{Chr(10)}{countCancelled.ToString("N0")} {If(countCancelled = 1, "action", "actions")} cancelled."
        End If

        ' The summary is shown with a warning icon in every case. The event is set only after it
        ' is dismissed, so a cancel that is waiting and the Closing handler both wait until then.
        MessageBox.Show(msgText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
        Me._event?.Set()

    End Function

End Class
