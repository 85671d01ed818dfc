Option Explicit On
Option Strict On

Imports System.ComponentModel
Imports System.IO
Imports GaldeLio.Common5
Imports GaldeLio.Multimedia5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.DbCoreShared
Imports GaldeLio.MyriadDatabaseCore5.OrientationEnum
Imports GaldeLio.MyriadMediaEngineCore5
Imports DevComponents.Wpf.Controls
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Automation
Imports System.Windows.Automation.Peers
Imports System.Windows.Automation.Provider
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadDatabaseCore5.Ui
Imports DevComponents.WpfRibbon
Imports GongSolutions.Wpf.DragDrop
Imports System.Windows.Controls

Partial Public Class LogView
#Region "Members"
    Inherits UserControl
    Implements INotifyPropertyChanged				'Implements a property changed notifier, so changes to variables can be tracked.
    Implements IDragSource
    Implements IDropTarget
    Implements IViewTileSmartInfoSource
    Implements GaldeLio.MyriadDatabaseCore5.IViewTileDatabase
    Implements GaldeLio.MyriadDatabaseCore5.IViewTileDatabaseBasic
    Implements GaldeLio.MyriadDatabaseCore5.IViewTileStation
    Implements IViewTilePlayout
    Implements IViewTileEngine
    Implements IViewTileQae
    Implements IViewTileHardware
    Implements IViewTileScheduledLog
    Implements IViewTileNotification
    Implements IViewTilePreferences
    Implements IJogable

#End Region

#Region "Events interactivity"

#End Region

