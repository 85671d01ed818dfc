Imports GaldeLio.Common5

' The audio scan and copy events of an import or export, shown on the parameters' progress items.
' A cancel on the progress stops the audio work at its next event.
Partial Public Class MyriadMedia

    Partial Public Class ImportMediaFileParams

        ''' <summary>
        ''' Scan events drive ScanFileProgress. The start and progress events also refresh cancel
        ''' from Progress.Cancel, while the end event only marks the item complete.
        ''' </summary>
        Friend Sub OnScanStartEvent(ByRef cancel As Boolean)
            ShowStart(ScanFileProgress, cancel)
        End Sub

        Friend Sub OnScanProgressEvent(percentComplete As Single, ByRef cancel As Boolean)
            ShowProgress(ScanFileProgress, percentComplete, cancel)
        End Sub

        Friend Sub OnScanEndEvent()
            ShowEnd(ScanFileProgress)
        End Sub

        ''' <summary>
        ''' The add-audio events drive ImportFileProgress in the same start, progress and end
        ''' pattern as the scan events.
        ''' </summary>
        Friend Sub OnAddAudioStartEvent(ByRef cancel As Boolean)
            ShowStart(ImportFileProgress, cancel)
        End Sub

        Friend Sub OnAddAudioProgressEvent(percentComplete As Single, ByRef cancel As Boolean)
            ShowProgress(ImportFileProgress, percentComplete, cancel)
        End Sub

        Friend Sub OnAddAudioEndEvent()
            ShowEnd(ImportFileProgress)
        End Sub

        ''' <summary>The extro scan after the import is shown on the post-import step.</summary>
        Friend Sub OnExtroScanStartEvent(ByRef cancel As Boolean)
            ' The caption is set before ShowStart, so the item reads as the extro scan when its
            ' progress resets to 0.
            If PostImportActionsProgress IsNot Nothing Then PostImportActionsProgress.Caption = "Scanning for the extro"
            ShowStart(PostImportActionsProgress, cancel)
        End Sub

        Friend Sub OnExtroScanProgessEvent(percentComplete As Single, ByRef cancel As Boolean)
            ShowProgress(PostImportActionsProgress, percentComplete, cancel)
        End Sub

        ''' <summary>
        ''' Sets 100 without the Success flag that ShowEnd would set, and leaves the extro caption
        ''' in place.
        ''' </summary>
        Friend Sub OnExtroScanEndEvent()
            If PostImportActionsProgress IsNot Nothing Then PostImportActionsProgress.Progress = 100
        End Sub

        ''' <summary>
        ''' A missing item skips the display, but cancel is still read. With no Progress object,
        ''' cancel is always False.
        ''' </summary>
        Private Sub ShowStart(item As ProgressItem, ByRef cancel As Boolean)
            If item IsNot Nothing Then item.Progress = 0
            cancel = Progress IsNot Nothing AndAlso Progress.Cancel
        End Sub

        Private Sub ShowProgress(item As ProgressItem, percentComplete As Single, ByRef cancel As Boolean)
            ' percentComplete is stored unchanged, so 42.5 shows as 42.5. No clamping to 0–100
            ' happens here.
            If item IsNot Nothing Then item.Progress = percentComplete
            cancel = Progress IsNot Nothing AndAlso Progress.Cancel
        End Sub

        ''' <summary>
        ''' Shared because it never reads Progress. End events return no cancel flag.
        ''' </summary>
        Private Shared Sub ShowEnd(item As ProgressItem)
            If item Is Nothing Then Return
            item.Progress = 100
            item.Success = ProgressItem.SuccessEnum.Success
        End Sub

    End Class

    Partial Public Class ExportFileParams

        ''' <summary>
        ''' Export writes straight to Progress with no Nothing check, so Progress must be set before
        ''' these calls.
        ''' </summary>
        Friend Sub AddStartAudio(ByRef cancel As Boolean)
            Progress.CurrentActionProgress = 0
            cancel = Progress.Cancel
        End Sub

        Friend Sub UpdateAddAudio(percentComplete As Single, ByRef cancel As Boolean)
            Progress.CurrentActionProgress = percentComplete
            cancel = Progress.Cancel
        End Sub

        Friend Sub EndAddAudio()
            Progress.CurrentActionProgress = 100
        End Sub

    End Class

End Class
