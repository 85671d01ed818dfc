Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Threading
Imports GaldeLio.Multimedia5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.SmoothStream5

''' <summary>
''' One log item of the segue being edited: where it sits in the segue's timeline, its waveform,
''' and its volume points (in media time) with the lines drawn between them.
''' </summary>
Public Class SegueEditorItem
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>A volume line: from one volume point to the next.</summary>
    Public Class VolumeInstruction
        Public ReadOnly Property StartVolumePoint As MediaVolumePoint
        Public ReadOnly Property EndVolumePoint As MediaVolumePoint
        Public Sub New(startVolumePoint As MediaVolumePoint, endVolumePoint As MediaVolumePoint)
            Me.StartVolumePoint = startVolumePoint
            Me.EndVolumePoint = endVolumePoint
        End Sub
    End Class

    Public Sub New(viewModel As QaeLogItemViewModel)
        QaeLogItemViewModel = viewModel
        UpdateOriginalsFromLogItem()
    End Sub

    Public ReadOnly Property QaeLogItemViewModel As QaeLogItemViewModel

    Public ReadOnly Property LogItem As LogItem
        Get
            Return QaeLogItemViewModel?.LogItem
        End Get
    End Property

#Region "Timeline"

    Private _IndexInSegue As Integer
    Private _StartTimeInSegue As TimeSpan
    Private _DisplayLength As TimeSpan
    Private _ExtroTimeInSegue As TimeSpan
    Private _FirstActionTime As TimeSpan
    Private _ItemWillBeSwept As Boolean
    Private _HasStarted As Boolean
    Private _ShowCanChangeChainTypeButton As Boolean

    Public Property IndexInSegue As Integer
        Get
            Return _IndexInSegue
        End Get
        Set(value As Integer)
            If _IndexInSegue <> value Then
                _IndexInSegue = value
                NotifyPropertyChanged("IndexInSegue")
            End If
        End Set
    End Property

    ''' <summary>When the item starts, from the start of the segue.</summary>
    Public Property StartTimeInSegue As TimeSpan
        Get
            Return _StartTimeInSegue
        End Get
        Set(value As TimeSpan)
            If _StartTimeInSegue <> value Then
                _StartTimeInSegue = value
                NotifyPropertyChanged("StartTimeInSegue")
                NotifyPropertyChanged("EndTimeInSegue")
            End If
        End Set
    End Property

    ''' <summary>How long the item shows in the timeline.</summary>
    Public Property DisplayLength As TimeSpan
        Get
            Return _DisplayLength
        End Get
        Set(value As TimeSpan)
            If _DisplayLength <> value Then
                _DisplayLength = value
                NotifyPropertyChanged("DisplayLength")
                NotifyPropertyChanged("EndTimeInSegue")
            End If
        End Set
    End Property

    Public ReadOnly Property EndTimeInSegue As TimeSpan
        Get
            Return _StartTimeInSegue + _DisplayLength
        End Get
    End Property

    ''' <summary>When the next item starts (this item's extro), from the start of the segue.</summary>
    Public Property ExtroTimeInSegue As TimeSpan
        Get
            Return _ExtroTimeInSegue
        End Get
        Set(value As TimeSpan)
            If _ExtroTimeInSegue <> value Then
                _ExtroTimeInSegue = value
                NotifyPropertyChanged("ExtroTimeInSegue")
            End If
        End Set
    End Property

    ''' <summary>How far into the item the next one acts: its start after a sweeper, else its main length.</summary>
    Public Property FirstActionTime As TimeSpan
        Get
            Return _FirstActionTime
        End Get
        Set(value As TimeSpan)
            If _FirstActionTime <> value Then
                _FirstActionTime = value
                NotifyPropertyChanged("FirstActionTime")
            End If
        End Set
    End Property

    ''' <summary>True for an item that plays over (sweeps) the one next to it.</summary>
    Public Property ItemWillBeSwept As Boolean
        Get
            Return _ItemWillBeSwept
        End Get
        Set(value As Boolean)
            If _ItemWillBeSwept <> value Then
                _ItemWillBeSwept = value
                NotifyPropertyChanged("ItemWillBeSwept")
                NotifyPropertyChanged("IsSweeper")
            End If
        End Set
    End Property

    ''' <summary>The item sweeps its neighbour, so moving it moves the sweep, not the sequence.</summary>
    Public ReadOnly Property IsSweeper As Boolean
        Get
            Return _ItemWillBeSwept
        End Get
    End Property

    ''' <summary>The item is linked to the one before it and starts with it.</summary>
    Public ReadOnly Property IsStartPinnedToPrevious As Boolean
        Get
            Return LogItem IsNot Nothing AndAlso LogItem.ChainType = LogItemChainTypeEnum.Sweep
        End Get
    End Property

    ''' <summary>The item has started playing (or recording) in the segue.</summary>
    Public Property HasStarted As Boolean
        Get
            Return _HasStarted
        End Get
        Set(value As Boolean)
            If _HasStarted <> value Then
                _HasStarted = value
                NotifyPropertyChanged("HasStarted")
            End If
        End Set
    End Property

    Public Property ShowCanChangeChainTypeButton As Boolean
        Get
            Return _ShowCanChangeChainTypeButton
        End Get
        Set(value As Boolean)
            If _ShowCanChangeChainTypeButton <> value Then
                _ShowCanChangeChainTypeButton = value
                NotifyPropertyChanged("ShowCanChangeChainTypeButton")
            End If
        End Set
    End Property

    ''' <summary>Segue time where the item was pressed for a move; negative when no move is under way.</summary>
    Public Property LeftMouseDownTime As TimeSpan = TimeSpan.FromSeconds(-1)

    ''' <summary>The item's start when the move began.</summary>
    Public Property LeftMouseDownOriginalStartTime As TimeSpan