#Region "Methods"

    '' Scroll the LogView down by the given number of items. 
    Private Async Sub ScrollDownByAsync(numberItems As Integer)
        '' User is Active
        UpdateUserLastActive()

        If _VisibleLogViewItems Is Nothing OrElse _CurrentSequenceLogDisplayItems Is Nothing OrElse _Log Is Nothing Then
            Exit Sub
        End If

        ' Scrolling is an Async Sub, so repeated key or wheel events can start a second scroll
        ' before the first has awaited its read. This flag drops those calls instead of queueing
        ' them.
        If _IsScrolling Then
            ''Already busy scrolling, so don't do anything.
            Exit Sub
        End If

        _IsScrolling = True

        '' Scroll by the given number of items
        Try
            Dim highlitIndexNew = _VisibleLogViewItems.HighlitIndex + numberItems

            ' The new highlight falls past the last visible row, so the window must move down
            ' rather than just move the highlight.
            If highlitIndexNew > _VisibleLogViewItems.Count - 1 Then
                '' Need to read the next item and then make it visible at bottom.
                Dim indexInItemsBase As Integer = 0
                If _CurrentSequenceLogDisplayItems IsNot Nothing Then
                    indexInItemsBase = _CurrentSequenceLogDisplayItems.IndexOfItemSequence(_VisibleLogViewItems.HighlitSequence)
                End If
                ' An unknown or first item gives zero or less here, so it is treated as the top of
                ' the loaded items.
                If indexInItemsBase <= 0 Then
                    indexInItemsBase = 0
                End If

                ' The move would reach the end of the loaded display items, so the log is re-read
                ' around a new base instead of only re-slicing what is already loaded.
                If indexInItemsBase + numberItems + _NumberItemsToDisplay >= _CurrentSequenceLogDisplayItems.Count Then
                    ' This base puts the new highlit item on the bottom row. For example, with
                    ' index 10, one item and 8 rows, the base is 10 - 8 + 1 + 1 = 4, so rows 4 to
                    ' 11 show with 11 at the bottom. It is clamped so a short log still gives a
                    ' valid index.
                    Dim indexBase = ToRange(indexInItemsBase - _NumberItemsToDisplay + numberItems + 1, 0, _CurrentSequenceLogDisplayItems.Count - 1)
                    _BaseLogItemSequence = _CurrentSequenceLogDisplayItems(indexBase).ItemSequence
                    Await ReadAndUpdateLogDisplayAsync(PreserveLogViewSelection.DontSelect, True, RestartNotificationEnum.Delayed, False)
                Else
                    Dim indexBase = indexInItemsBase - _NumberItemsToDisplay + numberItems + 1
                    If indexBase >= 0 And indexBase < _CurrentSequenceLogDisplayItems.Count Then
                        _BaseLogItemSequence = _CurrentSequenceLogDisplayItems(indexBase).ItemSequence
                    End If
                    Await SetLogViewItemsAsync(PreserveLogViewSelection.DontSelect)
                End If

                ' After the window moves, the highlight always sits on the bottom row.
                _VisibleLogViewItems.HighlitIndex = _VisibleLogViewItems.Count - 1
            Else
                '' Just select the next item
                _VisibleLogViewItems.HighlitIndex = highlitIndexNew
            End If
        Catch ex As Exception
            ' Ignore
        End Try

        ' This is reached even when scrolling fails, because the catch swallows the error, so the
        ' flag can't stay stuck on.
        _IsScrolling = False
    End Sub

    '' Re-read the log display when the number of items that fit has changed.
    Private Async Sub LogItemsListBox_SizeChanged(sender As Object, e As SizeChangedEventArgs)

        ' The log is re-read only when the number of rows that fit has changed, and the
        ' highlighted position is kept.
        If RecalculateLogItemDisplayCount() Then
            Await ReadAndUpdateLogDisplayAsync(PreserveLogViewSelection.PreserveIndex, True, RestartNotificationEnum.Delayed, True)
        End If
    End Sub

    Private Async Sub ToggleQaeModeAsync()

        '' Capture variables
        Dim qae = _Qae

        '' Change QaeMode
        If qae.QaeState.Mode = DbCoreShared.QaeModeEnum.Preview Then
            Dim mainItemSequence As LogItemSequence
            ' A missing highlit item is ignored here. The checks below then fall back to the first
            ' visible item, then to the current time.
            Try
                mainItemSequence = _VisibleLogViewItems.HighlitItem.LogItem.ItemSequence
            Catch ex As Exception
            End Try
            If mainItemSequence.SequenceBase = 0 AndAlso _VisibleLogViewItems IsNot Nothing AndAlso _VisibleLogViewItems.Count > 0 Then
                Try
                    mainItemSequence = _VisibleLogViewItems.FirstOrDefault().LogItem.ItemSequence
                Catch ex As Exception
                End Try
            End If
            If mainItemSequence.SequenceBase = 0 Then
                '' create a blank sequence at the current time.
                mainItemSequence = New LogItemSequence(LogItemSequence.GetSequenceBaseFromUtcDateTime(DateTime.UtcNow), 0)
            End If

            '' If we are leaving Preview and the user has selected a distant hour then,
            ''     ask if they really mean to play from there.
            If _Qae.PromptIfUserHasSelectedDistantHour(mainItemSequence) Then
                ' The mode change runs off the UI thread. From Preview the target is WithTrace.
                Await Task.Run(
                    Function() qae.ChangeQaeMode(If(qae.QaeState.Mode = DbCoreShared.QaeModeEnum.Preview, DbCoreShared.QaeModeEnum.WithTrace, DbCoreShared.QaeModeEnum.Preview),
                            mainItemSequence))
            End If
        Else
            ' Outside Preview there is no prompt. It returns to Preview from the engine's own
            ' current main item.
            Await Task.Run(
                Function() qae.ChangeQaeMode(If(qae.QaeState.Mode = DbCoreShared.QaeModeEnum.Preview, DbCoreShared.QaeModeEnum.WithTrace, DbCoreShared.QaeModeEnum.Preview),
                        qae.QaeState.MainItemSequence))
        End If
    End Sub

    ''' <summary>
    ''' Changes or cycles the current Qae playout mode.
    ''' </summary>
    ''' <param name="newMode">Optional new mode to be set. If not provided, then the Qae Playout Mode advances around a loop of modes.</param>
    ''' <remarks>
    ''' Ensures that an recent/current selected point is passed so that the Qae playout mode change is known to be current and not by accident.
    ''' </remarks>
    Private Async Sub ChangeQaeModeAsync(newMode As DbCoreShared.QaeModeEnum?)
        '' Change QaeMode
        If _Qae?.QaeState Is Nothing Then
            ' Without an engine state there is no mode to change or cycle from.
            Exit Sub
        End If

        '' Change QaeMode
        If Not newMode.HasValue() Then
            '' Cycle through modes
            newMode = CType(255, DbCoreShared.QaeModeEnum)
        End If

        Dim mainItemSequence As LogItemSequence
        Try
            ' When already playing, the engine's own main item is kept so the change applies where
            ' playout is. In Preview, the user's highlighted item is used.
            If _Qae.QaeState.Mode <> DbCoreShared.QaeModeEnum.Preview Then
                mainItemSequence = _Qae.QaeState.MainItemSequence
            Else
                mainItemSequence = _VisibleLogViewItems.HighlitItem.LogItem.ItemSequence
            End If
            ' Without a reference, the first active item that has a real log item is used.
            If mainItemSequence.Reference = 0 Then
                mainItemSequence = _Qae.ActiveItems.Items.Where(Function(q) q.LogItem IsNot Nothing AndAlso q.LogItem.Reference > 0).Select(Function(q) q.LogItem.ItemSequence).FirstOrDefault()
            End If
        Catch ex As Exception
        End Try
        If mainItemSequence.SequenceBase = 0 And _VisibleLogViewItems IsNot Nothing AndAlso _VisibleLogViewItems.Count > 0 Then
            Try
                mainItemSequence = _VisibleLogViewItems.FirstOrDefault().LogItem.ItemSequence
            Catch ex As Exception
            End Try
        End If
        If mainItemSequence.SequenceBase = 0 Then
            mainItemSequence = New LogItemSequence(LogItemSequence.GetSequenceBaseFromUtcDateTime(DateTime.UtcNow), 0)
        End If

        '' If we are leaving Preview and the user has selected a distant hour then,
        ''     ask if they really mean to play from there.
        If newMode.Value = DbCoreShared.QaeModeEnum.Preview OrElse _Qae.QaeState.Mode <> DbCoreShared.QaeModeEnum.Preview OrElse
            _Qae.PromptIfUserHasSelectedDistantHour(mainItemSequence) Then
            Await Task.Run(Function() _Qae.ChangeQaeMode(newMode.Value, mainItemSequence))
        End If

    End Sub

    ''' <summary>
    ''' Mixes the selected items down to an audio file.
    ''' </summary>
    Private Async Sub ExecuteMixdownSelection()
        Dim audioFormat As New AudioFormat
        Dim formatChooserSections = (AudioFormat.FormatChooserSectionEnum.CommonFormats Or AudioFormat.FormatChooserSectionEnum.CustomFormats Or
            AudioFormat.FormatChooserSectionEnum.Other)
        ' Cancelling the format chooser aborts the mixdown before any items are read.
        If Not audioFormat.ShowFormatChooser(AudioFormat.FormatTypeEnum.AudioVideo, formatChooserSections) Then
            Exit Sub
        End If

        '' Get selected items.
        Dim itemSequenceFirst = SelectionStartItemSequence
        Dim itemSequenceLast = SelectionEndItemSequence

        ' The selection may be made upwards, so the ends are swapped to keep the read range in
        ' order.
        If itemSequenceFirst.IsAfter(itemSequenceLast) Then
            itemSequenceFirst = SelectionEndItemSequence
            itemSequenceLast = SelectionStartItemSequence
        End If

        '' Mixdown file
        Dim exportedFilename As String = ""
        Dim logItems = _Log.ReadItems(itemSequenceFirst, itemSequenceLast, LogItem.AdditionalInfoEnum.All, "", False)
        exportedFilename = Await MixdownLogItemsToFileAsync(logItems, exportedFilename, audioFormat)

        '' Offer to show new mixdown file location
        If exportedFilename > "" AndAlso _CurrentUser?.Preferences?.MediaItems?.PromptShowInExplorerAfterExport = True Then
            If MessageBox.Show($"The selected Log items have been mixed to '{exportedFilename}'," + vbCrLf + vbCrLf + "Do you want to see it in Explorer?",
                               GetApplicationTitle,
                               MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes Then
                Try
                    ' The quotes keep paths with spaces intact. A failure to open Explorer is
                    ' ignored because the file already exists.
                    Process.Start("explorer.exe", "/select,""" & exportedFilename & """")
                Catch ex As Exception

                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Creates a new Media Item from currently selected items.
    ''' </summary>
    Private Async Sub ExecuteMixdownSelectionToMediaItem()
        '' Get selected items.
        Dim itemSequenceFirst = SelectionStartItemSequence
        Dim itemSequenceLast = SelectionEndItemSequence

        ' The ends are swapped for an upward selection, the same as for the file mixdown.
        If itemSequenceFirst.IsAfter(itemSequenceLast) Then
            itemSequenceFirst = SelectionEndItemSequence
            itemSequenceLast = SelectionStartItemSequence
        End If

        '' Mixdown file
        Dim logItems = _Log.ReadItems(itemSequenceFirst, itemSequenceLast, LogItem.AdditionalInfoEnum.All, "", False)
        Await MixdownToMediaItemAsync(logItems)
    End Sub
#End Region
End Class
