' Represents one unit of work in a mass media processing run: the action to perform, a delegate
' that takes this item, the target media item, and the item's status, progress and result text.
' Every property setter except ProcessingFunction raises PropertyChanged only when the stored
' value actually changes, so a bound view refreshes as Status, Progress or ResultDescription move
' along. The delegate's parameter is the item itself, so whatever runs it can report back through
' these same properties.
Imports System.ComponentModel

Public Class MassMediaProcessingItem
    Implements System.ComponentModel.INotifyPropertyChanged

#Region "Property changed"

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' The name passed must match the property name exactly, or bound listeners will not refresh
    ''' that property.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' The Description attributes hold display text for each action and are not read anywhere in
    ''' this class.
    ''' </summary>
    Public Enum ProcessActionEnum
        <Description("Normalise")> Normalise
        <Description("Create Peak file")> GeneratePeakFile
        <Description("Auto-Extro")> AutoExtro
        <Description("Write file metadata")> WriteFileMetadata
    End Enum

    ''' <summary>
    ''' Because Queued is the first member (value 0), a new item's _Status starts as Queued without
    ''' being set.
    ''' </summary>
    Public Enum ProcessStatusEnum
        Queued
        Processing
        Succeeded
        Failed
        Cancelled
        Skipped
    End Enum

    Private _Action As ProcessActionEnum
    ''' <summary>
    ''' The setter for this field raises no PropertyChanged, unlike the other properties.
    ''' </summary>
    Private _ProcessingFunction As Action(Of MassMediaProcessingItem)
    Private _MediaItem As MyriadMediaEngineCore5.MediaItem
    Private _Status As ProcessStatusEnum
    Private _Progress As Integer
    Private _ResultDescription As String

#End Region

    Public Property Action As ProcessActionEnum
        Get
            Return Me._Action
        End Get
        Set(ByVal value As ProcessActionEnum)
            If Not Me._Action.Equals(value) Then
                Me._Action = value
                NotifyPropertyChanged("Action")
            End If
        End Set
    End Property

    Public Property ProcessingFunction As Action(Of MassMediaProcessingItem)
        Get
            Return Me._ProcessingFunction
        End Get
        Set(ByVal value As Action(Of MassMediaProcessingItem))
            Me._ProcessingFunction = value
        End Set
    End Property

    Public Property MediaItem As MyriadMediaEngineCore5.MediaItem
        Get
            Return Me._MediaItem
        End Get
        Set(ByVal value As MyriadMediaEngineCore5.MediaItem)
            ' When the field is Nothing, the value is always stored and notified, so assigning
            ' Nothing to a fresh item still raises an event; otherwise Equals decides.
            If Me._MediaItem Is Nothing OrElse Not Me._MediaItem.Equals(value) Then
                Me._MediaItem = value
                NotifyPropertyChanged("MediaItem")
            End If
        End Set
    End Property

    Public Property Status As ProcessStatusEnum
        Get
            Return Me._Status
        End Get
        Set(ByVal value As ProcessStatusEnum)
            If Not Me._Status.Equals(value) Then
                Me._Status = value
                NotifyPropertyChanged("Status")
            End If
        End Set
    End Property

    Public Property Progress As Integer
        Get
            Return Me._Progress
        End Get
        Set(ByVal value As Integer)
            ' Any Integer is accepted with no range check.
            If Not Me._Progress.Equals(value) Then
                Me._Progress = value
                NotifyPropertyChanged("Progress")
            End If
        End Set
    End Property

    Public Property ResultDescription As String
        Get
            Return Me._ResultDescription
        End Get
        Set(ByVal value As String)
            ' The Nothing check works the same way as for MediaItem, so the first assignment on a
            ' new item always notifies.
            If Me._ResultDescription Is Nothing OrElse Not Me._ResultDescription.Equals(value) Then
                Me._ResultDescription = value
                NotifyPropertyChanged("ResultDescription")
            End If
        End Set
    End Property

End Class