#End Region

#Region "Peak file"

    Private _PeakFile As PeakFile
    Private _PeakFileScanNeeded As Boolean
    Private _HasDelayLoadedPeakFile As Boolean

    ''' <summary>The item's waveform.</summary>
    Public Property PeakFile As PeakFile
        Get
            Return _PeakFile
        End Get
        Set(value As PeakFile)
            If _PeakFile IsNot value Then
                _PeakFile = value
                NotifyPropertyChanged("PeakFile")
            End If
        End Set
    End Property

    ''' <summary>The waveform with the item's place in the log, so a reloaded segue can reuse it.</summary>
    Public ReadOnly Property PeakFileWithIndex As Pair(Of PeakFile, Integer)
        Get
            Return New Pair(Of PeakFile, Integer)(_PeakFile, If(LogItem?.SequenceIndex, -1))
        End Get
    End Property

    ''' <summary>The media has no peak file yet, so one must be made before the waveform shows.</summary>
    Public Property PeakFileScanNeeded As Boolean
        Get
            Return _PeakFileScanNeeded
        End Get
        Set(value As Boolean)
            If _PeakFileScanNeeded <> value Then
                _PeakFileScanNeeded = value
                NotifyPropertyChanged("PeakFileScanNeeded")
            End If
        End Set
    End Property

    ''' <summary>The waveform arrived after the segue was shown (made while it was displayed).</summary>
    Public Property HasDelayLoadedPeakFile As Boolean
        Get
            Return _HasDelayLoadedPeakFile
        End Get
        Set(value As Boolean)
            If _HasDelayLoadedPeakFile <> value Then
                _HasDelayLoadedPeakFile = value
                NotifyPropertyChanged("HasDelayLoadedPeakFile")
            End If
        End Set
    End Property

#End Region

