' Stands as the Pro Tools choice among the multitrack export providers. It holds the exporter,
' progress reporter and session title that a caller assigns through the interface properties, and
' it reports a fixed display label.
Imports GaldeLio.Common5

Public Class ProToolsExport
    Implements IMultiTrackExportProvider
    Private _Exporter As MultiTrackExport
    Private _Progress As GaldeLio.Common5.ProgressClass
    Private _SessionTitle As String = ""
    Public Sub New()

    End Sub
    Public Sub ValidateAudioFormat(track As MultitrackItem) Implements IMultiTrackExportProvider.ValidateAudioFormat

    End Sub

    Public Sub CreateOutputFile(filename As String, tracks As List(Of MultiTrackTrack)) Implements IMultiTrackExportProvider.CreateOutputFile
    End Sub

    Public Property Exporter As MultiTrackExport Implements IMultiTrackExportProvider.Exporter
        Get
            Return _Exporter
        End Get
        Set(value As MultiTrackExport)
            _Exporter = value
        End Set
    End Property

    ''' <summary>
    ''' Optional progress reporter. The constructor takes no arguments, so the caller attaches it
    ''' through this property after construction.
    ''' </summary>
    Public Property Progress As ProgressClass Implements IMultiTrackExportProvider.Progress
        Get
            Return _Progress
        End Get
        Set(value As ProgressClass)
            _Progress = value
        End Set
    End Property

    Public Property SessionTitle As String Implements IMultiTrackExportProvider.SessionTitle
        Get
            Return _SessionTitle
        End Get
        Set(value As String)
            _SessionTitle = value
        End Set
    End Property

    ''' <summary>
    ''' Returns a constant label that identifies this provider among the export targets; the Reaper
    ''' provider returns its own label.
    ''' </summary>
    Public ReadOnly Property Description As String Implements IMultiTrackExportProvider.Description
        Get
            Return "Pro Tools"
        End Get
    End Property
End Class
