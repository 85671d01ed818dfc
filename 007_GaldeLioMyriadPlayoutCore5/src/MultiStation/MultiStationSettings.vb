Imports System.ComponentModel

Namespace MultiStation

    ''' <summary>
    ''' One station of the multi-station mode: which station, and whether it plays on the shared
    ''' media engine or on one of its own (kept in the playout settings profile).
    ''' </summary>
    Public Class MultiStationSettings
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Private _StationId As Integer
        Public Property StationId As Integer
            Get
                Return _StationId
            End Get
            Set(value As Integer)
                If _StationId <> value Then
                    _StationId = value
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(StationId)))
                End If
            End Set
        End Property

        Private _MediaEngineMode As MediaEngineModeEnum = MediaEngineModeEnum.SharedEngine
        Public Property MediaEngineMode As MediaEngineModeEnum
            Get
                Return _MediaEngineMode
            End Get
            Set(value As MediaEngineModeEnum)
                If _MediaEngineMode <> value Then
                    _MediaEngineMode = value
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(MediaEngineMode)))
                End If
            End Set
        End Property

    End Class

End Namespace
