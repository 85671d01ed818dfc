' Keeps a light copy of a LogItem's timing fields and its media item's cue points, enough to place
' the item on a timeline. The copying constructor takes a one-time snapshot, so later changes to
' the source are not reflected here. The nested MediaItemTimingClass holds the media's start,
' intro, extro and end positions. The extro functions combine these with ExtroOffset and the
' auto-trim settings to find where the main body ends, either on the media's own timeline or
' measured from its start, and can scale the result by the stretch play rate.
Imports System.Data.SqlClient
Imports GaldeLio.MyriadMediaEngineCore5

''' <summary>
''' A minimal class with the data from a LogItem required to render a timeline display
''' </summary>
Public Class LogItemTiming
  Public Sub New()
    MyBase.New()
  End Sub

  Public Sub New(fromLogItem As LogItem)
    MyBase.New()
    ' With no source item, every field keeps its default, including a zero sequence and no
    ' MediaItemTiming.
    If fromLogItem Is Nothing Then Return
    With fromLogItem
      ItemSequence = .ItemSequence
      ItemType = .ItemType
      ItemFlags = .ItemFlags
      ItemStatus = .ItemStatus
      ReferenceDateTimeUtc = .ReferenceDateTimeUtc
      EstimatedStartDateTimeUtc = .EstimatedStartDateTimeUtc
      HasPlayed = .HasPlayed
      PlayedLength = .PlayedLength
      ItemTitle = .ItemTitle
      ' MediaItemTiming stays Nothing when the source has no media; the extro functions then
      ' return zero and EffectiveItemType reports Music as Backsell.
      If .MediaItem IsNot Nothing Then
        MediaItemTiming = New MediaItemTimingClass(.MediaItem)
      End If
      AutoTrimMode = .AutoTrimMode
      AutoTrim = .AutoTrim
      AutoTrimPlayRate = .AutoTrimPlayRate

      StartOffset = .StartOffset
      ExtroOffset = .ExtroOffset
      ActualLength = .ActualLength

      FirstInformationString = .InformationString(1)
      FirstInformation = .Information(1)

      ChainType = .ChainType

      ' Only SaveNeeded or None can come from a LogItem; the failed and success states are left
      ' for callers to set.
      SaveStatus = If(.SaveNeeded, SaveStatusEnum.SaveNeeded, SaveStatusEnum.None)
    End With
  End Sub

  Private _ItemSequence As LogItemSequence = New LogItemSequence
  Public Property ItemSequence As LogItemSequence
    Get
      Return _ItemSequence
    End Get
    Set(value As LogItemSequence)
      ' An equal value is skipped to avoid decoding again; Equals also compares Reference, so a
      ' change in Reference alone still stores the value and decodes the base again.
      If _ItemSequence.Equals(value) Then Return
      _ItemSequence = value
      ' The decoded base date is cached so that reading SequenceBaseDateTimeUtc is cheap; the
      ' field's default already matches the Date.MinValue that a zero base decodes to.
      _SequenceBaseDateTimeUtc = LogItemSequence.GetUtcDateTimeFromSequenceBase(value.SequenceBase)
    End Set
  End Property

  Private _SequenceBaseDateTimeUtc As Date
  Public ReadOnly Property SequenceBaseDateTimeUtc As Date
    Get
      Return _SequenceBaseDateTimeUtc
    End Get
  End Property

  Public ItemType As MyriadMediaEngineCore5.MyriadItemTypes
  Public ReadOnly Property EffectiveItemType As MyriadMediaEngineCore5.MyriadItemTypes
    Get
      ' A Music item with no media attached, or with MediaId 0, is reported as Backsell; all other
      ' types pass through unchanged.
      If ItemType = MyriadMediaEngineCore5.MyriadItemTypes.Music Then
        If MediaItemTiming Is Nothing OrElse
          MediaItemTiming.MediaId = 0 Then Return MyriadMediaEngineCore5.MyriadItemTypes.Backsell
      End If
      Return ItemType
    End Get
  End Property

  Public ItemStatus As LogItemStatusEnum
  Public ItemFlags As LogItemFlagsEnum
  Public ReferenceDateTimeUtc As DateTime
  Public EstimatedStartDateTimeUtc As DateTime
  Public HasPlayed As Boolean
  Public PlayedLength As TimeSpan

  Public ItemTitle As String = ""
  Public MediaItemTiming As MediaItemTimingClass

  Public AutoTrimMode As LogItem.AutoTrimModeEnum
  Public AutoTrim As System.TimeSpan
  Public AutoTrimPlayRate As Double
  Public AutoTrimAdjusted As Boolean = False

  Public StartOffset As TimeSpan?
  Public ExtroOffset As TimeSpan
  Public ActualLength As TimeSpan
  Public FirstInformationString As String
  Public FirstInformation As Single
  Public ChainType As LogItemChainTypeEnum

  Public SaveStatus As SaveStatusEnum

  Public Enum SaveStatusEnum
    None
    SaveNeeded
    SaveFailed
    SaveSuccess
    ' The names the playout's code (007) gives these values, and the values only it uses.
    NeedsUpdate = SaveNeeded
    NotSaved = SaveFailed
    Saved = SaveSuccess
  End Enum

#Region "MediaItemTimingClass"
  Public Class MediaItemTimingClass

    Sub New()

    End Sub

    Sub New(item As MediaItem)
      SetFromMediaItem(item)
    End Sub

    Public MediaId As Integer
    Public ContentType As MediaItem.ContentTypesEnum

    Public MediaStart As System.TimeSpan
    Public IntroStart As System.TimeSpan
    Public IntroEnd As System.TimeSpan
    Public ExtroStart As System.TimeSpan
    Public MediaEnd As System.TimeSpan

    Public Function GetIntroLength() As TimeSpan
      Return IntroEnd - IntroStart
    End Function

    Public Function GetMainLength() As TimeSpan
      Return ExtroStart - MediaStart
    End Function

    Public Function GetMediaLength() As TimeSpan
      Return MediaEnd - MediaStart
    End Function

    Public ReadOnly Property HasLength As Boolean
      Get
        ' True only when MediaEnd lies strictly after MediaStart; equal or reversed points count
        ' as no length.
        Return GetMediaLength.TotalMilliseconds > 0
      End Get
    End Property

    Public TimeStretchOption As Integer
    Public Ending As MediaItem.MediaEndingEnum
    Public HasLoops As Boolean

    Public StartDateTime As Date?
    Public EndDateTime As Date?

    Public Function IsValidForDateTime(testDateTimeUtc As Date?) As Boolean
      ' A missing test time always passes. Each bound that is set is inclusive and is converted
      ' with ToUniversalTime, so a bound of Unspecified kind is treated as local time.
      If Not testDateTimeUtc.HasValue Then Return True
      If StartDateTime.HasValue Then
        If testDateTimeUtc < StartDateTime.Value.ToUniversalTime Then Return False
      End If
      If EndDateTime.HasValue Then
        If testDateTimeUtc > EndDateTime.Value.ToUniversalTime Then Return False
      End If
      Return True
    End Function

    Public Function SetFromMediaItem(item As MediaItem) As Boolean
      ' On Nothing, returns False and leaves every field unchanged, which after the item
      ' constructor means all defaults.
      If item Is Nothing Then Return False
      With item
        MediaId = .MediaId
        ContentType = .ContentType
        With .MediaLength
          MediaStart = .Start
          MediaEnd = .End
        End With
        With .Intro
          IntroStart = .Start
          IntroEnd = .End
        End With
        With .Extro
          ExtroStart = .Start
        End With

        TimeStretchOption = .TimeStretchOption
        StartDateTime = .StartDateTime
        EndDateTime = .EndDateTime
        Ending = .Ending
        HasLoops = .HasLoops
      End With
      Return True
    End Function

  End Class
#End Region

#Region "Functions"
  Public Function HasAutoTrimPlayRate() As Boolean
    Return AutoTrimPlayRate <> 0.0 AndAlso AutoTrimPlayRate <> 1.0
  End Function

  Public Function HasAutoTrimFade() As Boolean
    ' AutoTrimMode is tested as flags, so Fade and Stretch can both be set and each is checked on
    ' its own bit.
    Return (AutoTrimMode And LogItem.AutoTrimModeEnum.Fade) = LogItem.AutoTrimModeEnum.Fade
  End Function

  Public Function HasAutoTrimStretch() As Boolean
    Return (AutoTrimMode And LogItem.AutoTrimModeEnum.Stretch) = LogItem.AutoTrimModeEnum.Stretch
  End Function

  ''' <summary>
  ''' Returns the effective Extro point of the main body, 
  ''' as timespan, relative to the start of the media item. If AutoTrim has been applied,
  ''' the effective Extro point will be shifted to whatever the AutoTrim value is.
  ''' </summary>
  Public Function GetEffectiveAbsoluteExtro() As TimeSpan
    ' A fade auto-trim overrides everything else and returns AutoTrim even when there is no media
    ' timing.
    If (AutoTrimMode And LogItem.AutoTrimModeEnum.Fade) = LogItem.AutoTrimModeEnum.Fade Then Return AutoTrim
    If MediaItemTiming Is Nothing Then Return TimeSpan.Zero
    ' A non-zero ExtroOffset shifts the extro cue, and the result is passed through ToRange with
    ' MediaStart and MediaEnd as bounds; for example, ExtroStart 3:00 with offset -0:10 gives
    ' 2:50.
    If ExtroOffset <> TimeSpan.Zero Then
      Return ToRange(MediaItemTiming.ExtroStart + ExtroOffset, MediaItemTiming.MediaStart, MediaItemTiming.MediaEnd)
    End If
    Return MediaItemTiming.ExtroStart
  End Function

  Public Function GetEffectiveRelativeExtro(includePlayRate As Boolean) As TimeSpan
    If MediaItemTiming Is Nothing Then Return TimeSpan.Zero
    Dim result = GetEffectiveAbsoluteExtro() - MediaItemTiming.MediaStart
    ' With stretch on, the media position becomes playing time by dividing by the rate: 180 s of
    ' media at rate 1.2 plays in 150 s. A rate of 0 or 1 leaves the result unchanged, which also
    ' avoids dividing by zero.
    If includePlayRate AndAlso HasAutoTrimStretch() AndAlso AutoTrimPlayRate <> 0.0 AndAlso AutoTrimPlayRate <> 1.0 Then
      result = TimeSpan.FromSeconds(result.TotalSeconds / AutoTrimPlayRate)
    End If
    Return result
  End Function

  ''' <summary>
  ''' Returns the effective Extro point of the main body, 
  ''' as timespan, relative to the start of the media item
  ''' </summary>
  Public Function GetNonTrimmedAbsoluteExtro() As TimeSpan
    ' Same as GetEffectiveAbsoluteExtro without the fade branch, so AutoTrim is ignored.
    If MediaItemTiming Is Nothing Then Return TimeSpan.Zero
    If ExtroOffset <> TimeSpan.Zero Then
      Return ToRange(MediaItemTiming.ExtroStart + ExtroOffset, MediaItemTiming.MediaStart, MediaItemTiming.MediaEnd)
    End If
    Return MediaItemTiming.ExtroStart
  End Function

  Public Function GetNonTrimmedRelativeExtro() As TimeSpan
    If MediaItemTiming Is Nothing Then Return TimeSpan.Zero
    Return GetNonTrimmedAbsoluteExtro() - MediaItemTiming.MediaStart
  End Function

  Public Overrides Function ToString() As String
    Return $"'{ItemTitle}' ({ItemSequence.Reference})"
  End Function

  Public Shared Function IndexOfLogReference(items As List(Of LogItemTiming), logReference As Integer) As Integer
    If items Is Nothing Then Return (-1)
    ' Matches on the sequence's Reference; a Nothing list or no match returns -1.
    Dim l = (From i In items Where i.ItemSequence.Reference = logReference)
    If l.Count = 0 Then Return (-1)
    ' LogItemTiming does not override Equals, so IndexOf locates the matched instance itself, the
    ' first item with that Reference.
    Return items.IndexOf(l.FirstOrDefault)
  End Function

#End Region
End Class
