Imports System.Collections.ObjectModel
Imports System.ComponentModel

Namespace Common5
''' <summary>
''' The progress of a long job for a progress display: its own Caption, Progress and Success (as
''' a ProgressItem) are the job's overall ones, followed by the
''' list of actions (ProgressItem) the job works through; the CurrentAction… members refer to
''' the last action added. The display sets Cancel to ask the job to stop.
''' </summary>
Public Class ProgressClass
    Inherits ProgressItem

    Public Sub New()
        Me.New("", False)
    End Sub

    Public Sub New(newCaption As String)
        Me.New(newCaption, False)
    End Sub

    ''' <param name="supportsStartedFinished">True when the job reports its start and end through SetStarted and SetFinished.</param>
    Public Sub New(newCaption As String, supportsStartedFinished As Boolean)
        MyBase.New(newCaption)
        Me.SupportsStartedFinished = supportsStartedFinished
    End Sub

    Public ReadOnly Property SupportsStartedFinished As Boolean
    Public ReadOnly Property Actions As New ObservableCollection(Of ProgressItem)

    Private _MultiLineCaption As String = ""
    Public Property MultiLineCaption As String
        Get
            Return _MultiLineCaption
        End Get
        Set(value As String)
            SetField(_MultiLineCaption, value, NameOf(MultiLineCaption))
        End Set
    End Property

    Private _MultiLine As Boolean
    ''' <summary>When set, the display lists every action rather than only the current one.</summary>
    Public Property MultiLine As Boolean
        Get
            Return _MultiLine
        End Get
        Set(value As Boolean)
            SetField(_MultiLine, value, NameOf(MultiLine))
        End Set
    End Property

    Private _ShowSuccess As Boolean
    ''' <summary>When set, the display stays open at the end to show how each action went.</summary>
    Public Property ShowSuccess As Boolean
        Get
            Return _ShowSuccess
        End Get
        Set(value As Boolean)
            SetField(_ShowSuccess, value, NameOf(ShowSuccess))
        End Set
    End Property

    Private _Cancel As Boolean
    Public Property Cancel As Boolean
        Get
            Return _Cancel
        End Get
        Set(value As Boolean)
            SetField(_Cancel, value, NameOf(Cancel))
        End Set
    End Property

    Private _IsStarted As Boolean
    Public ReadOnly Property IsStarted As Boolean
        Get
            Return _IsStarted
        End Get
    End Property

    Private _IsFinished As Boolean
    Public ReadOnly Property IsFinished As Boolean
        Get
            Return _IsFinished
        End Get
    End Property

    Public Sub SetStarted()
        _IsFinished = False
        SetField(_IsStarted, True, NameOf(IsStarted))
    End Sub

    Public Sub SetFinished()
        SetField(_IsFinished, True, NameOf(IsFinished))
    End Sub

    ''' <summary>
    ''' Adds an action and returns its index in Actions, or -1 when it is already there (it is
    ''' then not added again).
    ''' </summary>
    Public Overridable Function AddAction(newAction As ProgressItem) As Integer
        If newAction Is Nothing OrElse Actions.Contains(newAction) Then Return -1
        Actions.Add(newAction)
        NotifyPropertyChanged(NameOf(CurrentActionCaption))
        Return Actions.Count - 1
    End Function

    ''' <summary>Adds an action with the given caption (see the other overload).</summary>
    Public Function AddAction(Optional newCaption As String = "") As Integer
        Return AddAction(New ProgressItem(newCaption))
    End Function

    ' The action the CurrentAction members refer to; one is added when the job has none yet.
    Private Function CurrentAction() As ProgressItem
        If Actions.Count = 0 Then AddAction(New ProgressItem(Caption))
        Return Actions(Actions.Count - 1)
    End Function

    Public Property CurrentActionCaption As String
        Get
            Return CurrentAction().Caption
        End Get
        Set(value As String)
            CurrentAction().Caption = value
            NotifyPropertyChanged(NameOf(CurrentActionCaption))
        End Set
    End Property

    Public Property CurrentActionProgress As Double
        Get
            Return CurrentAction().Progress
        End Get
        Set(value As Double)
            CurrentAction().Progress = value
            NotifyPropertyChanged(NameOf(CurrentActionProgress))
        End Set
    End Property

    Public Property CurrentActionSuccess As ProgressItem.SuccessEnum
        Get
            Return CurrentAction().Success
        End Get
        Set(value As ProgressItem.SuccessEnum)
            CurrentAction().Success = value
            NotifyPropertyChanged(NameOf(CurrentActionSuccess))
        End Set
    End Property

End Class

''' <summary>One action of a job's progress (see ProgressClass).</summary>
Public Class ProgressItem
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub NotifyPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Protected Sub SetField(Of T)(ByRef field As T, value As T, propertyName As String)
        If Object.Equals(field, value) Then Return
        field = value
        NotifyPropertyChanged(propertyName)
    End Sub

    Public Enum SuccessEnum As Integer
        NotFinished = 0
        Success = 1
        Failed = 2
        ''' <summary>The same outcome as Failed.</summary>
        Failure = Failed
    End Enum

    Public Sub New()
        Me.New("")
    End Sub

    Public Sub New(newCaption As String)
        _Caption = newCaption
    End Sub

    Private _Caption As String
    Public Property Caption As String
        Get
            Return _Caption
        End Get
        Set(value As String)
            SetField(_Caption, value, NameOf(Caption))
        End Set
    End Property

    Private _Progress As Double
    ''' <summary>Progress of this action in percent.</summary>
    Public Property Progress As Double
        Get
            Return _Progress
        End Get
        Set(value As Double)
            SetField(_Progress, value, NameOf(Progress))
        End Set
    End Property

    Private _Success As SuccessEnum
    Public Property Success As SuccessEnum
        Get
            Return _Success
        End Get
        Set(value As SuccessEnum)
            SetField(_Success, value, NameOf(Success))
        End Set
    End Property

    ''' <summary>Takes over the state that a job reported through an IProgress(Of ProgressReason).</summary>
    Public Sub AddReason(reason As ProgressReason)
        If reason?.Progress Is Nothing Then Return
        Select Case reason.Reason
            Case ProgressReason.ReasonEnum.Started
                Progress = 0
                Success = SuccessEnum.NotFinished
            Case ProgressReason.ReasonEnum.Finished
                Progress = reason.Progress.CurrentActionProgress
                Success = If(reason.Progress.Cancel, SuccessEnum.Failed, SuccessEnum.Success)
            Case Else
                Progress = reason.Progress.CurrentActionProgress
        End Select
    End Sub
End Class

''' <summary>Why a job reports its progress (passed through IProgress(Of ProgressReason)).</summary>
Public Class ProgressReason
    Public Enum ReasonEnum As Integer
        Started
        Progress
        Status
        Finished
    End Enum

    Public Sub New(progress As ProgressClass, reason As ReasonEnum)
        Me.Progress = progress
        Me.Reason = reason
    End Sub

    Public ReadOnly Property Progress As ProgressClass
    Public ReadOnly Property Reason As ReasonEnum
End Class
End Namespace
