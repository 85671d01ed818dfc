Option Strict Off
Imports System.Windows.Threading

Imports System.Data.SqlClient

Imports System.Drawing.Printing

Imports GongSolutions.Wpf.DragDrop

Imports DevComponents
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Rendering
Imports DevComponents.WpfRibbon


Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.Ui


Partial Public Class LogView
    Inherits System.Windows.Controls.UserControl


#Region "Jump To Now Public Method"

#Disable Warning BC42105 ' Function doesn't return a value on all code paths
    ''' <summary>
    ''' Runs at most once at a time and, once past the two early exits, always resumes following
    ''' playback, even when a pass fails.
    ''' </summary>
    Public Async Function JumpToNowAsync() As Task
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
        Begin("")

        If _Log Is Nothing Then
            [End]("No Log object")
            Exit Function
        End If

        ' The flag is cleared only in the Finally block, so a second call during an await returns
        ' here without touching the view.
        If _JumpToNowInProgress Then
            [End]("JumpToNow Already running")
            Exit Function
        End If

        _JumpToNowInProgress = True

        Dim BaseNow As LogItemSequence
        Dim QaeBaseNow As LogItemSequence

        ' While QAE is enabled, its first active item that has a log item with a nonzero Reference
        ' sets the base sequence and is the item to highlight.
        If _Qae IsNot Nothing AndAlso _Qae.QaeState IsNot Nothing AndAlso _
                                                             _Qae.QaeState.Mode <> DbCoreShared.QaeModeEnum.Disabled Then
            Dim QaeFirstItem As QaeBaseItem
            QaeFirstItem = _Qae.ActiveItems.Items.FirstOrDefault(Function(q) q.LogItem IsNot Nothing AndAlso _
                                                           q.LogItem.Reference <> 0)
            If QaeFirstItem IsNot Nothing Then
                BaseNow = QaeFirstItem.LogItem.ItemSequence
                QaeBaseNow = BaseNow
            End If
        End If

        ' When QAE gave no base, fall back to the hour-start slot of the current UTC hour.
        If BaseNow.SequenceBase = 0 Then BaseNow = New LogItemSequence(LogItemSequence.GetSequenceBaseFromUtcDateTime(Date.UtcNow), MyriadLog.HourStartIndex)


        Try
            If BaseNow.SequenceBase > 0 Then
                _BaseLogItemSequence = BaseNow

                ' At most two passes. If the first pass finds too few items loaded, the log is
                ' re-read and the second pass displays whatever is then present.
                For RepeatCount As Integer = 1 To 2
                    If _CurrentSequenceLogDisplayItems IsNot Nothing Then

                        ':::: If this item exists on the current hour then highlite it
                        If QaeBaseNow.SequenceBase > 0 Then
                            Dim FoundItem As LogItem
                            ' The match needs both the same sequence base time and the same full
                            ' sequence as the QAE item.
                            FoundItem = _CurrentSequenceLogDisplayItems.Where(Function(e) e.SequenceBaseDateTimeUtc = QaeBaseNow.SequenceBaseDateTimeUtc AndAlso
                                                                 e.ItemSequence = QaeBaseNow). _
                                                                 Select(Function(l) l).FirstOrDefault
                            If FoundItem IsNot Nothing Then

                                Dim FirstItem As LogItem
                                FirstItem = FoundItem
                                Dim IndexOfFirst As Integer = _CurrentSequenceLogDisplayItems.IndexOf(FoundItem)
                                ' Start the display one item earlier so the preceding item stays
                                ' visible above the highlighted one.
                                If IndexOfFirst > 0 Then FirstItem = _CurrentSequenceLogDisplayItems(IndexOfFirst - 1)

                                ' With _NumberItemsToDisplay = 10, an item at index 20 of 30 gives
                                ' 20 + 15 = 35 > 30, so pass 1 re-reads first. An item at index 0
                                ' never triggers a re-read.
                                If RepeatCount = 1 And IndexOfFirst > 0 And IndexOfFirst + _NumberItemsToDisplay * 1.5 > _CurrentSequenceLogDisplayItems.Count Then
                                    '::::: Too few items follow it on the first pass, so re-read the log first

                                Else
                                    '::::: Force that the display starts at a bit earlier in the sequence
                                    _BaseLogItemSequence = FirstItem.ItemSequence
                                    Await SetLogViewItemsAsync(LogView.PreserveLogViewSelection.DontSelect)
                                    _VisibleLogViewItems.HighlitSequence = FoundItem.ItemSequence
                                    Exit For
                                End If
                            End If

                        Else
                            '::::: Making a forced default (first,last) base sequence
                            '      then locate a discrete 'item' to display
                            If _CurrentSequenceLogDisplayItems.Where(Function(l) l.SequenceBaseDateTimeUtc < BaseNow.SequenceBaseDateTimeUtc AndAlso
                                                                l.EstimatedEndUtc > BaseNow.SequenceBaseDateTimeUtc). _
                                                                                Select(Function(l) l).Any Then

                                ' Reached only when some item from an earlier sequence base is
                                ' still running past the start of the base hour.
                                Dim Prev As LogItem

                                '::::: First look for the last item to display in the current hour based
                                '      on it's sequence start
                                Prev = _CurrentSequenceLogDisplayItems.Where(Function(l) l.SequenceBaseDateTimeUtc = BaseNow.SequenceBaseDateTimeUtc AndAlso
                                                           l.EstimatedEndUtc < Date.UtcNow). _
                                                           Select(Function(l) l).LastOrDefault
                                ' Next fallback is the news-as-text hour-start item of the current
                                ' UTC hour with Reference 0.
                                If Prev Is Nothing Then
                                    Prev = _CurrentSequenceLogDisplayItems.Where(Function(l) l.SequenceBaseDateTimeUtc = Date.UtcNow.Date.AddHours(Date.UtcNow.Hour) And
                   l.ItemType = MyriadItemTypes.HourStartItemNewsAsText And l.ItemSequence.Reference = 0). _
                   Select(Function(l) l).FirstOrDefault
                                End If

                                ':::: Otherwise just find something that is within the current houer and has not finished
                                If Prev Is Nothing Then
                                    Prev = _CurrentSequenceLogDisplayItems.Where(Function(l) l.SequenceBaseDateTimeUtc >= Date.UtcNow.Date.AddHours(Date.UtcNow.Hour) And
                       l.EstimatedStartDateTimeUtc >= Date.UtcNow). _
                       Select(Function(l) l).FirstOrDefault
                                End If

                                ':::: If there is a currently running log item at top of display then display that
                                '      at the top, filling the space above any prev items 
                                If Prev IsNot Nothing Then
                                    Dim FirstItem As LogItem
                                    FirstItem = Prev
                                    Dim IndexOfFirst As Integer = _CurrentSequenceLogDisplayItems.IndexOf(Prev)
                                    ' Same one-item offset as for the QAE item, so the item before
                                    ' Prev shows above it.
                                    If IndexOfFirst > 0 Then FirstItem = _CurrentSequenceLogDisplayItems(IndexOfFirst - 1)

                                    _BaseLogItemSequence = FirstItem.ItemSequence

                                    '::::: Don't repaint anything if it's just the first/last log item displayed
                                    ' Already has a screen full 
                                    ' Just the top log item is changed
                                    If RepeatCount = 1 And IndexOfFirst > 0 And IndexOfFirst + _NumberItemsToDisplay * 1.5 > _CurrentSequenceLogDisplayItems.Count Then

                                    Else
                                        Await SetLogViewItemsAsync(LogView.PreserveLogViewSelection.DontSelect)
                                        _VisibleLogViewItems.HighlitSequence = Prev.ItemSequence
                                        Exit For
                                    End If
                                End If
                            End If
                        End If
                    End If

                    ' Reached only when the pass did not display anything. The re-read keeps the
                    ' current sequence and delays the restart notification.
                    Await Me.ReadAndUpdateLogDisplayAsync(PreserveLogViewSelection.PreserveSequence, False, RestartNotificationEnum.Delayed, False)
                Next
            End If

        Catch ex As Exception
        Finally
            ' Runs only for calls that got past the early exits, which call [End] themselves.
            _JumpToNowInProgress = False
            IsFollowingPlayback = True
            [End]()
        End Try
    End Function
#End Region

    End Class
