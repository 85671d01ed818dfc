#If BR_VBP_GRIDPLAY Then

Imports System.Transactions
Imports System.Windows.Threading
Imports System.Security
Imports GaldeLio.MyriadDatabaseCore5.Ui
Imports GaldeLio.Multimedia5.Engine
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Extensions
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadCore5.Controls.WPF
Imports GaldeLio.MyriadCore5.Data
Imports GaldeLio.MyriadCore5.Handlers
Imports GaldeLio.MyriadCore5.MediaExplorer
Imports GaldeLio.MyriadCore5.OpenMedia
Imports GaldeLio.MyriadCore5.OpenPresentation
Imports GaldeLio.MyriadCore5.SmoothStream
Imports GaldeLio.MyriadCore5.Syndications
Imports DevComponents.WPF.Controls
Imports HtmlAgilityPack
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.Common5.Metrics
Imports System.Collections.Concurrent
Imports System.Windows.Media.Animation

Imports GaldeLio.SmoothStream5
Imports Media = GaldeLio.MyriadDatabaseCore5.Media

Partial Public Class MediaGridView
    Inherits System.Windows.Controls.UserControl

#Region "Members"

#Region "Methods: Scroll Items"

    Private Async Sub RefreshDisplayAsync()
        'In original 'RefreshDisplay', context is Task Page item move, typically on period move; mediaItem always nothing
        ___BRDebug.EnterMethod()
        ' The stack trace is taken here so it starts in this method, which is how the caller type
        ' is found.
        Dim callerType As PlayoutCoreShared.DelegateCommandCallerTypeEnum = PlayoutCoreShared.GetDelegateCommandCallerType(New System.Diagnostics.StackTrace())
        Dim properties As New Dictionary(Of String, String) From {{"callerType", callerType.ToString()}}

        MetricsWatcher.TrackEvent("RefreshDisplay", properties, Nothing)

        Await UpdateMediaDisplayAsync(MediaItemSelection.PreserveIndex, False)
        ___BRDebug.ExitMethod()
    End Sub

    Private Async Sub ScrollItemUpAsync()
        'This is a change in behaviour: previously wasn't rereading DB with Ctrl+Up First Row press
        If _AllViewModelItems.SelectedIndex > 0 Then
            _AllViewModelItems.SelectedIndex -= 1
        Else
            If _BaseMediaId > 1 Then
                Dim newBaseMediaId As Long = Math.Max(CType(1, Long), _BaseMediaId - _NumberRows)
                Dim newSelectionIndex As Integer = CInt(_BaseMediaId - 1 - newBaseMediaId)
                SetBaseMediaId(newBaseMediaId, True)
                ' Selects the Id just before the old first slot, e.g. base 21 with 10 rows
                ' becomes base 11 and index 9 selects Id 20.
                Await UpdateMediaDisplayAsync(CType(newSelectionIndex, MediaGridView.MediaItemSelection), False)
            End If
        End If
    End Sub
    Private Async Sub ScrollItemDownAsync()
        If MyriadDatabase.IsMediaIdValid(_AllViewModelItems.SelectedMediaId + 1) Then
            Dim prevSelectionIndex As Integer = _AllViewModelItems.SelectedIndex
            If prevSelectionIndex < _AllViewModelItems.Count - 1 Then
                _AllViewModelItems.SelectedIndex = prevSelectionIndex + 1
            Else
                SetBaseMediaId(_BaseMediaId + _NumberRows, True)
                ' Selects the first slot of the last column, the Id just after the old last slot,
                ' e.g. 40 items, 10 rows, base 1 becomes base 11 and index 30 selects Id 41.
                Await UpdateMediaDisplayAsync(CType(_AllViewModelItems.Count - Me.NumberRows, MediaGridView.MediaItemSelection), False)
            End If
        End If
    End Sub

    Private Async Sub ScrollItemLeftAsync()
        Dim prevSelectionIndex As Integer = _AllViewModelItems.SelectedIndex
        If prevSelectionIndex >= _NumberRows Then
            _AllViewModelItems.SelectedIndex = prevSelectionIndex - _NumberRows
        Else
            Dim prevBaseMediaId As Long = _BaseMediaId
            If _BaseMediaId > 1 Then
                SetBaseMediaId(Math.Max(CType(1, Long), prevBaseMediaId - _NumberRows), True)
                ' Keeping the index shows the Id one row before, e.g. base 11, index 3 (Id 14)
                ' becomes base 1, index 3 (Id 4).
                Await UpdateMediaDisplayAsync(MediaGridView.MediaItemSelection.PreserveIndex, False)
            End If
        End If
    End Sub

    Private Async Sub ScrollItemRightAsync()
        Debug.WriteLine("### Scroll Right")

        ' The higher possible Media Id for a grid - not - necesarilly existing Media Id.
        Dim maxGridMediaId As Long = MyriadDatabase.MaxMediaId + Me._NumberRows
        ' Since maxGridMediaId is MaxMediaId plus one row, this test is the same as
        ' SelectedMediaId >= MaxMediaId, so the last media Id never moves right.
        If maxGridMediaId <= _AllViewModelItems.SelectedMediaId + Me._NumberRows Then
            ' there is no next page in the grid.
            Return
        End If

        Dim prevSelectionIndex As Integer = _AllViewModelItems.SelectedIndex
        ' Media Id one column to the right, as slot Ids follow the base in index order.
        Dim newMediaId As Long = Me._BaseMediaId + prevSelectionIndex + Me._NumberRows
        ' CType to Integer throws OverflowException if the Id exceeds Integer.MaxValue.
        If MyriadDatabase.Media.IsMediaIdValid(CType(newMediaId, Integer)) = False Then
            ' New Media ID is higher than the last media Id in the DB for a grid media.
            Return
        End If

        If prevSelectionIndex < _AllViewModelItems.Count - Me._NumberRows Then
            _AllViewModelItems.SelectedIndex = prevSelectionIndex + Me._NumberRows
        Else
            ' The integrity of the media Id catches the case of the index containing media
            ' in the DB, but not yet visible on the grid so that there is no itemReference
            ' and so the effective next item does not yet exists.
            ' I check if the new baseMediaId does not surpass maxMediaId
            Dim newBaseMediaId As Long = Me._BaseMediaId + Me._NumberRows
            If MyriadDatabase.Media.IsMediaIdValid(CType(newBaseMediaId, Integer)) = False Then
                ' New Base Media ID is higher than the last media Id in the DB for a grid media.
                Return
            End If

            SetBaseMediaId(newBaseMediaId, True)
            Await UpdateMediaDisplayAsync(MediaGridView.MediaItemSelection.PreserveIndex, False)
        End If
    End Sub

