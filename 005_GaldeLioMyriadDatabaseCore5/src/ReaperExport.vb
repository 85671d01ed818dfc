' Writes a Reaper project file from a list of multitrack tracks. CreateOutputFile builds the whole
' project as one text string and writes it to disk in a single call. The string holds a fixed
' header whose sample rate comes from the assigned exporter, then one Reaper track per item of
' each input track, each with a volume envelope and one media item pointing at the item's audio
' file. The Exporter property must be set before that call. An optional progress reporter receives
' a caption and a percentage as items are added.
Imports GaldeLio.Common5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.Multimedia5
Imports System.IO
Imports System.Globalization
Imports GaldeLio.MyriadCore5

Public Class ReaperExport
    Implements IMultiTrackExportProvider
    ''' <summary>
    ''' Caps how many input tracks are exported; tracks beyond the first 999 are dropped without
    ''' notice.
    ''' </summary>
    Public Const MAX_LOG_ITEMS = 999
    Private _Exporter As MultiTrackExport
    Private _Progress As GaldeLio.Common5.ProgressClass
    Private _SessionTitle As String = ""
    Public Sub New()

    End Sub
    Public Sub ValidateAudioFormat(track As MultitrackItem) Implements IMultiTrackExportProvider.ValidateAudioFormat

    End Sub

    Public Sub CreateOutputFile(filename As String, tracks As List(Of MultiTrackTrack)) Implements IMultiTrackExportProvider.CreateOutputFile
        Try
            ' Progress is optional, so every update is guarded; this one resets the bar before any
            ' text is built.
            If _Progress IsNot Nothing Then
                _Progress.CurrentActionProgress = 0
                _Progress.CurrentActionCaption = "Creating Session layout..."
            End If
            ' Fixed number written as the last field of the project header line; it does not
            ' change between exports.
            Dim _ProjectId As Long = 1537795485
            Dim _Template = String.Format("<REAPER_PROJECT 0.1 ""5.95/x64"" {0}", _ProjectId) & Environment.NewLine
            ' In this header literal a doubled quote yields one quote in the file. The {0} in the
            ' SAMPLERATE line takes Exporter.SessionFrequency, so an unset Exporter throws here.
            ' The REAPER_PROJECT block opened above stays open until the closing marker after the
            ' loops.
            _Template &= String.Format(
"RIPPLE 0
      GROUPOVERRIDE 0 0 0
      AUTOXFADE 1
      ENVATTACH 1
      POOLEDENVATTACH 0
      MIXERUIFLAGS 11 48
      PEAKGAIN 1
      FEEDBACK 0
      PANLAW 1
      PROJOFFS 0 0 0
      MAXPROJLEN 0 600
      GRID 3199 8 1 8 1 0 0 0
      TIMEMODE 1 5 -1 30 0
      VIDEO_CONFIG 0 0 256
      PANMODE 3
      CURSOR 0
      ZOOM 1.17478157786261 0 0
      VZOOMEX 6
      USE_REC_CFG 0
      RECMODE 1
      SMPTESYNC 0 30 100 40 1000 300 0 0 1 0 0
      LOOP 0
      LOOPGRAN 0 4
      RECORD_PATH """" """"
      <RECORD_CFG
      >
      <APPLYFX_CFG
      >
      RENDER_FILE """"
      RENDER_PATTERN """"
      RENDER_FMT 0 2 0
      RENDER_1X 0
      RENDER_RANGE 1 0 0 18 1000
      RENDER_RESAMPLE 3 0 1
      RENDER_ADDTOPROJ 0
      RENDER_STEMS 0
      RENDER_DITHER 0
      TIMELOCKMODE 1
      TEMPOENVLOCKMODE 1
      ITEMMIX 0
      DEFPITCHMODE 589824
      TAKELANE 1
      SAMPLERATE {0} 0 0
      <RENDER_CFG
      >
      LOCK 1
      <METRONOME 6 2
        VOL 0.25 0.125
        FREQ 800 1600 1
        BEATLEN 4
        SAMPLES """" """"
        PATTERN 2863311530 2863311529
      >
      GLOBAL_AUTO -1
      TEMPO 120 4 4
      PLAYRATE 1 0 0.25 4
      SELECTION 0 0
      SELECTION2 0 0
      MASTERAUTOMODE 0
      MASTERTRACKHEIGHT 0 0
      MASTERPEAKCOL 16576
      MASTERMUTESOLO 0
      MASTERTRACKVIEW 0 0.6667 0.5 0.5 0 0 0
      MASTERHWOUT 0 0 1 0 0 0 0 -1
      MASTER_NCH 2 2
      MASTER_VOLUME 1 0 -1 -1 1
      MASTER_FX 1
      MASTER_SEL 0
      <MASTERPLAYSPEEDENV
        ACT 0 -1
        VIS 0 1 1
        LANEHEIGHT 0 0
        ARM 0
        DEFSHAPE 0 -1 -1
      >
      <TEMPOENVEX
        ACT 1 -1
        VIS 1 0 1
        LANEHEIGHT 0 0
        ARM 0
        DEFSHAPE 1 -1 -1
      >
      <PROJBAY
      >
    ", Me.Exporter.SessionFrequency)
            ' Take keeps at most MAX_LOG_ITEMS tracks and is evaluated lazily, so the Count used
            ' for progress below re-enumerates it, giving the smaller of tracks.Count and 999.
            Dim _TracksToExport = tracks.Take(MAX_LOG_ITEMS)
            For Each _Track In _TracksToExport
                ' Each item of an input track becomes its own Reaper track, so an input track with
                ' three items yields three Reaper tracks.
                For _LoggerIndex = 0 To _Track.Items.Count - 1
                    Dim _Logger = _Track.Items(_LoggerIndex)
                    ' The same GUID is used for the track header identifier and for TRACKID, so
                    ' the two fields match.
                    Dim _TrackId = Guid.NewGuid.ToString
                    ' FileInfo is used only to take the file name. The track name is that name
                    ' without its extension, upper-cased; for example, intro.wav gives INTRO.
                    Dim _AudioFile As New FileInfo(_Logger.AudioPath)
                    _Template &= String.Format(
"  <TRACK {0}
        NAME ""{1}""
        PEAKCOL 16576
        BEAT -1
        AUTOMODE 0
        VOLPAN 1 0 -1 -1 1
        MUTESOLO 0 0 0
        IPHASE 0
        ISBUS 0 0
        BUSCOMP 0 0
        SHOWINMIX 1 0.6667 0.5 1 0.5 0 0 0
        FREEMODE 0
        SEL 0
        REC 0 0 0 0 0 0 0
        VU 2
        TRACKHEIGHT 77 0 0
        INQ 0 0 0 0.5 100 0 0 100
        NCHAN 2
        FX 1
        TRACKID {2}
        PERF 0
        MIDIOUT -1
        MAINSEND 1 0", "{" & _TrackId.ToUpper & "}", Path.GetFileNameWithoutExtension(_AudioFile.Name).ToUpper, "{" & _TrackId.ToUpper & "}") & Environment.NewLine

                    _Template &=
"    <VOLENV2
          ACT 1 -1
          VIS 1 1 1
          LANEHEIGHT 77 0
          ARM 1
          DEFSHAPE 0 -1 -1" & Environment.NewLine
                    ' Envelope points are absolute project times. With SessionOffset 10 s, a point
                    ' at 2.5 s and volume 80, this writes PT 12.5 0.8 0. Invariant culture keeps
                    ' the decimal point a dot on any locale.
                    For Each _VolumeInstruction In _Logger.VolumeInstructionPoints
                        _Template &=
String.Format(CultureInfo.InvariantCulture, "      PT {0} {1} 0", (_Logger.SessionOffset + _VolumeInstruction.Position).TotalSeconds, _VolumeInstruction.Volume / 100) & Environment.NewLine
                    Next
                    _Template &= ">" & Environment.NewLine
                    ' Source type keyword for the item: Wav and Mp3 are mapped explicitly, and any
                    ' other format uses its file extension without the dot, upper-cased, so an
                    ' extension of .ogg would give OGG.
                    Dim _AudioFormat = "WAVE"
                    Select Case _Logger.AudioFormat.FormatType
                        Case AudioFormat.FormatTypeEnum.Wav
                            _AudioFormat = "WAVE"
                        Case AudioFormat.FormatTypeEnum.Mp3
                            _AudioFormat = "MP3"
                        Case Else
                            _AudioFormat = AudioFormat.GetAudioFileExtension(_Logger.AudioFormat.FormatType).Replace(".", "").ToUpper
                    End Select
                    ' The media item sits at SessionOffset, lasts AudioOffset.Length, and starts
                    ' AudioOffset.Start seconds into the file (SOFFS). IID is the 1-based item
                    ' index within its input track, and IGUID and GUID each get a fresh GUID. The
                    ' three closing markers end SOURCE, ITEM and then the TRACK opened above.
                    _Template = _Template &
                        String.Format(CultureInfo.InvariantCulture,
"    <ITEM
          POSITION {0}
          SNAPOFFS 0
          LENGTH {1}
          LOOP 1
          ALLTAKES 0
          FADEIN 1 0.01 0 1 0 0
          FADEOUT 1 0.01 0 1 0 0
          MUTE 0
          SEL 0
          IGUID {2}
          IID {3}
          NAME ""{4}""
          VOLPAN 1 0 1 -1
          SOFFS {5}
          PLAYRATE 1 1 0 -1 0 0.0025
          CHANMODE 0
          GUID {6}
          <SOURCE {7}
            FILE ""{8}""
          >
        >
      >",
            _Logger.SessionOffset.TotalSeconds, _Logger.AudioOffset.Length.TotalSeconds, "{" & Guid.NewGuid.ToString.ToUpper() & "}", (_LoggerIndex + 1), _Logger.Title, _Logger.AudioOffset.Start.TotalSeconds, "{" & Guid.NewGuid.ToString.ToUpper() & "}", _AudioFormat, _Logger.AudioPath) & Environment.NewLine
                    ' Percentage is (track index + fraction of its items done) / tracks exported ×
                    ' 100. For example, the second of four tracks after two of its four items
                    ' gives (1 + 0.5) / 4 × 100 = 37.5. The / operator divides in floating point,
                    ' so partial fractions are kept.
                    If _Progress IsNot Nothing Then _Progress.CurrentActionProgress = (tracks.IndexOf(_Track) + (_LoggerIndex + 1) / _Track.Items.Count) / _TracksToExport.Count * 100
                Next
            Next
            ' Closes the REAPER_PROJECT block opened in the header.
            _Template = _Template & ">" & Environment.NewLine
            ' WriteAllText creates or overwrites the target file with the whole project in one
            ' write.
            File.WriteAllText(filename, _Template)
        Catch ex As Exception
            ' The exception is logged, then rethrown with a bare Throw, so the caller sees the
            ' original stack trace.
            ___BRDebug.AppendException2(ex)
            Throw
        Finally
            ' Runs on success and failure alike, so the reporter ends at 100 even when the export
            ' threw.
            If _Progress IsNot Nothing Then _Progress.CurrentActionProgress = 100
            ___BRDebug.ExitMethod2(DebugMode.Normal, "", "CreateOutputFile", "D:\Developer\Repos\MyriadPlayout5\MyriadDatabaseCore5\LogItems\ReaperExport.vb", 226)
        End Try
    End Sub

    Public Property Exporter As MultiTrackExport Implements IMultiTrackExportProvider.Exporter
        Get
            Return _Exporter
        End Get
        Set(value As MultiTrackExport)
            _Exporter = value
        End Set
    End Property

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

    Public ReadOnly Property Description As String Implements IMultiTrackExportProvider.Description
        Get
            Return "Reaper"
        End Get
    End Property
End Class
