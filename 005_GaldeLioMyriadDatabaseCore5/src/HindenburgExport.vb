Imports System.IO
Imports GaldeLio.Common5
Imports GaldeLio.Multimedia5
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadMediaEngineCore5


Public Class HindenburgExport
  Implements IMultiTrackExportProvider


  ''' <summary>
  ''' Only the first 999 tracks are exported. Tracks beyond that are left out without any error.
  ''' </summary>
  Public Const MAX_LOG_ITEMS As Integer = 999

  Private _Exporter As MultiTrackExport
  Private _Progress As ProgressClass
  Private _SessionTitle As String = ""


#Region "Properties"

  Public ReadOnly Property Description As String Implements IMultiTrackExportProvider.Description
    Get
      Return "Hindenburg"
    End Get
  End Property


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

#End Region

#Region "Methods"

  ''' <summary>
  ''' Only WAV, VBR_UNCOMPRESSED and WMA are accepted. Any other format, or an item with no
  ''' AudioFormat, throws ArgumentException.
  ''' </summary>
  Public Sub ValidateAudioFormat(track As MultitrackItem) Implements IMultiTrackExportProvider.ValidateAudioFormat
    ' The MediaExtension may be empty/null if the track is being created from a Playlist when no audio media file has been assigned to the playlist item.
    If track?.AudioFormat Is Nothing Then
      Throw New ArgumentException($"The format of the audio for Media Item ({track.Title}) is invalid.  Supported formats are .WAV, .MP2, .MP3, .OGG")
    Else
      Select Case track.AudioFormat.FormatType
        Case AudioFormat.FormatTypeEnum.WAV,
             AudioFormat.FormatTypeEnum.WMA
          ' All Good.
        Case Else
          Throw New ArgumentException($"The audio for Media Item {track.MediaItem.MediaId} is in a format that is not supported by this Multitrack Session ({track.AudioFormat.FormatType.ToString()}).")
      End Select
    End If

  End Sub


  ''' <summary>
  ''' An empty or missing track list throws ArgumentException. Every failure is logged and then
  ''' rethrown to the caller.
  ''' </summary>
  Public Sub CreateOutputFile(filename As String, tracks As List(Of MultiTrackTrack)) Implements IMultiTrackExportProvider.CreateOutputFile

    If Me._Progress IsNot Nothing Then
      Me._Progress.CurrentActionProgress = 0
      Me._Progress.CurrentActionCaption = "Creating Session layout..."
    End If

    Dim ep As String

    Try

      If tracks Is Nothing OrElse Not tracks.Any Then
        Throw New ArgumentException("There are no items that can be included in a Hindenburg Session file.  This could be because there are no items with audio, or the media for the audio was not found.")
      End If

      ' The old file is removed before anything is built, so a failed delete stops the export
      ' before any work is done.
      If CheckFileExists(filename) Then
        Try
          GeneralEx.DFSDelete(filename)
        Catch ex As Exception
          Throw New IOException($"Failed to delete existing Hindenburg Session file ({filename})")
        End Try
      End If

      Dim HindenburgSession As New XElement("Session")
      HindenburgSession.Add(New XAttribute("Version", "Hindenburg Broadcaster 1.80.2254"),
                            New XAttribute("Samplerate", "44100"))

      ' The pool is named after the session file. "C:\Shows\Morning.xml" gives Path "Morning
      ' Files" and Location "C:\Shows".
      Dim AudioDirectory As XElement = XElement.Parse($"<AudioPool Path=""{Path.GetFileName(filename).Replace(Path.GetExtension(filename), "")} Files"" Location=""{My.Computer.FileSystem.GetParentPath(filename)}""/>")

      ' We may leave these blank for this iteration.
      Dim TracksElement As New XElement("Tracks")
      Dim ClipboardElement As New XElement("Clipboard")
      Dim MarkersElement As New XElement("Markers")

      ' Set up some groups here for future use.
      ClipboardElement.Add(<Group Caption="Group 1"/>)
      ClipboardElement.Add(<Group Caption="Group 2"/>)
      ClipboardElement.Add(<Group Caption="Group 3"/>)
      ClipboardElement.Add(<Group Caption="Group 4"/>)

      ' Set up some default markers, just in case..
      MarkersElement.Add(<Marker Id="1" Name="In" Time="00:00.000"/>)
      MarkersElement.Add(<Marker Id="2" Name="Out" Time="00:00.000"/>)

      ' Give these elements to the Broadcaster Session element in the sequence they need to appear.
      HindenburgSession.Add(AudioDirectory)
      HindenburgSession.Add(TracksElement)
      HindenburgSession.Add(ClipboardElement)
      HindenburgSession.Add(MarkersElement)

      ' A track may have one or more media items. 
      ' Iterate over each MultiTrackTrack, then over each MultitrackItem.

      Dim MaxResults As IEnumerable(Of MultiTrackTrack) = tracks.Take(MAX_LOG_ITEMS)

      ' Add one File Element in the AudioPool and one Tracks/Track element for each item with audio.
      For Each track As MultiTrackTrack In MaxResults

        ' Region Ref is given the same number as File Id so the region points at its file.
        ' Both come from the item's index within the current track.
        For int As Integer = 0 To track.Items.Count - 1

          Dim item As MultitrackItem = track.Items.Item(int)
          ' An item whose media file is missing gets no File, Track or Region element and no
          ' progress update.
          If My.Computer.FileSystem.FileExists(item.MediaItem.MediaLocation) Then

            Dim fi As New FileInfo(item.MediaItem.MediaLocation)

            ' No conversions are required.

            Dim FileElement As New XElement("File")
            FileElement.Add(New XAttribute("Id", int + 1),
                            New XAttribute("Name", fi.FullName))
            ' Duration uses the default TimeSpan text, such as 00:03:25.5000000.
            FileElement.Add(New XAttribute("Duration", (item.MediaItem.MediaLength.End - item.MediaItem.MediaLength.Start).ToString))

            FileElement.Add(New XAttribute("Channels", CInt(item.MediaItem.AudioFormat.Channels)),
                            New XAttribute("Leq", "-14.4"),
                            New XAttribute("Meta", "True"))
            AudioDirectory.Add(FileElement)

            Dim MetaData As New XElement("MetaData")
            ' Originator and Identifier are padded with spaces to 32 characters and
            ' Description to 256; longer values are kept whole. Double quotes become
            ' apostrophes. For Description this happens after padding, so the length does not
            ' change.
            MetaData.Add(New XAttribute("OriginalPath", item.MediaItem.MediaLocation),
                         New XAttribute("Originator", $"{Environment.UserName} on {My.Computer.Name.ToUpper}".PadRight(32)),
                         New XAttribute("Title", item.MediaItem.ItemTitle.Replace(ControlChars.Quote, "'")),
                         New XAttribute("Date", fi.LastWriteTime.ToString("yyyy-MM-dd, HH:mm:ss")),
                         New XAttribute("Artist", item.MediaItem.ArtistNames.Replace(ControlChars.Quote, "'")),
                         New XAttribute("Identifier", item.MediaItem.MediaId.ToString.PadRight(32)),
                         New XAttribute("Description", $"{item.MediaItem.ItemTitle} - {item.MediaItem.ArtistNames}".PadRight(256).Replace(ControlChars.Quote, "'")))

            FileElement.Add(MetaData)

            ' Each LogItem generates one track.

            Dim TrackElement As New XElement("Track")
            TrackElement.Add(New XAttribute("Name", fi.Name))
            TracksElement.Add(TrackElement)

            Dim RegionElement As New XElement("Region")
            RegionElement.Add(New XAttribute("Ref", int + 1),
                              New XAttribute("Name", item.MediaItem.ItemTitle.Replace(ControlChars.Quote, "'")),
                              New XAttribute("Start", item.SessionOffset.ToString("hh\:mm\:ss\.fff")),
                              New XAttribute("Length", (item.AudioOffset.End - item.AudioOffset.Start).ToString("hh\:mm\:ss\.fff")))
            ' Offset is written only when playback starts after the beginning of the file.
            If item.AudioOffset.Start > TimeSpan.Zero Then RegionElement.Add(New XAttribute("Offset", item.AudioOffset.Start.ToString("hh\:mm\:ss\.fff")))

            ' StartPoint is the first ItemStart point in list order. EndPoint is the
            ' ItemEnd point with the latest position, so duplicate end points resolve
            ' to the last one.
            Dim StartPoint As MediaVolumePoint = (
              From vp In item.VolumeInstructionPoints
              Where vp.Reference = MediaVolumePoint.ReferenceEnum.ItemStart
              Take 1).FirstOrDefault
            Dim EndPoint As MediaVolumePoint = (
              From vp In item.VolumeInstructionPoints
              Where vp.Reference = MediaVolumePoint.ReferenceEnum.ItemEnd
              Order By vp.Position.Ticks Descending
              Take 1).FirstOrDefault
            ' When no end point exists, an End point at 100% volume is made at the log item's
            ' effective media end and added to the item's own point list. The item is changed,
            ' and every later Count check below includes this point.
            If EndPoint Is Nothing Then
              ' The end VP might not exist if the source item length was expanded.
              Dim HasEndPoint As Boolean = track.HasAnyEditedVolumeInstructionPointsByType(MediaVolumePoint.PointTypeEnum.[End])
              EndPoint = New MediaVolumePoint(MediaVolumePoint.ReferenceEnum.ItemEnd, track.LogItem.EffectiveAbsoluteMediaEnd, 100, MediaVolumePoint.PointTypeEnum.[End], Not HasEndPoint)
              item.VolumeInstructionPoints.Add(EndPoint)
            End If

            Dim IsFadeIn As Boolean = False
            Dim IsFadeOut As Boolean = False
            Dim FadeInOffset As TimeSpan = TimeSpan.Zero
            Dim FadeOutOffset As TimeSpan = TimeSpan.Zero
            Dim IsStartingVolume As Boolean = False
            Dim StartingVolume As Double = 0.0

            ' With exactly two points, the item is treated as one ramp across its whole audio
            ' length. For example, a start of 50 and an end of 100 gives a fade in lasting
            ' AudioOffset.End minus AudioOffset.Start, with the region gain taken from 50%.
            If item.VolumeInstructionPoints.Count = 2 Then
              ' Determine if there is a fade in or out and set the Region parameters appropriately.
              ' Does the start volume exist and is it < 100?  If so, handle differently than Audacity!
              IsFadeIn = (StartPoint.Volume < EndPoint.Volume)
              IsFadeOut = (StartPoint.Volume > EndPoint.Volume)
              If Not IsFadeIn AndAlso Not IsFadeOut Then
                ' Non fade, constant volume throughout the item, just the start volume is important.
                If StartPoint.Volume < 100 Then
                  IsStartingVolume = True
                  StartingVolume = StartPoint.Volume
                End If
              ElseIf IsFadeIn Then
                ' Fade in.
                FadeInOffset = item.AudioOffset.End - item.AudioOffset.Start
                IsStartingVolume = True
                StartingVolume = StartPoint.Volume
              ElseIf IsFadeOut Then
                ' Fade out.
                FadeOutOffset = item.AudioOffset.End - item.AudioOffset.Start
                IsStartingVolume = True
                StartingVolume = StartPoint.Volume
              End If
            Else
              ' With more than two points, a fade in is read from the first and second points,
              ' and a fade out from the second-to-last and last points.
              If item.VolumeInstructionPoints.Count >= 2 Then
                ' Use the FIRST and LAST point for Vol level boundaries.

                Dim NextPoint As MediaVolumePoint = item.VolumeInstructionPoints(1)
                IsFadeIn = (StartPoint.Volume < NextPoint.Volume AndAlso StartPoint.Position < NextPoint.Position)

                FadeInOffset = NextPoint.Position

                Dim PrevPoint As MediaVolumePoint = item.VolumeInstructionPoints(item.VolumeInstructionPoints.Count - 2)
                IsFadeOut = (EndPoint.Volume < PrevPoint.Volume AndAlso EndPoint.Position > PrevPoint.Position)
                FadeOutOffset = PrevPoint.Position

                If Not IsFadeIn Then
                  If NextPoint.Position = StartPoint.Position Then
                    ' The second point is back at the start of the segment.
                    IsStartingVolume = True
                    StartingVolume = NextPoint.Volume
                  Else
                    IsStartingVolume = True
                    StartingVolume = StartPoint.Volume
                  End If
                ElseIf Not IsFadeOut Then
                  If PrevPoint.Position = EndPoint.Position Then
                    ' The last point is one taken off the start.
                    IsStartingVolume = True
                    StartingVolume = PrevPoint.Volume
                  Else
                    IsStartingVolume = True
                    StartingVolume = EndPoint.Volume
                  End If
                End If
              End If

              ' Each pair of neighbouring points becomes one Fade element, with its gain taken
              ' from the later point. When IsFadeIn is set, the first segment is skipped
              ' because the FadeIn attribute carries it. A segment that would run past
              ' AudioOffset.End is cut short there: points at 2 s and 5 s with an end of 4 s
              ' give a Length of 2 s.
              For nV As Integer = 0 To item.VolumeInstructionPoints.Count - 2
                If Not IsFadeIn OrElse Not nV = 0 Then
                  If Not IsFadeOut OrElse Not nV = item.VolumeInstructionPoints.Count - 1 Then

                    Dim FadeElement As New XElement("Fade")
                    ' Fade Start and Length use the default TimeSpan format, such as
                    ' 00:00:02.5000000, not the three-digit format used on the Region.
                    FadeElement.Add(New XAttribute("Start", item.VolumeInstructionPoints(nV).Position.ToString))

                    Dim Length As TimeSpan = item.VolumeInstructionPoints(nV + 1).Position - item.VolumeInstructionPoints(nV).Position
                    If item.VolumeInstructionPoints(nV).Position + (Length) > item.AudioOffset.End Then
                      Length = item.AudioOffset.End - item.VolumeInstructionPoints(nV).Position
                    End If

                    FadeElement.Add(New XAttribute("Length", Length.ToString),
                                    New XAttribute("Gain", ToDecibels(item.VolumeInstructionPoints(nV + 1).Volume).ToString))

                    RegionElement.Add(FadeElement)
                  End If
                End If
              Next
            End If

            If IsStartingVolume Then
              ' There was a non-fade starting volume.
              RegionElement.Add(New XAttribute("Gain", ToDecibels(StartingVolume).ToString))
            End If
            If IsFadeIn Then RegionElement.Add(New XAttribute("FadeIn", FadeInOffset.ToString("hh\:mm\:ss\.fff")))

            TrackElement.Add(RegionElement)

            If Me._Progress IsNot Nothing Then
              Me._Progress.CurrentActionProgress = ((int + 1) / MaxResults.Count) * 100.0
            End If

          End If

        Next

      Next

      If Me._Progress IsNot Nothing Then
        Me._Progress.CurrentActionCaption = "Writing Session file..."
        Me._Progress.CurrentActionProgress = 0
      End If

      ep = $"Writing Hindenburg Session file to {filename}"
      Append(ep, DebugMode.Normal, DebugIndent.None)

      ' Hindenburg projects must have an XML header...
      Dim XMLHeader As String = "<?xml version=""1.0"" encoding=""UTF-8""?>" & Environment.NewLine
      File.WriteAllText(filename, XMLHeader & Environment.NewLine & HindenburgSession.ToString)

    Catch ex As Exception

      AppendException2(ex)
      Throw

    Finally

      ' Progress is set to 100 even when the export fails.
      If Me._Progress IsNot Nothing Then Me._Progress.CurrentActionProgress = 100
      ExitMethod2(DebugMode.Normal, "", NameOf(CreateOutputFile))

    End Try

  End Sub

#End Region

#Region "Private Methods"

  ''' <summary>
  ''' The decibel value is passed through ToRange with bounds -60 and +15 before it is written
  ''' as a gain.
  ''' </summary>
  Private Function ToDecibels(percent As Double) As Double

    Return ToRange(MultimediaApi.ConvertPercentageToDecibels(percent), -60, +15)

  End Function

#End Region

End Class
