Imports System.ComponentModel
Imports GaldeLio.AudioMonitorCore5

''' <summary>
''' What the audio monitor tile shows of one monitor: its levels, whether it is silent and its
''' connection. Follows the monitor's own change notifications.
''' </summary>
Public Class AudioMonitorViewModel
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' Held WithEvents so the monitor's own PropertyChanged reaches the handler below; it is set
    ''' only in the constructor, so one view model follows one monitor for its whole life.
    ''' </summary>
    Private WithEvents _AudioMonitor As AudioMonitorBase
    Public ReadOnly Property AudioMonitor As AudioMonitorBase
        Get
            Return _AudioMonitor
        End Get
    End Property

    Public Sub New(monitor As AudioMonitorBase)
        _AudioMonitor = monitor
    End Sub

    ''' <summary>
    ''' With no monitor the tile reads as idle: both levels 0, IsSilent False and an empty
    ''' ConnectionCaption, so bindings never meet a null.
    ''' </summary>
    Public ReadOnly Property LeftLevel As Double
        Get
            Return If(_AudioMonitor Is Nothing, 0, _AudioMonitor.Levels.LeftLevel)
        End Get
    End Property

    Public ReadOnly Property RightLevel As Double
        Get
            Return If(_AudioMonitor Is Nothing, 0, _AudioMonitor.Levels.RightLevel)
        End Get
    End Property

    Public ReadOnly Property IsSilent As Boolean
        Get
            Return _AudioMonitor IsNot Nothing AndAlso _AudioMonitor.IsSilent
        End Get
    End Property

    Public ReadOnly Property ConnectionCaption As String
        Get
            Return If(_AudioMonitor?.ConnectionCaption, "")
        End Get
    End Property

    ''' <summary>
    ''' Maps the monitor's property names to this class's names. One "Levels" change raises both
    ''' LeftLevel and RightLevel, since both read the same Levels value; IsSilent and
    ''' ConnectionCaption share their names and pass straight through. Any other name is ignored.
    ''' </summary>
    Private Sub _AudioMonitor_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _AudioMonitor.PropertyChanged
        Select Case e.PropertyName
            Case "Levels"
                NotifyPropertyChanged("LeftLevel")
                NotifyPropertyChanged("RightLevel")
            Case "IsSilent", "ConnectionCaption"
                NotifyPropertyChanged(e.PropertyName)
        End Select
    End Sub

End Class