#Region "Volume points"

    ''' <summary>
    ''' The volume points in media time, in order. Whoever changes them holds this semaphore; the
    ''' methods named BySyncLock take it themselves.
    ''' </summary>
    Public ReadOnly Property VolumeInstructionPoints As New List(Of MediaVolumePoint)

    Public ReadOnly Property VolumeInstructionPointSemaphore As New SemaphoreSlim(1)

    ''' <summary>The lines between consecutive volume points, as drawn.</summary>
    Public ReadOnly Property VolumeInstructions As New ObservableCollection(Of VolumeInstruction)

    ''' <summary>
    ''' Takes the display length and the volume points afresh from the log item (after its media
    ''' was read again).
    ''' </summary>
    Public Sub UpdateOriginalsFromLogItem()
        If LogItem Is Nothing Then Return
        DisplayLength = LogItem.TotalLength
        VolumeInstructionPoints.Clear()
        VolumeInstructionPoints.AddRange(LogItem.VolumePoints)
        CreateVolumeInstructionsFromPoints()
    End Sub

    Public Function HasVolumePoint(reference As MediaVolumePoint.ReferenceEnum) As Boolean
        Return GetVolumePoint(reference) IsNot Nothing
    End Function

    Public Function GetVolumePoint(reference As MediaVolumePoint.ReferenceEnum) As MediaVolumePoint
        Return VolumeInstructionPoints.FirstOrDefault(Function(p) p.Reference = reference)
    End Function

    ''' <summary>Takes out and returns the point with this reference, or Nothing when there is none.</summary>
    Public Function RemoveVolumeInstructionPoint(reference As Integer) As MediaVolumePoint
        Dim point = VolumeInstructionPoints.FirstOrDefault(Function(p) p.Reference = reference)
        If point IsNot Nothing Then VolumeInstructionPoints.Remove(point)
        Return point
    End Function

    ''' <summary>True when the user has set any point (one not generated automatically).</summary>
    Public ReadOnly Property HasAnyEditedVolumeInstructionPoints As Boolean
        Get
            Return VolumeInstructionPoints.Any(Function(p) Not p.IsAutoGenerated)
        End Get
    End Property

    Public Function HasAnyEditedVolumeInstructionPointsByType(pointType As MediaVolumePoint.PointTypeEnum) As Boolean
        Return VolumeInstructionPoints.Any(Function(p) p.PointType = pointType AndAlso Not p.IsAutoGenerated)
    End Function

    ''' <summary>
    ''' Marks every point of the same type as point (the whole intro or ending shape) as generated
    ''' or set by the user, so the shape is regenerated or kept as a whole.
    ''' </summary>
    Public Sub SetAllRelatedPointsAutoGenerated(point As MediaVolumePoint, isAutoGenerated As Boolean)
        If point Is Nothing Then Return
        For Each related In VolumeInstructionPoints.Where(Function(p) p.PointType = point.PointType)
            related.IsAutoGenerated = isAutoGenerated
        Next
    End Sub

    ''' <summary>Writes the volume points into the log item, which plays and saves them.</summary>
    Public Function SetVolumePointsIntoLogItemAsync() As Task
        If LogItem IsNot Nothing Then
            LogItem.VolumePoints.Clear()
            LogItem.VolumePoints.AddRange(VolumeInstructionPoints)
        End If
        Return Task.CompletedTask
    End Function

    ''' <summary>Rebuilds the drawn lines from the points, on the UI thread when there is one.</summary>
    Public Sub CreateVolumeInstructionsFromPoints()
        Dim points = VolumeInstructionPoints.ToList
        DispatchService.Invoke(Sub()
                                   VolumeInstructions.Clear()
                                   For i = 0 To points.Count - 2
                                       VolumeInstructions.Add(New VolumeInstruction(points(i), points(i + 1)))
                                   Next
                               End Sub)
    End Sub

    Public Sub ClearVolumeInstructions()
        VolumeInstructionPoints.Clear()
        CreateVolumeInstructionsFromPoints()
    End Sub

    ''' <summary>Adds a point at index (the point after the line clicked) and redraws.</summary>
    Public Sub InsertVolumeInstructionBySyncLock(index As Integer, point As MediaVolumePoint)
        SyncLock VolumeInstructionPoints
            VolumeInstructionPoints.Insert(ModGeneral.ToRange(index, 0, VolumeInstructionPoints.Count), point)
        End SyncLock
        CreateVolumeInstructionsFromPoints()
    End Sub

    ''' <summary>Removes the line's start point (never the first point); False when nothing was removed.</summary>
    Public Function RemoveVolumeInstructionStartBySyncLockAsync(instruction As VolumeInstruction) As Task(Of Boolean)
        Return RemoveInnerPointAsync(instruction?.StartVolumePoint)
    End Function

    ''' <summary>Removes the line's end point (never the last point); False when nothing was removed.</summary>
    Public Function RemoveVolumeInstructionEndBySyncLockAsync(instruction As VolumeInstruction) As Task(Of Boolean)
        Return RemoveInnerPointAsync(instruction?.EndVolumePoint)
    End Function

    Private Async Function RemoveInnerPointAsync(point As MediaVolumePoint) As Task(Of Boolean)
        If point Is Nothing Then Return False
        Await VolumeInstructionPointSemaphore.WaitAsync
        Try
            Dim index = VolumeInstructionPoints.IndexOf(point)
            If index <= 0 OrElse index >= VolumeInstructionPoints.Count - 1 Then Return False
            VolumeInstructionPoints.RemoveAt(index)
            Await SetVolumePointsIntoLogItemAsync()
            LogItem.SaveNeeded = True
        Finally
            VolumeInstructionPointSemaphore.Release()
        End Try
        CreateVolumeInstructionsFromPoints()
        Return True
    End Function

#End Region

End Class
