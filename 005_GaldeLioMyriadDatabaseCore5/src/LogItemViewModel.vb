' Wraps one LogItem for WPF-style data binding, turning its raw fields into captions, length
' texts, state flags and colours. Assigning LogItem hooks the item's own PropertyChanged through
' WithEvents, runs the item-type and media-id notification hooks, then announces that all
' properties changed. Later changes on the item go through _LogItem_PropertyChanged, which maps
' each source property name to the dependent view-model names and then calls the overridable
' DoLogItemPropertyChangedWork. ClockEditorMode switches many captions to a clock-template view.
' Colours come from media custom colours, an optional category attribute, a shared item-type
' dictionary watched through a weak collection-changed handler, and shared defaults. Nearly every
' getter returns an empty, False, zero or -1 result when no LogItem is set.
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports Newtonsoft.Json
Imports GaldeLio.Common5
Imports GaldeLio.MyriadMediaEngineCore5

Public Class LogItemViewModel
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Passing Nothing as propName creates args with a null name, which WPF bindings treat as "all
    ''' properties changed"; the LogItem setter relies on this.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' WithEvents lets the Handles clause on _LogItem_PropertyChanged follow whichever item is
    ''' assigned: replacing the field detaches the old item's handler and attaches the new one.
    ''' </summary>
    Protected WithEvents _LogItem As LogItem

    Property LogItem As LogItem
        Get
            Return _LogItem
        End Get
        Set(value As LogItem)
            ' The hooks run before the blanket notification so a derived override can refresh its
            ' own state for the new item with reason Initialized. The final Nothing notification
            ' then makes bindings re-read every property, including ones the hooks did not name.
            _LogItem = value
            ProcessItemTypeChangedNotification(ChangedNotificationTypeEnum.Initialized)
            ProcessMediaIdChangedNotification(ChangedNotificationTypeEnum.Initialized)
            NotifyPropertyChanged(Nothing)
        End Set
    End Property

    ''' <summary>
    ''' Maps a LogItem property name to the view-model properties computed from it. When a getter is
    ''' changed to read another LogItem field, add the getter's name under that field's case here,
    ''' or bound views will show stale values. Names not listed here only reach
    ''' DoLogItemPropertyChangedWork.
    ''' </summary>
    Private Sub _LogItem_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _LogItem.PropertyChanged
        Select Case e.PropertyName
            Case "ItemType"
                ProcessItemTypeChangedNotification(ChangedNotificationTypeEnum.PropertyChanged)
                ' ItemTypeChanged is raised after the type-dependent notifications and carries the
                ' raw ItemType, not EffectiveItemType; the ?. makes it Nothing when no item is
                ' set.
                RaiseEvent ItemTypeChanged(Me, LogItem?.ItemType)
            ' Status feeds IsEnabled, which in turn drives the colours and HasChainType, so all of
            ' them are re-announced together.
            Case "ItemStatus"
                NotifyPropertyChanged("IsEnabled")
                NotifyPropertyChanged("IsDropped")
                NotifyPropertyChanged("IsSoftDeleted")
                NotifyPropertyChanged("HasFailureReason")
                NotifyPropertyChanged("FailureReason")
                NotifyPropertyChanged("BackColor")
                NotifyPropertyChanged("BackColorHtml")
                NotifyPropertyChanged("TextColor")
                NotifyPropertyChanged("TextColorHtml")
                NotifyPropertyChanged("EffectiveChainType")
                NotifyPropertyChanged("HasChainType")
            Case "FailureCode"
                NotifyPropertyChanged("HasFailureReason")
                NotifyPropertyChanged("FailureReason")
                NotifyPropertyChanged("HasChainType")
            Case "ItemTitle"
                NotifyPropertyChanged("ItemTitle")
                NotifyPropertyChanged("SimpleTitle")
            Case "ItemSubTitle"
                NotifyPropertyChanged("ItemSubTitle")
                NotifyPropertyChanged("SimpleTitle")
            Case "ChainType"
                NotifyPropertyChanged("EffectiveChainType")
            Case "MediaId"
                ProcessMediaIdChangedNotification(ChangedNotificationTypeEnum.PropertyChanged)
            Case "ItemReference"
                NotifyPropertyChanged("ClockEditorInfo")
                ' ItemType here is the view model's EffectiveItemType, so the social-media flags
                ' are only refreshed for items whose effective type is SocialMedia.
                If ItemType = MyriadItemTypes.SocialMedia Then
                    NotifyPropertyChanged("IsTwitterPost")
                    NotifyPropertyChanged("IsFacebookPost")
                    NotifyPropertyChanged("IsAppNotification")
                End If
            Case "IsTrimmable"
                NotifyPropertyChanged("IsTrimmable")
                NotifyPropertyChanged("EffectiveLengthText")
            Case "AutoTrim", "AutoTrimMode"
                NotifyPropertyChanged("AutoTrimLongText")
                NotifyPropertyChanged("HasAlteredLength")
            Case "AutoTrimPlayRate"
                NotifyPropertyChanged("AutoTrimStretchPercentCaption")
            Case "IsDroppable"
                NotifyPropertyChanged("IsDroppable")
            Case "PlayingState"
                NotifyPropertyChanged("IsPlaying")
            Case "HasPlayed"
                NotifyPropertyChanged("HasPlayed")
            Case "ParentSectionHourMode"
                NotifyPropertyChanged("EffectiveChainType")
            Case "ItemFlags"
                NotifyPropertyChanged("IsLocked")
                NotifyPropertyChanged("IsAutoFilled")
            Case "ActualLength"
                NotifyPropertyChanged("EffectiveLengthText")
                NotifyPropertyChanged("HasDisplayLength")
            Case "EstimatedStartDateTimeUtc"
                NotifyPropertyChanged("EstimatedStartDateTime")
            Case "ReferenceDateTimeUtc"
                NotifyPropertyChanged("ItemSubTitle")
                NotifyPropertyChanged("ClockEditorInfo")
        End Select
        ' Runs for every property name, listed or not, after the built-in mapping.
        Call DoLogItemPropertyChangedWork(sender, e)
    End Sub

    ''' <summary>
    ''' Empty extension point for derived classes; _LogItem_PropertyChanged calls it last, with the
    ''' original sender and args.
    ''' </summary>
    Protected Overridable Sub DoLogItemPropertyChangedWork(sender As Object, e As PropertyChangedEventArgs)

    End Sub

    ''' <summary>
    ''' Tells the Process*ChangedNotification hooks whether they run because a new item was assigned
    ''' (Initialized) or because the current item raised a change (PropertyChanged). The base hooks
    ''' do not read it.
    ''' </summary>
    Public Enum ChangedNotificationTypeEnum
        Initialized = 0
        PropertyChanged = 1
        Other = 2
    End Enum

    ''' <summary>
    ''' The base behaviour only refreshes ClockEditorInfo, whose caption shows the MediaId for music
    ''' slots and several other types.
    ''' </summary>
    Protected Overridable Sub ProcessMediaIdChangedNotification(reason As ChangedNotificationTypeEnum)
        NotifyPropertyChanged("ClockEditorInfo")
    End Sub

    ''' <summary>
    ''' Re-announces the properties whose results depend on the item type; overrides should call the
    ''' base or repeat these names.
    ''' </summary>
    Protected Overridable Sub ProcessItemTypeChangedNotification(reason As ChangedNotificationTypeEnum)
        NotifyPropertyChanged("ItemTypeDescriptionMedium")
        NotifyPropertyChanged("IsTrimmable")
        NotifyPropertyChanged("IsDroppable")
        NotifyPropertyChanged("IsItemTypePlayable")
    End Sub

    ''' <summary>
    ''' Gives 0 when no item is set, so that case cannot be told apart from an item whose Reference
    ''' is 0.
    ''' </summary>
    ReadOnly Property LogReference As Integer
        Get
            If Me.LogItem Is Nothing Then
                Return 0
            Else
                Return Me.LogItem.Reference
            End If
        End Get
    End Property

    Private _ClockEditorMode As Boolean
    ''' <summary>
    ''' Only announces itself on change. Captions such as ItemTitle, ItemSubTitle, IsEnabled and
    ''' EstimatedStartDateTime read this flag but are not re-announced here. Set it before LogItem,
    ''' as the three-argument constructor does, or follow it with a refresh.
    ''' </summary>
    Property ClockEditorMode As Boolean
        Get
            Return _ClockEditorMode
        End Get
        Set(value As Boolean)
            If Not _ClockEditorMode.Equals(value) Then
                _ClockEditorMode = value
                NotifyPropertyChanged("ClockEditorMode")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Builds the main display caption from ItemType, ClockEditorMode and ItemStatus; the branches
    ''' switch on the raw ItemType, not EffectiveItemType.
    ''' </summary>
    Public ReadOnly Property ItemTitle As String
        Get
            If _LogItem Is Nothing Then Return ""
            With _LogItem
                Select Case .ItemType
                    Case MyriadItemTypes.HourMarker
                        ' Hour markers show their local sequence base time and a compact date
                        ' built from the culture's long date pattern.
                        With .SequenceBaseDateTimeUtc.ToLocalTime
                            Dim shortDateFormat As String = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.LongDatePattern
                            ' Shortens full month names to abbreviations; if the pattern has no
                            ' weekday, an abbreviated day is prepended. Example: "dd MMMM yyyy"
                            ' becomes "dd MMM yyyy", which has no "ddd", so the result is the
                            ' short time, ", ", the abbreviated day, a space, then the date. A
                            ' pattern starting "dddd, MMMM" already contains "ddd" and only has
                            ' its month shortened.
                            shortDateFormat = shortDateFormat.Replace("MMMM", "MMM")
                            If shortDateFormat.Contains("ddd") Then
                                Return .ToShortTimeString & ", " & .ToString(shortDateFormat)
                            Else
                                Return .ToShortTimeString & ", " & .ToString("ddd") & " " & .ToString(shortDateFormat)
                            End If
                        End With
                    Case MyriadItemTypes.HourStart,
                     MyriadItemTypes.AudioBreak,
                     MyriadItemTypes.TimeAnnouncement
                        ' In the clock editor these types show no title; otherwise the LogItem's
                        ' subtitle fills the title slot.
                        If ClockEditorMode Then Return ""
                        Return $"{.ItemSubTitle}"
                    Case MyriadItemTypes.Weather
                        If ClockEditorMode Then Return ""
                        ' Comparing with > "" is true only for a non-empty string; Nothing
                        ' compares as empty, so both cases fall through to the subtitle.
                        If .ItemTitle > "" Then Return .ItemTitle
                        Return .ItemSubTitle
                    Case MyriadItemTypes.PatronDataUpdate
                        If .ItemTitle > "" Then Return .ItemTitle
                        ' Falls back to the subtitle and Information(1), joined by a space.
                        Return .ItemSubTitle & " " & .Information(1)
                    Case Else
                        ' Clock editor: auto hooks show this view model's ItemSubTitle (the "N
                        ' items" text), unfilled music slots (MediaId 0 or less) are blank, and
                        ' other types show the raw title.
                        If ClockEditorMode Then
                            If .ItemType = MyriadItemTypes.AutoHook Then
                                Return Me.ItemSubTitle
                            ElseIf .ItemType = MyriadItemTypes.MusicSlot AndAlso .MediaId <= 0 Then
                                Return ""
                            Else
                                Return .ItemTitle
                            End If
                        Else
                            ' ItemStatus is a flag set, and And tests the Bad bit, so a Bad item
                            ' shows a warning caption even when other bits are set. Music slots
                            ' always take the "Non-scheduled" form; Trim removes the trailing
                            ' space when the subtitle is empty.
                            If (.ItemStatus And LogItemStatusEnum.Bad) Then
                                If Not .ItemType = MyriadItemTypes.MusicSlot AndAlso .ItemTitle > "" Then
                                    Return "(Invalid) " & .ItemTitle
                                Else
                                    Return ("Non-scheduled " & .ItemSubTitle).Trim
                                End If
                            ElseIf MediaEngCoreShared.IsMyriadTypePlayable(.ItemType, True) Then
                                If .ItemType = MyriadItemTypes.AutoHook Then
                                    Return .ItemSubTitle
                                ElseIf .ItemTitle = "" Then
                                    Return "(" & .ItemSubTitle & ")"
                                Else
                                    Return .ItemTitle
                                End If
                            ' Generic items with a blank title borrow the media item's DisplayAs,
                            ' or its title when DisplayAs is empty.
                            ElseIf .ItemType = MyriadItemTypes.GenericItem Then
                                Dim retval = .ItemTitle
                                If String.IsNullOrWhiteSpace(retval) AndAlso .MediaItem IsNot Nothing Then
                                    retval = If(.MediaItem.DisplayAs > "", .MediaItem.DisplayAs, .MediaItem.ItemTitle)
                                End If
                                Return retval
                            Else
                                ' Remaining types join subtitle and title as "subtitle: title"
                                ' when a subtitle exists.
                                Dim retval = .ItemSubTitle
                                If retval > "" Then
                                    Return retval & ": " & .ItemTitle
                                Else
                                    Return .ItemTitle
                                End If
                            End If
                        End If
                End Select
            End With
        End Get
    End Property
    ''' <summary>
    ''' Secondary caption, mostly the local reference time for timed markers. In the clock editor
    ''' those times are blank.
    ''' </summary>
    Public ReadOnly Property ItemSubTitle As String
        Get
            If _LogItem Is Nothing Then Return ""
            With _LogItem
                Select Case .ItemType
                    Case MyriadItemTypes.HourMarker
                        ' Uses equality, so only a status of exactly Bad hides the marker's
                        ' subtitle.
                        If Not ClockEditorMode AndAlso .ItemStatus = LogItemStatusEnum.Bad Then
                            Return ""
                        End If
                        Return .ItemTitle
                    Case MyriadItemTypes.HourStart,
                     MyriadItemTypes.TimeAnnouncement
                        If ClockEditorMode Then Return ""
                        ' Format "T" is the culture's long time pattern, so seconds are included.
                        Return .ReferenceDateTimeUtc.ToLocalTime.ToString("T")
                    Case MyriadItemTypes.AudioBreak
                        If ClockEditorMode Then Return ""
                        Dim retval = .ReferenceDateTimeUtc.ToLocalTime.ToString("T")
                        ' Information(1) is read as seconds and shown as a negative duration.
                        ' Example: 90 becomes the TimeSpan 00:01:30 and is appended as " (-" +
                        ' TrimmedTime text + ")".
                        If .Information(1) <> 0 Then
                            retval &= " (-" & TrimmedTime(TimeSpan.FromSeconds(.Information(1)), TrimTimeParts.LMinsSecs) & ")"
                        End If
                        Return retval
                    Case MyriadItemTypes.AutoHook
                        Try
                            ' InformationString(1) holds JSON for AutoHookParams; a null result or
                            ' any exception while parsing yields "(Invalid settings)".
                            Dim params = JsonConvert.DeserializeObject(Of AutoHookParams)(.InformationString(1))
                            If params IsNot Nothing Then
                                Return $"{params.NumberItems.ToString} items"
                            End If
                        Catch ex As Exception
                        End Try
                        Return "(Invalid settings)"
                    Case MyriadItemTypes.Spot
                        Return .ItemSubTitle
                    Case MyriadItemTypes.MusicSlot
                        ' Good is tested as a bit. A good slot outside the clock editor shows its
                        ' subtitle; otherwise the slot shows its reference time, or blank in the
                        ' clock editor.
                        If Not ClockEditorMode AndAlso (.ItemStatus And LogItemStatusEnum.Good) Then
                            Return .ItemSubTitle
                        Else
                            If ClockEditorMode Then Return ""
                            Return .ReferenceDateTimeUtc.ToLocalTime.ToString("T")
                        End If
                    Case MyriadItemTypes.Weather
                        If ClockEditorMode Then Return ""
                        Return .ReferenceDateTimeUtc.ToLocalTime.ToString("T")
                    Case Else
                        ' Static messages return Nothing rather than "", although the Select
                        ' itself switched on the raw ItemType.
                        If .EffectiveItemType = MyriadItemTypes.StaticMessage Then
                            Return Nothing
                        Else
                            Return .ItemSubTitle
                        End If
                End Select
            End With
        End Get
    End Property
    ''' <summary>
    ''' Combines title and subtitle into one line; audio breaks show only their negative duration,
    ''' or Nothing when Information(1) is 0.
    ''' </summary>
    Public ReadOnly Property SimpleTitle As String
        Get
            If _LogItem Is Nothing Then Return ""
            With _LogItem
                Select Case .ItemType
                    Case MyriadItemTypes.AudioBreak
                        If .Information(1) <> 0 Then
                            Return "(-" & TrimmedTime(TimeSpan.FromSeconds(.Information(1)), TrimTimeParts.LMinsSecs) & ")"
                        Else
                            Return Nothing
                        End If
                    Case Else
                        Dim p1 As String = Me.ItemTitle
                        Dim p2 As String = Me.ItemSubTitle
                        ' Example: title "News" and subtitle "10:00:00" give "News - 10:00:00"; an
                        ' empty title with that subtitle gives "- 10:00:00" after Trim; when both
                        ' are empty the result is Nothing.
                        If p2 > "" Then
                            Return String.Format("{0} - {1}", p1, p2).Trim
                        ElseIf p1 > "" Then
                            Return String.Format("{0}", p1).Trim
                        Else
                            Return Nothing
                        End If
                End Select
            End With
        End Get
    End Property
    ''' <summary>
    ''' Short info column for the clock editor. Numeric values such as MediaId and Information(1)
    ''' are turned into text by implicit conversion.
    ''' </summary>
    Public ReadOnly Property ClockEditorInfo As String
        Get
            If _LogItem Is Nothing Then Return Nothing
            With _LogItem
                Select Case .ItemType
                    Case MyriadItemTypes.MusicSlot
                        If .MediaId > 0 Then Return .MediaId
                        ' Only the minute, second and millisecond of the UTC reference time are
                        ' kept, so the hour is shown as "XX". Example: a reference of hh:07:05.250
                        ' gives a TimeSpan of 7 min 5.25 s, formatted by TrimmedTime with
                        ' hundredths after "XX:". Filled music slots (MediaId > 0) show the ID
                        ' instead.
                        Dim TS As New TimeSpan(0, 0, .ReferenceDateTimeUtc.Minute, .ReferenceDateTimeUtc.Second, .ReferenceDateTimeUtc.Millisecond)
                        Return "XX:" & TrimmedTime(TS, TrimTimeParts.LMinsSecsHundredths)
                    Case MyriadItemTypes.HourStart,
                     MyriadItemTypes.Weather,
                     MyriadItemTypes.AudioBreak,
                     MyriadItemTypes.TimeAnnouncement
                        Dim TS As New TimeSpan(0, 0, .ReferenceDateTimeUtc.Minute, .ReferenceDateTimeUtc.Second, .ReferenceDateTimeUtc.Millisecond)
                        Return "XX:" & TrimmedTime(TS, TrimTimeParts.LMinsSecsHundredths)
                    Case MyriadItemTypes.PatronDataUpdate
                        Return .Information(1)
                    Case MyriadItemTypes.SocialMedia
                        Return .ItemReference
                    Case Else
                        If .MediaId > 0 Then Return .MediaId
                        Return Nothing
                End Select
            End With
        End Get
    End Property
    ''' <summary>
    ''' Delegates to LogItem.ToString, or returns "Empty" when no item is set.
    ''' </summary>
    Public Overrides Function ToString() As String
        If _LogItem Is Nothing Then
            Return "Empty"
        Else
            Return _LogItem.ToString
        End If
    End Function
    Public ReadOnly Property IsPlaying As Boolean
        Get
            If _LogItem Is Nothing Then Return False
            Return _LogItem.PlayingState = LogItemPlayingStateEnum.Playing
        End Get
    End Property
    Public ReadOnly Property HasPlayed As Boolean
        Get
            If _LogItem Is Nothing Then Return False
            Return _LogItem.HasPlayed
        End Get
    End Property
    ''' <summary>
    ''' True only when the media item reports ContentExists as -1; no item or no media item gives
    ''' False.
    ''' </summary>
    Public ReadOnly Property IsMissing As Boolean
        Get
            If _LogItem Is Nothing OrElse _LogItem.MediaItem Is Nothing Then Return False
            Return _LogItem.MediaItem.ContentExists = -1
        End Get
    End Property
    ''' <summary>
    ''' In the clock editor every present item is enabled. Otherwise the media must be valid at the
    ''' estimated start, and ItemStatus must equal Good exactly, so Good combined with any other
    ''' flag bit is not enabled.
    ''' </summary>
    Public ReadOnly Property IsEnabled As Boolean
        Get
            If _LogItem Is Nothing Then
                Return False
            ElseIf ClockEditorMode Then
                Return True
            ElseIf Not Me.IsValidForScheduledTime Then
                Return False
            Else
                Return _LogItem.ItemStatus = LogItemStatusEnum.Good
            End If
        End Get
    End Property
    Public ReadOnly Property IsDropped As Boolean
        Get
            If _LogItem Is Nothing Then Return False
            ' The flag test is converted to Boolean, so nonzero means the Dropped bit is set.
            ' IsSoftDeleted, IsLocked and IsAutoFilled below follow the same pattern.
            Return _LogItem.ItemStatus And LogItemStatusEnum.Dropped
        End Get
    End Property
    Public ReadOnly Property IsDroppable As Boolean
        Get
            If _LogItem Is Nothing Then Return False
            Return _LogItem.IsDroppable
        End Get
    End Property
    Public ReadOnly Property IsTrimmable As Boolean
        Get
            If _LogItem Is Nothing Then Return False
            ' Only spots and item groups can be trimmable, whatever LogItem.IsTrimmable says for
            ' other types.
            Return (_LogItem.ItemType = MyriadItemTypes.Spot OrElse _LogItem.ItemType = MyriadItemTypes.ItemGroup) AndAlso _LogItem.IsTrimmable
        End Get
    End Property
    Public ReadOnly Property IsSoftDeleted As Boolean
        Get
            If _LogItem Is Nothing Then Return False
            Return _LogItem.ItemStatus And LogItemStatusEnum.SoftDeleted
        End Get
    End Property
    Public ReadOnly Property IsLocked As Boolean
        Get
            If _LogItem Is Nothing Then Return False
            Return _LogItem.ItemFlags And LogItemFlagsEnum.Locked
        End Get
    End Property
    Public ReadOnly Property CanBeLocked As Boolean
        Get
            ' Uses the effective ItemType, which already returns the enum's default value when no
            ' item is set.
            Select Case ItemType
                Case MyriadItemTypes.SectionSpecific,
                    MyriadItemTypes.HourEnd,
                    MyriadItemTypes.HourMarker
                    Return False
                Case Else
                    Return True
            End Select
        End Get
    End Property
    Public ReadOnly Property IsAutoFilled As Boolean
        Get
            If _LogItem Is Nothing Then Return False
            Return _LogItem.ItemFlags And LogItemFlagsEnum.AutoFilled
        End Get
    End Property

    Public ReadOnly Property IsValidForScheduledTime As Boolean
        Get
            ' Items without a media item, or with no item at all, count as valid; otherwise the
            ' media item judges the estimated UTC start.
            If _LogItem?.MediaItem Is Nothing Then Return True
            Return _LogItem.MediaItem.IsValidForDateTime(_LogItem.EstimatedStartDateTimeUtc)
        End Get
    End Property

    Public ReadOnly Property HasFailureReason As Boolean
        Get
            If _LogItem Is Nothing Then Return False
            ' CInt of the code is converted to Boolean, so any nonzero FailureCode means True.
            Return CInt(_LogItem.FailureCode)
        End Get
    End Property
    Public ReadOnly Property FailureReason As String
        Get
            If _LogItem Is Nothing Then
                Return Nothing
            ElseIf _LogItem.FailureCode = 0 Then
                Return Nothing
            Else
                ' The text comes from EnumDescription of the code, prefixed by "Failed: ".
                Return "Failed: " & EnumDescription(_LogItem.FailureCode)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Raised from the IsHighlit setter.
    ''' </summary>
    Public Event Checked As CheckedEventHandler
    Public Event UnChecked As UnCheckedEventHandler
    Public Delegate Sub CheckedEventHandler()
    Public Delegate Sub UnCheckedEventHandler()

    Private _IsHighlit As Boolean
    Property IsHighlit As Boolean
        Get
            Return _IsHighlit
        End Get
        Set(value As Boolean)
            ' The notification and either Checked or UnChecked follow on every assignment,
            ' according to the new value, whether or not it differed.
            If _IsHighlit <> value Then _IsHighlit = value
            NotifyPropertyChanged("IsHighlit")
            If _IsHighlit Then
                RaiseEvent Checked()
            Else
                RaiseEvent UnChecked()
            End If
        End Set
    End Property

    Public ReadOnly Property IntroLengthText As String
        Get
            If _LogItem Is Nothing OrElse _LogItem.MediaItem Is Nothing Then
                Return ""
            ElseIf _LogItem.MediaItem.Intro.Length <= TimeSpan.Zero Then
                Return ""
            Else
                ' Measures from media start to intro end rather than using Intro.Length. Example:
                ' media starting at 0.5 s with its intro ending at 10.5 s gives 10 s, shown in
                ' brackets as TrimmedTime seconds.
                Dim D As TimeSpan = _LogItem.MediaItem.Intro.End - _LogItem.MediaItem.MediaLength.Start
                Return "(" & TrimmedTime(D, TrimTimeParts.LSecs) & ")"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns DateTime's default value when no item is set.
    ''' </summary>
    Public ReadOnly Property EstimatedStartDateTime As DateTime
        Get
            If _LogItem Is Nothing Then
                Return Nothing
            End If
            With _LogItem
                If ClockEditorMode Then
                    ' In the clock editor the stored UTC value is relabelled Local without
                    ' conversion, so the template time is shown as stored.
                    Return DateTime.SpecifyKind(.EstimatedStartDateTimeUtc, DateTimeKind.Local)
                End If
                Select Case .ItemType
                    Case MyriadItemTypes.HourStart, MyriadItemTypes.AudioBreak, MyriadItemTypes.TimeAnnouncement, MyriadItemTypes.HourMarker
                        ' Timed markers more than 250 ms past a whole second have their local time
                        ' of day passed through RoundUpToSecond and added back to the date. At 250
                        ' ms or less, the plain local time is returned.
                        If .EstimatedStartDateTimeUtc.Millisecond > 250 Then
                            Dim retval = .EstimatedStartDateTimeUtc.ToLocalTime
                            Return retval.Date.Add(RoundUpToSecond(retval.TimeOfDay))
                        End If
                End Select
                Return .EstimatedStartDateTimeUtc.ToLocalTime
            End With
        End Get
    End Property

    ''' <summary>
    ''' Hours-to-hundredths length from media start to extro start, for media-item types with a
    ''' loaded media item; other items use ActualLength. Example: a start of 0.2 s and an extro
    ''' start of 180.2 s give a 3-minute span.
    ''' </summary>
    Public ReadOnly Property OriginalLengthLongText As String
        Get
            If _LogItem Is Nothing Then Return ""
            With _LogItem
                If MediaEngCoreShared.IsMyriadTypeMediaItem(.ItemType) AndAlso .MediaItem IsNot Nothing Then
                    Return TrimmedTime(.MediaItem.Extro.Start - .MediaItem.MediaLength.Start, TrimTimeParts.LHoursMinsSecsHundredths)
                Else
                    Return TrimmedTime(.ActualLength, TrimTimeParts.LHoursMinsSecsHundredths)
                End If
            End With
        End Get
    End Property

    ''' <summary>
    ''' Same source as OriginalLengthLongText, but formatted as minutes and seconds.
    ''' </summary>
    Public ReadOnly Property OriginalLengthText As String
        Get
            If _LogItem Is Nothing Then Return ""
            With _LogItem
                If MediaEngCoreShared.IsMyriadTypeMediaItem(.ItemType) AndAlso .MediaItem IsNot Nothing Then
                    Return TrimmedTime(.MediaItem.Extro.Start - .MediaItem.MediaLength.Start, TrimTimeParts.MinsSecs)
                Else
                    Return TrimmedTime(.ActualLength, TrimTimeParts.MinsSecs)
                End If
            End With
        End Get
    End Property
    Public ReadOnly Property OriginalLengthWithEndingText As String
        Get
            If _LogItem Is Nothing Then Return ""
            With _LogItem
                Dim retval As String = TrimmedTime(.ActualLength, TrimTimeParts.MinsSecs)
                ' Media-item types with no loaded media item show "(Unknown)"; the ending
                ' description is appended only when a media item exists.
                If MediaEngCoreShared.IsMyriadTypeMediaItem(.ItemType) Then
                    If .MediaItem Is Nothing Then
                        Return "(Unknown)"
                    Else
                        retval = TrimmedTime(.MediaItem.Extro.Start - .MediaItem.MediaLength.Start, TrimTimeParts.MinsSecs)
                    End If
                End If
                If .MediaItem IsNot Nothing Then retval &= .MediaItem.EndingDescription(ItemDescriptionTypeEnum.Normal)
                Return retval
            End With
        End Get
    End Property
    Public ReadOnly Property HasAlteredLength As Boolean
        Get
            If _LogItem Is Nothing Then Return False
            With _LogItem
                ' Or evaluates both flags; True when either an auto-trim fade or an extro offset
                ' is set.
                Return .HasAutoTrimFade Or .HasExtroOffset
            End With
        End Get
    End Property
    Public ReadOnly Property HasDisplayLength As Boolean
        Get
            If _LogItem Is Nothing Then Return False
            With _LogItem
                Select Case .ItemType
                    Case MyriadItemTypes.HourMarker
                        ' Hour markers count as having a length only when Reference is positive.
                        Return .Reference > 0
                    Case Else
                        Return .HasLength
                End Select
            End With
        End Get
    End Property

    ''' <summary>
    ''' Lengths under one second show one decimal of seconds in invariant format, so 0.46 s becomes
    ''' "0.5 sec". Longer lengths go through RoundUpToSecond and show minutes and seconds. The media
    ''' item's ending description is appended.
    ''' </summary>
    Public ReadOnly Property EffectiveLengthText As String
        Get
            If _LogItem Is Nothing Then Return ""
            With _LogItem
                Dim D As TimeSpan = .EffectiveMainLength
                Dim retval As String
                If D < TimeSpan.FromSeconds(1) Then
                    retval = $"{ToInvariantString(Math.Round(D.TotalSeconds, 1))} sec"
                Else
                    retval = TrimmedTime(RoundUpToSecond(D), TrimTimeParts.MinsSecs)
                End If
                If .MediaItem IsNot Nothing Then retval &= .MediaItem.EndingDescription(ItemDescriptionTypeEnum.Normal)
                If .ItemType = MyriadItemTypes.Spot OrElse .ItemType = MyriadItemTypes.ItemGroup Then
                    ' Spots and item groups that cannot be trimmed have surrounding whitespace
                    ' removed and a trailing "*" added.
                    If Not .IsTrimmable Then retval = retval.Trim & "*"
                End If
                Return retval
            End With
        End Get
    End Property

    Public ReadOnly Property EffectiveLengthLongText As String
        Get
            If _LogItem Is Nothing Then Return ""
            With _LogItem
                Return TrimmedTime(.EffectiveMainLength, TrimTimeParts.LHoursMinsSecsHundredths)
            End With
        End Get
    End Property

    Public ReadOnly Property AutoTrimLongText As String
        Get
            If _LogItem Is Nothing Then Return ""
            With _LogItem
                ' Shown only when an auto-trim fade exists and the trim amount is nonzero.
                If .HasAutoTrimFade AndAlso .AutoTrim <> TimeSpan.Zero Then
                    Return TrimmedTime(.AutoTrim, TrimTimeParts.LHoursMinsSecsHundredths)
                Else
                    Return ""
                End If
            End With
        End Get
    End Property
    Public ReadOnly Property AutoTrimStretchPercentCaption As String
        Get
            If _LogItem Is Nothing Then Return ""
            With _LogItem
                If .HasAutoTrimPlayRate Then
                    ' The caption comes from GetTimeStretchSummaryText; it is empty when no
                    ' play-rate trim applies.
                    Return MediaEngCoreShared.GetTimeStretchSummaryText(.AutoTrimPlayRate)
                Else
                    Return ""
                End If
            End With
        End Get
    End Property

    ''' <summary>
    ''' Raised from _LogItem_PropertyChanged with the item's raw ItemType.
    ''' </summary>
    Public Event ItemTypeChanged(sender As LogItemViewModel, ByVal newItemType As MyriadItemTypes?)

    ''' <summary>
    ''' Returns the effective type, unlike many members here that switch on _LogItem.ItemType; with
    ''' no item it is the enum's default value.
    ''' </summary>
    ReadOnly Property ItemType As MyriadItemTypes
        Get
            If _LogItem Is Nothing Then Return Nothing
            Return _LogItem.EffectiveItemType
        End Get
    End Property
    ReadOnly Property IsItemTypePlayable As Boolean
        Get
            If _LogItem Is Nothing Then Return False
            ' Playability checks the raw ItemType, with True as the second argument, as ItemTitle
            ' does.
            Return MediaEngCoreShared.IsMyriadTypePlayable(_LogItem.ItemType, True)
        End Get
    End Property
    ReadOnly Property ItemTypeDescriptionMedium As String
        Get
            If _LogItem Is Nothing Then Return ""
            Return _LogItem.ItemTypeDescriptionMedium
        End Get
    End Property

    ReadOnly Property MediaId As String
        Get
            If _LogItem Is Nothing Then Return ""
            With _LogItem
                ' "If .MediaId" converts the number to Boolean, so any nonzero ID is returned as
                ' text and zero gives "". Patron-data updates show the type description and
                ' Information(1).
                If MediaEngCoreShared.IsMyriadTypeMediaItem(.EffectiveItemType) Then
                    If .MediaId Then Return .MediaId
                    Return ""
                ElseIf .ItemType = MyriadItemTypes.GenericItem Then
                    If .MediaId Then Return .MediaId
                    Return ""
                ElseIf .ItemType = MyriadItemTypes.PatronDataUpdate Then
                    Return $"{ .ItemTypeDescriptionMedium } {.Information(1).ToString}"
                Else
                    Return ""
                End If
            End With
        End Get
    End Property
    ReadOnly Property MediaIdDisplay As String
        Get
            ' Hour markers with a nonzero Reference show a label chosen by Information(1): 1 gives
            ' "Live", 2 "Auto", 3 "A/Fade", and other values fall through to "". Other types show
            ' MediaId.
            If ItemType = MyriadItemTypes.HourMarker Then
                If _LogItem.Reference = 0 Then Return ""
                Select Case _LogItem.Information(1)
                    Case 1
                        Return "Live"
                    Case 2
                        Return "Auto"
                    Case 3
                        Return "A/Fade"
                End Select
            Else
                Return MediaId
            End If
            Return ""
        End Get
    End Property
    ReadOnly Property MediaIdCaption As String
        Get
            ' Uses "n/a" when MediaId is empty.
            Dim idCaption = If(MediaId > "", MediaId.ToString, "n/a")
            Return $"Media ID: {idCaption}"
        End Get
    End Property

    ReadOnly Property MediaIdDisplayCaption As String
        Get
            ' Same hour-marker labels as MediaIdDisplay; other types get "ID: " followed by
            ' MediaId or "n/a".
            If ItemType = MyriadItemTypes.HourMarker Then
                If _LogItem.Reference = 0 Then Return ""
                Select Case _LogItem.Information(1)
                    Case 1
                        Return "Live"
                    Case 2
                        Return "Auto"
                    Case 3
                        Return "A/Fade"
                End Select
            Else
                Dim idCaption = If(MediaId > "", MediaId.ToString, "n/a")
                Return $"ID: {idCaption}"
            End If
            Return ""
        End Get
    End Property

    ReadOnly Property MediaTypeAndIdCaption As String
        Get
            If _LogItem Is Nothing Then Return ""
            With _LogItem
                If .ItemType = MyriadItemTypes.PatronDataUpdate Then
                    Return $"{ .ItemTypeDescriptionMedium } {.Information(1).ToString}"
                ElseIf .MediaId > 0 Then
                    Return $"{ .ItemTypeDescriptionMedium }, Media ID:{ .MediaId.ToString }"
                Else
                    ' Without a media ID, the name comes from the effective ItemType.
                    Return $"{MediaEngCoreShared.GetItemTypeName(ItemType, ItemDescriptionTypeEnum.Normal)}"
                End If
            End With
        End Get
    End Property

    ''' <summary>
    ''' For the five listed types, a non-empty InformationString(2) wins; otherwise the
    ''' CategoryAttribute description is used, which is Nothing when no attribute is set.
    ''' </summary>
    Public ReadOnly Property CategoryCaption As String
        Get
            If _LogItem Is Nothing OrElse _LogItem.InformationString Is Nothing Then Return ""
            Select Case _LogItem.ItemType
                Case MyriadItemTypes.Music, MyriadItemTypes.MusicSlot, MyriadItemTypes.Spot, MyriadItemTypes.Weather, MyriadItemTypes.LiveEvent
                    If _LogItem.InformationString(2) > "" Then Return _LogItem.InformationString(2)
                    Return CategoryAttribute?.Description
                Case Else
                    Return ""
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Reads Information(2) for the listed types; returns -1 without an item or array, and 0 for
    ''' other types. The setter writes the same slot only for those types and raises no
    ''' notification.
    ''' </summary>
    Overridable Property CategoryNumber As Integer
        Get
            If _LogItem Is Nothing OrElse _LogItem.Information Is Nothing Then Return -1
            Select Case _LogItem.ItemType
                Case MyriadItemTypes.Music, MyriadItemTypes.MusicSlot, MyriadItemTypes.Spot, MyriadItemTypes.Weather, MyriadItemTypes.LiveEvent
                    Return _LogItem.Information(2)
                Case Else
                    Return 0
            End Select
        End Get
        Set(value As Integer)
            If _LogItem Is Nothing OrElse _LogItem.Information Is Nothing Then Exit Property
            Select Case _LogItem.ItemType
                Case MyriadItemTypes.Music, MyriadItemTypes.MusicSlot, MyriadItemTypes.Spot, MyriadItemTypes.Weather, MyriadItemTypes.LiveEvent
                    _LogItem.Information(2) = value
                Case Else
                    Exit Property
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Category source for BackColor and for the fallback caption; it is set from outside this
    ''' class.
    ''' </summary>
    Protected _CategoryAttribute As StationAttribute
    Property CategoryAttribute As StationAttribute
        Get
            Return _CategoryAttribute
        End Get
        Set(value As StationAttribute)
            ' With no current attribute, any assignment, including Nothing, notifies. BackColor is
            ' announced only when category colours are in use, because BackColor reads the
            ' attribute only then.
            If _CategoryAttribute Is Nothing OrElse Not _CategoryAttribute.Equals(value) Then
                _CategoryAttribute = value
                NotifyPropertyChanged("CategoryAttribute")
                NotifyPropertyChanged("CategoryCaption")
                If _UseCategoryColors Then NotifyPropertyChanged("BackColor")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reads InformationString(3) for the listed types; the matching number is Information(3) in
    ''' TypeNumber.
    ''' </summary>
    Public ReadOnly Property TypeCaption As String
        Get
            If _LogItem Is Nothing OrElse _LogItem.InformationString Is Nothing Then Return ""
            Select Case _LogItem.ItemType
                Case MyriadItemTypes.Music, MyriadItemTypes.MusicSlot, MyriadItemTypes.Spot, MyriadItemTypes.Weather, MyriadItemTypes.LiveEvent
                    Return _LogItem.InformationString(3)
                Case Else
                    Return ""
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Same pattern as CategoryNumber, on slot 3, with no notification on set.
    ''' </summary>
    Property TypeNumber As Integer
        Get
            If _LogItem Is Nothing OrElse _LogItem.Information Is Nothing Then Return -1
            Select Case _LogItem.ItemType
                Case MyriadItemTypes.Music, MyriadItemTypes.MusicSlot, MyriadItemTypes.Spot, MyriadItemTypes.Weather, MyriadItemTypes.LiveEvent
                    Return _LogItem.Information(3)
                Case Else
                    Return 0
            End Select
        End Get
        Set(value As Integer)
            If _LogItem Is Nothing OrElse _LogItem.Information Is Nothing Then Exit Property
            Select Case _LogItem.ItemType
                Case MyriadItemTypes.Music, MyriadItemTypes.MusicSlot, MyriadItemTypes.Spot, MyriadItemTypes.Weather, MyriadItemTypes.LiveEvent
                    _LogItem.Information(3) = value
                Case Else
                    Exit Property
            End Select
        End Set
    End Property
    ''' <summary>
    ''' The slot 4 caption is shown only for music and spots.
    ''' </summary>
    Public ReadOnly Property GenderCaption As String
        Get
            If _LogItem Is Nothing OrElse _LogItem.InformationString Is Nothing Then Return ""
            Select Case _LogItem.ItemType
                Case MyriadItemTypes.Music, MyriadItemTypes.Spot
                    Return _LogItem.InformationString(4)
                Case Else
                    Return ""
            End Select
        End Get
    End Property

    ''' <summary>
    ''' The getter reads Information(4) for music and spots; the setter writes it for any of the
    ''' five listed types.
    ''' </summary>
    Property GenderNumber As Integer
        Get
            If _LogItem Is Nothing OrElse _LogItem.Information Is Nothing Then Return -1
            Select Case _LogItem.ItemType
                Case MyriadItemTypes.Music, MyriadItemTypes.Spot
                    Return _LogItem.Information(4)
                Case Else
                    Return 0
            End Select
        End Get
        Set(value As Integer)
            If _LogItem Is Nothing OrElse _LogItem.Information Is Nothing Then Exit Property
            Select Case _LogItem.ItemType
                Case MyriadItemTypes.Music, MyriadItemTypes.MusicSlot, MyriadItemTypes.Spot, MyriadItemTypes.Weather, MyriadItemTypes.LiveEvent
                    _LogItem.Information(4) = value
                Case Else
                    Exit Property
            End Select
        End Set
    End Property

    ''' <summary>
    ''' The slot 5 caption is shown only for music and spots.
    ''' </summary>
    Public ReadOnly Property EraCaption As String
        Get
            If _LogItem Is Nothing OrElse _LogItem.InformationString Is Nothing Then Return ""
            Select Case _LogItem.ItemType
                Case MyriadItemTypes.Music, MyriadItemTypes.Spot
                    Return _LogItem.InformationString(5)
                Case Else
                    Return ""
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Same getter and setter split as GenderNumber, on Information(5).
    ''' </summary>
    Property EraNumber As Integer
        Get
            If _LogItem Is Nothing OrElse _LogItem.Information Is Nothing Then Return -1
            Select Case _LogItem.ItemType
                Case MyriadItemTypes.Music, MyriadItemTypes.Spot
                    Return _LogItem.Information(5)
                Case Else
                    Return 0
            End Select
        End Get
        Set(value As Integer)
            If _LogItem Is Nothing OrElse _LogItem.Information Is Nothing Then Exit Property
            Select Case _LogItem.ItemType
                Case MyriadItemTypes.Music, MyriadItemTypes.MusicSlot, MyriadItemTypes.Spot, MyriadItemTypes.Weather, MyriadItemTypes.LiveEvent
                    _LogItem.Information(5) = value
                Case Else
                    Exit Property
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Decides whether a chain-type indicator is shown. A failure reason, or media not valid at the
    ''' scheduled time, rules it out first. Hour markers, audio breaks and time announcements never
    ''' show one; generic, social-media and GpLinkIn items always do.
    ''' </summary>
    Public ReadOnly Property HasChainType As Boolean
        Get
            If _LogItem Is Nothing Then Return False
            If HasFailureReason Then Return False
            With _LogItem
                If Not Me.IsValidForScheduledTime Then Return False
                Select Case .ItemType
                    Case MyriadItemTypes.HourMarker
                        Return False
                    Case MyriadItemTypes.AudioBreak, MyriadItemTypes.TimeAnnouncement
                        Return False
                    Case MyriadItemTypes.AutoHook
                        If Not IsEnabled Then Return False
                        ' Outside the clock editor, an auto hook also needs a positive
                        ' ActualLength.
                        If Not ClockEditorMode AndAlso .ActualLength <= TimeSpan.Zero Then Return False
                        Return True
                    Case MyriadItemTypes.GenericItem, MyriadItemTypes.SocialMedia
                        Return True
                    Case MyriadItemTypes.GpLinkIn
                        Return True
                    Case MyriadItemTypes.Music
                        If Not IsEnabled Then Return False
                        ' A music item with no media ID, a blank reference and at least one note
                        ' has no chain type; And evaluates all three parts.
                        If .MediaId = 0 And (String.IsNullOrWhiteSpace(.ItemReference)) And .Notes.Count > 0 Then Return False
                        Return True
                    Case Else
                        If Not IsEnabled Then Return False
                        Return MediaEngCoreShared.IsMyriadTypePlayable(.ItemType, True)
                End Select
            End With
        End Get
    End Property

    ''' <summary>
    ''' In Emergency and LifeSafety hour modes, a ChainType of 0 is reported as Auto; in other modes
    ''' ChainType is returned as stored. Without an item, the result is Auto.
    ''' </summary>
    ReadOnly Property EffectiveChainType As LogItemChainTypeEnum
        Get
            If _LogItem Is Nothing Then Return LogItemChainTypeEnum.Auto
            Select Case _LogItem.ParentSectionHourMode
                Case DbCoreShared.QaeModeEnum.Emergency, DbCoreShared.QaeModeEnum.LifeSafety
                    If _LogItem.ChainType = 0 Then
                        Return LogItemChainTypeEnum.Auto
                    Else
                        Return _LogItem.ChainType
                    End If
                Case Else
                    Return LogItem.ChainType
            End Select
        End Get
    End Property

    ReadOnly Property ImageSmallThumbnail As String
        Get
            ' Only the first image location is used; its small thumbnail is preferred, then its
            ' full Location.
            If _LogItem Is Nothing OrElse _LogItem.MediaItem Is Nothing OrElse _LogItem.MediaItem.ImageLocations Is Nothing OrElse _LogItem.MediaItem.ImageLocations.Count = 0 Then Return Nothing
            With _LogItem.MediaItem.ImageLocations(0)
                If Not String.IsNullOrEmpty(.SmallThumbnailLocation) Then Return .SmallThumbnailLocation
                If Not String.IsNullOrEmpty(.Location) Then Return .Location
                Return Nothing
            End With
        End Get
    End Property

    ReadOnly Property ImageMediumThumbnail As String
        Get
            If _LogItem Is Nothing OrElse _LogItem.MediaItem Is Nothing OrElse _LogItem.MediaItem.ImageLocations Is Nothing OrElse _LogItem.MediaItem.ImageLocations.Count = 0 Then Return Nothing
            With _LogItem.MediaItem.ImageLocations(0)
                If Not String.IsNullOrEmpty(.MediumThumbnailLocation) Then Return .MediumThumbnailLocation
                If Not String.IsNullOrEmpty(.Location) Then Return .Location
                Return Nothing
            End With
        End Get
    End Property

    ''' <summary>
    ''' Built from ImageSmallThumbnail. New Uri throws for a string that is not an absolute URI, and
    ''' this getter does not catch that.
    ''' </summary>
    ReadOnly Property ImageSmallThumbnailUri As Uri
        Get
            Dim l = Me.ImageSmallThumbnail
            If l Is Nothing Then Return Nothing
            Return New Uri(l)
        End Get
    End Property
    ''' <summary>
    ''' Also False for whitespace-only locations, which ImageSmallThumbnail itself would return.
    ''' </summary>
    ReadOnly Property HasImageSmallThumbnail As Boolean
        Get
            Return Not String.IsNullOrWhiteSpace(Me.ImageSmallThumbnail)
        End Get
    End Property

    ReadOnly Property ImageMediumThumbnailUri As Uri
        Get
            Dim l = Me.ImageMediumThumbnail
            If l Is Nothing Then Return Nothing
            Return New Uri(l)
        End Get
    End Property
    ReadOnly Property HasImageMediumThumbnail As Boolean
        Get
            Return Not String.IsNullOrWhiteSpace(Me.ImageMediumThumbnail)
        End Get
    End Property

    ''' <summary>
    ''' Matches "twit" anywhere in ItemReference, ignoring case. The Facebook and app checks below
    ''' do the same with "face" and "app", so one reference can set more than one flag.
    ''' </summary>
    ReadOnly Property IsTwitterPost As Boolean
        Get
            If Me.ItemType <> MyriadItemTypes.SocialMedia Then Return False
            If String.IsNullOrWhiteSpace(_LogItem.ItemReference) Then Return False
            Return _LogItem.ItemReference.IndexOf("twit", StringComparison.InvariantCultureIgnoreCase) >= 0
        End Get
    End Property
    ReadOnly Property IsFacebookPost As Boolean
        Get
            If Me.ItemType <> MyriadItemTypes.SocialMedia Then Return False
            If String.IsNullOrWhiteSpace(_LogItem.ItemReference) Then Return False
            Return _LogItem.ItemReference?.IndexOf("face", StringComparison.InvariantCultureIgnoreCase) >= 0
        End Get
    End Property
    ReadOnly Property IsAppNotification As Boolean
        Get
            If Me.ItemType <> MyriadItemTypes.SocialMedia Then Return False
            If String.IsNullOrWhiteSpace(_LogItem.ItemReference) Then Return False
            Return _LogItem.ItemReference?.IndexOf("app", StringComparison.InvariantCultureIgnoreCase) >= 0
        End Get
    End Property

    ''' <summary>
    ''' Shared item-type colour table, indexed by BackColor and TextColor.
    ''' </summary>
    Private _MyriadItemTypesDetails As ObservableDictionary(Of MyriadItemTypes, MyriadItemTypeDetailsClass)
    Property MyriadItemTypesDetails As ObservableDictionary(Of MyriadItemTypes, MyriadItemTypeDetailsClass)
        Get
            Return _MyriadItemTypesDetails
        End Get
        Set(value As ObservableDictionary(Of MyriadItemTypes, MyriadItemTypeDetailsClass))
            ' Detaches from the previous table before attaching to the new one, through the WPF
            ' weak-event manager, so the table does not keep this view model alive. Removal
            ' failures are ignored.
            If _MyriadItemTypesDetails IsNot Nothing Then
                Try
                    CollectionChangedEventManager.RemoveHandler(_MyriadItemTypesDetails, AddressOf _MyriadItemTypesDetails_CollectionChanged)
                Catch ex As Exception
                End Try
            End If
            _MyriadItemTypesDetails = value
            If _MyriadItemTypesDetails IsNot Nothing Then
                CollectionChangedEventManager.AddHandler(_MyriadItemTypesDetails, AddressOf _MyriadItemTypesDetails_CollectionChanged)
            End If
            NotifyPropertyChanged("MyriadItemTypesDetails")
            NotifyPropertyChanged("BackColor")
            NotifyPropertyChanged("BackColorHtml")
            NotifyPropertyChanged("TextColor")
            NotifyPropertyChanged("TextColorHtml")
        End Set
    End Property
    Private Sub _MyriadItemTypesDetails_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        ' Reset actions are skipped; other collection changes re-announce the four colour
        ' properties.
        If e.Action = NotifyCollectionChangedAction.Reset Then Return
        NotifyPropertyChanged("BackColor")
        NotifyPropertyChanged("BackColorHtml")
        NotifyPropertyChanged("TextColor")
        NotifyPropertyChanged("TextColorHtml")
    End Sub

    ''' <summary>
    ''' Defaults: item-type colours on, category and custom colours off.
    ''' </summary>
    Private _UseItemTypeColors As Boolean = True
    Property UseItemTypeColors As Boolean
        Get
            Return _UseItemTypeColors
        End Get
        Set(value As Boolean)
            If Not _UseItemTypeColors.Equals(value) Then
                _UseItemTypeColors = value
                NotifyPropertyChanged("UseItemTypeColors")
                NotifyPropertyChanged("BackColor")
                NotifyPropertyChanged("TextColor")
            End If
        End Set
    End Property
    Private _UseCategoryColors As Boolean = False
    Property UseCategoryColors As Boolean
        Get
            Return _UseCategoryColors
        End Get
        Set(value As Boolean)
            If Not _UseCategoryColors.Equals(value) Then
                _UseCategoryColors = value
                NotifyPropertyChanged("UseCategoryColors")
                NotifyPropertyChanged("BackColor")
                NotifyPropertyChanged("TextColor")
            End If
        End Set
    End Property
    Private _UseCustomColors As Boolean = False
    Property UseCustomColors As Boolean
        Get
            Return _UseCustomColors
        End Get
        Set(value As Boolean)
            If Not _UseCustomColors.Equals(value) Then
                _UseCustomColors = value
                NotifyPropertyChanged("UseCustomColors")
                NotifyPropertyChanged("BackColor")
                NotifyPropertyChanged("TextColor")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Shared by all instances and defaulting to the system control and grey-text colours. They are
    ''' used when an item is disabled, absent, or has a zero item type.
    ''' </summary>
    Private Shared _DefaultBackColor As Windows.Media.Color = System.Windows.SystemColors.ControlColor
    Private Shared _DefaultTextColor As Windows.Media.Color = System.Windows.SystemColors.GrayTextColor

    ''' <summary>
    ''' Set once by the static constructor.
    ''' </summary>
    Private Shared _DisableSpecialIcons As Boolean

    ''' <summary>
    ''' Changing this affects later reads on every instance, but no instance raises a notification
    ''' for it.
    ''' </summary>
    Shared Property DefaultBackColor As System.Windows.Media.Color
        Get
            Return _DefaultBackColor
        End Get
        Set(value As System.Windows.Media.Color)
            _DefaultBackColor = value
        End Set
    End Property

    Shared Property DefaultTextColor As System.Windows.Media.Color
        Get
            Return _DefaultTextColor
        End Get
        Set(value As System.Windows.Media.Color)
            _DefaultTextColor = value
        End Set
    End Property

    ''' <summary>
    ''' Priority when enabled with a nonzero ItemType: the media item's colour if custom colours are
    ''' on and the media item uses them, then the category attribute's BackColor when category
    ''' colours are on and it has a value, then the item-type table entry, then DimGray. Any
    ''' exception, such as a Nothing table, returns LightGray.
    ''' </summary>
    ReadOnly Property BackColor As Windows.Media.Color
        Get
            Try
                ' "AndAlso Me.ItemType" converts the enum to Boolean, so a zero type takes the
                ' default colour.
                If Me.IsEnabled AndAlso Me.ItemType Then
                    If _UseCustomColors Then
                        If _LogItem?.MediaItem IsNot Nothing AndAlso _LogItem.MediaItem.UseCustomColors Then Return _LogItem.MediaItem.EffectiveBackColor
                    End If
                    If _UseCategoryColors And _CategoryAttribute IsNot Nothing Then
                        If _CategoryAttribute.BackColor.HasValue Then Return _CategoryAttribute.BackColor
                    End If
                    If _UseItemTypeColors Then Return _MyriadItemTypesDetails(Me.ItemType).BackColor
                    Return Windows.Media.Colors.DimGray
                Else
                    Return DefaultBackColor
                End If
            Catch ex As Exception
                Return Windows.Media.Colors.LightGray
            End Try
        End Get
    End Property
    ReadOnly Property BackColorHtml As String
        Get
            ' Converts the WPF colour through GetWinformsColor so that ColorTranslator.ToHtml can
            ' produce an HTML colour string.
            Return System.Drawing.ColorTranslator.ToHtml(GetWinformsColor(Me.BackColor))
        End Get
    End Property

    ''' <summary>
    ''' Same order as BackColor except that category colours are not consulted. Falls back to White,
    ''' or to Black on any exception.
    ''' </summary>
    ReadOnly Property TextColor As Windows.Media.Color
        Get
            Try
                If Me.IsEnabled AndAlso Me.ItemType Then
                    If _UseCustomColors Then
                        If _LogItem?.MediaItem IsNot Nothing AndAlso _LogItem.MediaItem.UseCustomColors Then Return _LogItem.MediaItem.EffectiveTextColor
                    End If
                    If _UseItemTypeColors Then Return _MyriadItemTypesDetails(Me.ItemType).TextColor
                    Return Windows.Media.Colors.White
                Else
                    Return DefaultTextColor
                End If
            Catch ex As Exception
                Return Windows.Media.Colors.Black
            End Try
        End Get
    End Property
    ReadOnly Property TextColorHtml As String
        Get
            Return System.Drawing.ColorTranslator.ToHtml(GetWinformsColor(Me.TextColor))
        End Get
    End Property

    ''' <summary>
    ''' Reads the line number of the first hardware end trigger; 0 when there is none or no item.
    ''' </summary>
    Property FirstEndTriggerHWLineNumber As Integer
        Get
            If _LogItem Is Nothing Then Return 0
            Dim t = _LogItem.EndTriggers.FirstOrDefault(Function(p) p.TriggerType = LogItem.EndTrigger.TriggerTypeEnum.Hardware)
            If t Is Nothing Then Return 0
            Return t.HWLineNumber
        End Get
        Set(value As Integer)
            If _LogItem Is Nothing Then Exit Property
            With _LogItem
                ' Zero removes every hardware trigger; ToList copies the matches first, so the
                ' collection is not changed while it is enumerated. A nonzero value updates the
                ' first hardware trigger, or adds a new one with state Short.
                If value = 0 Then
                    For Each i In .EndTriggers.Where(Function(p) p.TriggerType = LogItem.EndTrigger.TriggerTypeEnum.Hardware).ToList
                        .EndTriggers.Remove(i)
                    Next
                Else
                    Dim t = .EndTriggers.FirstOrDefault(Function(p) p.TriggerType = LogItem.EndTrigger.TriggerTypeEnum.Hardware)
                    If t IsNot Nothing Then
                        t.HWLineNumber = value
                    Else
                        .EndTriggers.Add(New LogItem.EndTrigger(HardwareLineStateEnum.Short, value))
                    End If
                End If
            End With
            NotifyPropertyChanged("FirstEndTriggerHWLineNumber")
        End Set
    End Property

    ''' <summary>
    ''' False only when the local sequence base date is month 12, day 25, when festive icons replace
    ''' the normal ones; the registry switch forces normal icons.
    ''' </summary>
    ReadOnly Property ShowNormalIcons As Boolean
        Get
            If _DisableSpecialIcons Then Return True
            If _LogItem Is Nothing Then Return True
            With _LogItem.SequenceBaseDateTimeUtc.ToLocalTime.Date
                If .Month = 12 AndAlso .Day = 25 Then Return False
                Return True
            End With
        End Get
    End Property
    ''' <summary>
    ''' Mirror of ShowNormalIcons, so exactly one of the two is True for any instance.
    ''' </summary>
    ReadOnly Property ShowFestiveIcons As Boolean
        Get
            If _DisableSpecialIcons Then Return False
            If _LogItem Is Nothing Then Return False
            With _LogItem.SequenceBaseDateTimeUtc.ToLocalTime
                If .Month = 12 Then
                    With .Date
                        If .Day = 25 Then Return True
                    End With
                End If
                Return False
            End With
        End Get
    End Property

    Sub New()
    End Sub
    ''' <summary>
    ''' Sets only the colour table; LogItem is assigned later.
    ''' </summary>
    Sub New(colorsDictionary As ObservableDictionary(Of MyriadItemTypes, MyriadItemTypeDetailsClass))
        Me.MyriadItemTypesDetails = colorsDictionary
    End Sub
    Sub New(item As LogItem, colorsDictionary As ObservableDictionary(Of MyriadItemTypes, MyriadItemTypeDetailsClass))
        Me.LogItem = item
        Me.MyriadItemTypesDetails = colorsDictionary
    End Sub
    ''' <summary>
    ''' The mode is set before the item, so the LogItem setter's notifications already see
    ''' clock-editor captions.
    ''' </summary>
    Sub New(clockEditorMode As Boolean, item As LogItem, colorsDictionary As ObservableDictionary(Of MyriadItemTypes, MyriadItemTypeDetailsClass))
        Me.ClockEditorMode = clockEditorMode
        Me.LogItem = item
        Me.MyriadItemTypesDetails = colorsDictionary
    End Sub

    Shared Sub New()
        ' Reads the DWORD "DisableSpecialIcons" from HKEY_LOCAL_MACHINE under the shared key base,
        ' defaulting to 0. Any nonzero value turns festive icons off for all instances.
        _DisableSpecialIcons = BRRegistry.ReadDWord(BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE, SharedSettings.SharedHkcuRegistryKeyBase, "DisableSpecialIcons", 0) <> 0
    End Sub
End Class
