Imports System.ComponentModel
Imports System.Threading

''' <summary>
''' A hand-over of a station's log playback from this computer to another location. The QAE
''' keeps the transfers it has started out, and cancels them when it goes to standby.
''' </summary>
Public Class SmartTransfer
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public ReadOnly Property StationId As Integer
    Public ReadOnly Property DestinationLocationId As Integer

    Private ReadOnly _Cts As New CancellationTokenSource
    ''' <summary>Cancelled when the transfer is</summary>
    Public ReadOnly Property Token As CancellationToken
        Get
            Return _Cts.Token
        End Get
    End Property

    Private _Status As TransferStatusEnum = TransferStatusEnum.Requested
    Public Property Status As TransferStatusEnum
        Get
            Return _Status
        End Get
        Set(value As TransferStatusEnum)
            If _Status <> value Then
                _Status = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Status)))
            End If
        End Set
    End Property

    Public ReadOnly Property IsActive As Boolean
        Get
            Return _Status = TransferStatusEnum.Requested OrElse _Status = TransferStatusEnum.Accepted
        End Get
    End Property

    Public Sub New(stationId As Integer, destinationLocationId As Integer)
        Me.StationId = stationId
        Me.DestinationLocationId = destinationLocationId
    End Sub

    ''' <summary>Stops a transfer still in progress; a finished one is left as it is</summary>
    Public Sub Cancel()
        If Not IsActive Then Return
        _Cts.Cancel()
        Status = TransferStatusEnum.Cancelled
    End Sub

    Public Overrides Function ToString() As String
        Return $"Station {StationId} to location {DestinationLocationId}: {Status}"
    End Function
End Class
