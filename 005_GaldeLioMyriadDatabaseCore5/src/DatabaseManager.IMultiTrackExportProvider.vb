Option Explicit On
Option Strict On

Imports GaldeLio.Common5

''' <summary>
''' Defines the interface for Multi-Track export providers
''' </summary>
Public Interface IMultiTrackExportProvider

    ReadOnly Property Description() As String

    ''' <summary>
    ''' Exporter and Progress are settable on the provider, so the host assigns them. This
    ''' contract does not create either one.
    ''' </summary>
    Property Exporter As MultiTrackExport

    Property Progress As ProgressClass

    ''' <summary>
    ''' A session title (of a multitrack session) if one is available.
    ''' </summary>
    ''' <returns></returns>
    Property SessionTitle As String

    ''' <summary>
    ''' Checks that the track can be exported with this provider based on the audio format of the 
    ''' Multi-Track Item.  If not then the format is repaired or an error is thrown.
    ''' </summary>
    ''' <param name="track"></param>
    Sub ValidateAudioFormat(track As MultitrackItem)

    ''' <summary>
    ''' Receives the whole track list with a single filename, so one call produces one output
    ''' file covering every track.
    ''' </summary>
    Sub CreateOutputFile(filename As String, tracks As List(Of MultiTrackTrack))

End Interface
