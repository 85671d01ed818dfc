Imports System.ComponentModel
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5

''' <summary>
''' One recorder as a recorder view shows it, with the database its recordings go to
''' </summary>
Public Class MediaRecorderViewModel
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private _MediaRecorder As MediaRecorderAudio
    Public Property MediaRecorder As MediaRecorderAudio
        Get
            Return _MediaRecorder
        End Get
        Set(value As MediaRecorderAudio)
            ' Only a different reference raises the event. MiniMediaRecorderView binds its caption
            ' to this property, so this notification is what refreshes the caption.
            If _MediaRecorder IsNot value Then
                _MediaRecorder = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(MediaRecorder)))
            End If
        End Set
    End Property

    ''' <summary>
    ''' It has no notification, unlike MediaRecorder, so bindings to it are not refreshed when it is
    ''' replaced.
    ''' </summary>
    Public Property MyriadDatabase As MyriadDatabaseBase

    ''' <summary>
    ''' Both values go through the setters, but no handler can be attached yet, so construction
    ''' raises nothing observable.
    ''' </summary>
    Public Sub New(recorder As MediaRecorderAudio, database As MyriadDatabaseBase)
        MediaRecorder = recorder
        MyriadDatabase = database
    End Sub
End Class
