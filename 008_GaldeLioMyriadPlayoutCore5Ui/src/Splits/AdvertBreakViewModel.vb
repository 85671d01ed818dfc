' A bindable wrapper around one AdvertBreak for the splits display. It exposes the break's local
' reference time and its duration, two status flags, a background colour and an attached media
' player. ReferenceTime and BreakDuration are computed on every read and have no notifications of
' their own. Replacing AdvertBreak therefore raises a blank-name notification so that bindings
' re-read every property. Dispose drops the break, after which both derived values read as zero.
Imports System.ComponentModel
Imports System.Windows.Media
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.AdvertBreaks
Imports GaldeLio.MyriadMediaEngineCore5

Namespace Splits
Public Class AdvertBreakViewModel
    Implements INotifyPropertyChanged
    Implements IDisposable
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub
    
    ''' <summary>
    ''' The default comes from an integer colour value converted by HelperWpf.GetFromOaColor. The
    ''' constructor always replaces it with backColor.
    ''' </summary>
    Private _SplitAdvertBackColor As Color = HelperWpf.GetFromOaColor(12648447)
    ''' <summary>
    ''' The setter raises no notification, so bound views do not see colour changes made after
    ''' construction.
    ''' </summary>
    Public Property SplitAdvertBackColor As Color
        Get
            Return _SplitAdvertBackColor
        End Get
        Set(value As Color)
            _SplitAdvertBackColor = value
        End Set
    End Property
    
    Private _IsMissingFromLog As Boolean
    Public Property IsMissingFromLog As Boolean
        Get
            Return _IsMissingFromLog
        End Get
        Set(value As Boolean)
            ' Notifies only when the flag actually changes.
            If Not _IsMissingFromLog.Equals(value) = True Then
                _IsMissingFromLog = value
                NotifyPropertyChanged("IsMissingFromLog")
            End If
        End Set
    End Property
    
    Private _HasDurationDiscrepancy As Boolean
    Public Property HasDurationDiscrepancy As Boolean
        Get
            Return _HasDurationDiscrepancy
        End Get
        Set(value As Boolean)
            If Not _HasDurationDiscrepancy.Equals(value) = True Then
                _HasDurationDiscrepancy = value
                NotifyPropertyChanged("HasDurationDiscrepancy")
            End If
        End Set
    End Property
    
    Private _AdvertBreak As AdvertBreak
    Public Property AdvertBreak As AdvertBreak
        Get
            Return _AdvertBreak
        End Get
        Set(value As AdvertBreak)
            ' While no break is stored, any assignment notifies, even one of Nothing.
            If _AdvertBreak Is Nothing OrElse Not _AdvertBreak.Equals(value) Then
                _AdvertBreak = value
                NotifyPropertyChanged("AdvertBreak")
                ' A Nothing property name tells WPF that every property changed. This refreshes
                ' ReferenceTime and BreakDuration, which depend on the break.
                NotifyPropertyChanged(Nothing)
            End If
        End Set
    End Property
    
    Public ReadOnly Property ReferenceTime As TimeSpan
        Get
            If _AdvertBreak Is Nothing Then
                Return TimeSpan.Zero
            Else
                ' The UTC reference is converted to local time and the date is dropped. For
                ' example, 23:30 UTC in a zone one hour ahead reads as 00:30.
                Return _AdvertBreak.ReferenceDateTimeUtc.ToLocalTime().TimeOfDay
            End If
        End Get
    End Property
    
    Public ReadOnly Property BreakDuration As TimeSpan
        Get
            If _AdvertBreak Is Nothing Then
                Return TimeSpan.Zero
            Else
                ' The duration is recomputed by the break on each read, and it is zero when no
                ' break is set.
                Return _AdvertBreak.GetBreakDuration()
            End If
        End Get
    End Property
    
    Public Sub New(ByVal [break] As AdvertBreak, ByVal backColor As Color)
        ' This assigns through the property, so notifications fire during construction, before any
        ' view can have subscribed.
        AdvertBreak = [break]
        SplitAdvertBackColor = backColor
    End Sub
    
    Private _MediaPlayer As MediaPlayerBase
    Public Property MediaPlayer As MediaPlayerBase
        Get
            Return _MediaPlayer
        End Get
        Set(value As MediaPlayerBase)
            If _MediaPlayer Is Nothing OrElse Not _MediaPlayer.Equals(value) Then
                _MediaPlayer = value
                NotifyPropertyChanged("MediaPlayer")
            End If
        End Set
    End Property
    
#Region "IDisposable Support"
    Private disposedValue As Boolean
    
    ''' <summary>
    ''' Only the first call does anything. The field is cleared directly, so no notification tells
    ''' bindings that the derived values are now zero.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                _AdvertBreak = Nothing
            End If
            Me.disposedValue = True
        End If
    End Sub
    
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' The object is already cleaned up, so finalization is suppressed.
        GC.SuppressFinalize(Me)
    End Sub

#End Region
End Class
End Namespace
