' Holds smooth-stream settings that can be serialized through data contracts and watched by
' listeners through PropertyChanged. Only SSDebugMode raises PropertyChanged, and only when its
' value actually changes.
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports GaldeLio.Multimedia5
Imports GaldeLio.SmoothStream5

<DataContract>
Public Class MyriadSmoothStreamSettings
    Implements INotifyPropertyChanged
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler _
                    Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' Auto-property: assigning it raises no PropertyChanged, so bound listeners are not told when
    ''' it changes.
    ''' </summary>
    <DataMember>
    Public Property BufferSize As SSBufferSizeEnum

    Private _SSDebugMode As SmoothStreamSettings.SmoothStreamDebugMode

    <DataMember>
    Public Property SSDebugMode As SmoothStreamSettings.SmoothStreamDebugMode
        Get
            Return _SSDebugMode
        End Get
        Set(value As SmoothStreamSettings.SmoothStreamDebugMode)
            ' Comparing first means that assigning the same mode again raises no event, so
            ' listeners are not re-triggered by redundant sets.
            If Not _SSDebugMode.Equals(value) Then
                _SSDebugMode = value
                NotifyPropertyChanged("SSDebugMode")
            End If
        End Set
    End Property

End Class