#End Region 'Methods: Scroll Items

#Region "Methods: Scroll Pages"

    ''' <summary>
    ''' Wraps the async function so a command can call it; the Boolean result is dropped.
    ''' </summary>
    Private Async Sub ScrollPageLeft(jumpBy As Object)
        Await ScrollPageLeftAsync(jumpBy)
    End Sub
    Public Async Function ScrollPageLeftAsync(jumpBy As Object) As Task(Of Boolean)
        Dim newBaseMediaId As Long
        ' Already at the first Id, so nothing moves and False is returned.
        If _BaseMediaId <= 1 Then Return False

        Dim jumpByValue As Integer = 0
        If jumpBy IsNot Nothing Then
            Try
                ' A value that is not a whole number leaves 0, so a full page of the current item
                ' count is used.
                Integer.TryParse(jumpBy.ToString, jumpByValue)
            Catch ex As Exception
            End Try
        End If
        If jumpByValue > 0 Then
            newBaseMediaId = _BaseMediaId - jumpByValue
        Else
            newBaseMediaId = _BaseMediaId - Me._AllViewModelItems.Count
        End If
        ' Clamps to the first Id, e.g. base 15 jumping 20 starts at 1.
        If newBaseMediaId < 1 Then newBaseMediaId = 1

        SetBaseMediaId(newBaseMediaId, True)
        Return Await UpdateMediaDisplayAsync(MediaGridView.MediaItemSelection.PreserveIndex, False)
    End Function

    Private Async Sub ScrollPageRight(jumpBy As Object)
        Await ScrollPageRightAsync(jumpBy)
    End Sub
    Public Async Function ScrollPageRightAsync(jumpBy As Object) As Task(Of Boolean)
        Dim newBaseMediaId As Long

        Dim jumpByValue As Integer = 0
        If jumpBy IsNot Nothing Then
            Try
                Integer.TryParse(jumpBy.ToString, jumpByValue)
            Catch ex As Exception
            End Try
        End If
        If jumpByValue > 0 Then
            newBaseMediaId = Me._BaseMediaId + CType(jumpBy, Integer)
            ' Caps the jump so the page starts no later than MaxMediaId minus the visible count,
            ' e.g. max 500, 40 items, base 450 jumping 100 gives 460 instead of 550.
            newBaseMediaId = Math.Max(Me._BaseMediaId, Math.Min(newBaseMediaId, CType(MyriadDatabase.MaxMediaId - Me._AllViewModelItems.Count, Long)))
        Else
            newBaseMediaId = Me._BaseMediaId + Me._AllViewModelItems.Count
        End If

        ' With no clamp on the default full-page step, a base past the last valid Id is refused
        ' here and the page stays put.
        If MyriadDatabase.Media.IsMediaIdValid(CType(newBaseMediaId, Integer)) = False Then
            Return False
        End If

        SetBaseMediaId(newBaseMediaId, True)
        Return Await UpdateMediaDisplayAsync(MediaGridView.MediaItemSelection.PreserveIndex, False)
    End Function

#End Region 'Methods: Scroll Pages

#End Region 'Members

End Class

#End If
