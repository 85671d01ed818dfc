' Holds the title, subtitle, timing, status, notes and loop members of MediaItem, and keeps
' derived values such as ItemSubTitle, Summary and HasLength in step by raising change
' notifications whenever a field they read is set. Timing data centres on MediaLength: setting
' TotalLength or MediaLength runs CheckTimings, which bounds MediaLength within TotalLength, then
' Extro within MediaLength, then Intro between MediaLength.Start and Extro.Start, then the loops.
' Each public property has a private serializer twin that writes its field directly, without
' notifications or clamping, and returns Nothing for empty values so that they are left out of the
' output. Change events from the four timing objects and from the notes collection are re-raised
' as item-level events.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports GaldeLio.SmoothStream5
Imports GaldeLio.Multimedia5
Imports System.Runtime.Serialization
Imports System.Collections.Specialized
Imports GaldeLio.Common5
Imports Newtonsoft.Json

Partial Public Class MediaItem
    Implements INotifyPropertyChanged 'MediaItem is Dedicated POCO - Replacing Broadcast Item alone.

    'ById

    Public Sub AddArtist(newArtist As ArtistInfo)
        ' A Nothing artist is ignored, and an artist that already matches an entry by Equals is
        ' not added again, so calling this twice with the same artist leaves one entry.
        If newArtist IsNot Nothing Then
            'Make sure the artist is not already contained in the list
            If Not (From a As ArtistInfo In Me.Artists Where a.Equals(newArtist)).Select(Function(a) a).Any Then
                'Add the new artist to the list
                Me.Artists.Add(newArtist)
                'Notify of changes
                NotifyPropertyChanged("ItemSubTitle")
                ' Both ItemSubTitle and Summary are computed from the artist list, so bound views
                ' must be told to re-read them.
                NotifyPropertyChanged("Summary")
            End If
        End If
    End Sub

    Public Overridable ReadOnly Property ItemSubTitle As String
        Get
            ' In VB a Nothing string compares as empty, so a Nothing or empty override falls
            ' through to the artist names.
            If _ForceItemSubTitle > "" Then
                Return _ForceItemSubTitle
            Else
                Dim t As MediaItemTypes = _ItemType
                If _Artists IsNot Nothing Then
                    ' Artists with empty names are skipped, so the names "A", "" and "B" give "A,
                    ' B".
                    Return String.Join(", ", (From a As ArtistInfo In _Artists Where a.ArtistName > "" Select a.ArtistName).ToArray)
                Else
                    Return ""
                End If
            End If
        End Get
    End Property

    'ByMethod
    <DataMember(EmitDefaultValue:=False)>
    Public Property ForceItemSubTitle As String
        Get
            Return _ForceItemSubTitle
        End Get
        Set(ByVal value As String)
            ' When the current value is Nothing, the value is always assigned and notifications
            ' are raised, even if the new value is also Nothing.
            If _ForceItemSubTitle Is Nothing OrElse Not _ForceItemSubTitle.Equals(value) Then
                _ForceItemSubTitle = value
                NotifyPropertyChanged("ForceItemSubTitle")
                ' ItemSubTitle and Summary both read the override, so they are announced along
                ' with the override.
                NotifyPropertyChanged("ItemSubTitle")
                NotifyPropertyChanged("Summary")
            End If
        End Set
    End Property

    Public Property ItemDescription As String
        Get
            Return _ItemDescription
        End Get
        Set(ByVal value As String)
            If _ItemDescription Is Nothing OrElse Not _ItemDescription.Equals(value) Then
                _ItemDescription = value
                NotifyPropertyChanged("ItemDescription")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Json.NET calls a public ShouldSerialize method by naming convention, so blank or
    ''' whitespace-only descriptions are left out of JSON.
    ''' </summary>
    Public Function ShouldSerializeItemDescription() As Boolean
        Return Not String.IsNullOrWhiteSpace(_ItemDescription)
    End Function

    ''' <summary>
    ''' With EmitDefaultValue False, returning Nothing here keeps a blank description out of
    ''' DataContract output. The setter writes the field directly, so loading raises no
    ''' PropertyChanged.
    ''' </summary>
    <DataMember(Name:="ItemDescription", EmitDefaultValue:=False)> _
    Private Property ItemDescriptionSerializer As String
        Get
            If Not ShouldSerializeItemDescription() Then
                Return Nothing
            Else
                Return _ItemDescription
            End If
        End Get
        Set(ByVal value As String)
            _ItemDescription = value
        End Set
    End Property

    Public Property DisplayAs As String
        Get
            Return _DisplayAs
        End Get
        Set(ByVal value As String)
            ' Summary is announced because ToString shows DisplayAs in place of ItemTitle when it
            ' is set.
            If _DisplayAs Is Nothing OrElse Not _DisplayAs.Equals(value) Then
                _DisplayAs = value
                NotifyPropertyChanged("DisplayAs")
                NotifyPropertyChanged("Summary")
            End If
        End Set
    End Property

    Public Function ShouldSerializeDisplayAs() As Boolean
        Return Not String.IsNullOrWhiteSpace(_DisplayAs)
    End Function

    ''' <summary>
    ''' A blank DisplayAs is serialized as absent, which matches the setter's fallback to ItemTitle
    ''' in ToString.
    ''' </summary>
    <DataMember(Name:="DisplayAs", EmitDefaultValue:=False)> _
    Private Property DisplayAsSerializer As String
        Get
            If Not ShouldSerializeDisplayAs() Then
                Return Nothing
            Else
                Return _DisplayAs
            End If
        End Get
        Set(ByVal value As String)
            _DisplayAs = value
        End Set
    End Property

    Public Property DisplayBy As String
        Get
            Return _DisplayBy
        End Get
        Set(ByVal value As String)
            ' DisplayBy replaces the computed subtitle in ToString, so a change here alters
            ' Summary.
            If _DisplayBy Is Nothing OrElse Not _DisplayBy.Equals(value) Then
                _DisplayBy = value
                NotifyPropertyChanged("DisplayBy")
                NotifyPropertyChanged("ItemSubTitle")
                NotifyPropertyChanged("Summary")
            End If
        End Set
    End Property

    Public Function ShouldSerializeDisplayBy() As Boolean
        Return Not String.IsNullOrWhiteSpace(_DisplayBy)
    End Function

    ''' <summary>
    ''' A blank DisplayBy is omitted from output, and the setter stores the raw value without
    ''' notifications.
    ''' </summary>
    <DataMember(Name:="DisplayBy", EmitDefaultValue:=False)>
    Private Property DisplayBySerializer As String
        Get
            If Not ShouldSerializeDisplayBy() Then
                Return Nothing
            Else
                Return _DisplayBy
            End If
        End Get
        Set(ByVal value As String)
            _DisplayBy = value
        End Set
    End Property

    Public ReadOnly Property Summary As String
        Get
            ' Summary is ToString, so every setter whose field ToString reads raises "Summary".
            Return Me.ToString
        End Get
    End Property

    ''' <summary>
    ''' Builds "id : "title" - "subtitle"". For example, MediaId 42, title "Song" and the single
    ''' artist "A" give 42 : "Song" - "A", and with no subtitle the result is 42 : "Song".
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim title As String = ItemTitle
        If _DisplayAs > "" Then
            title = _DisplayAs
        End If
        Dim sub_title As String = ItemSubTitle
        If _DisplayBy > "" Then
            sub_title = _DisplayBy
        End If

        If sub_title > "" Then
            Return String.Format("{0} : ""{1}"" - ""{2}""", _MediaId.ToString, title, sub_title).Trim
        Else
            Return String.Format("{0} : ""{1}""", _MediaId.ToString, title).Trim
        End If
    End Function

    'ByMethod
    Public Function SimpleTitle(useDisplayAs As Boolean) As String
        Dim title As String = ItemTitle
        ' And is not short-circuiting, so both sides are evaluated. That is harmless here because
        ' both are plain field reads.
        If useDisplayAs And _DisplayAs > "" Then
            title = _DisplayAs
        End If
        Dim sub_title As String = ItemSubTitle
        If useDisplayAs And _DisplayBy > "" Then
            sub_title = _DisplayBy
        End If

        If sub_title > "" Then
            Return String.Format("{0} - {1}", title, sub_title).Trim
        Else
            Return String.Format("{0}", title).Trim
        End If
    End Function

    Public Property TotalLength As TimeSpan
        Get
            Return _TotalLength
        End Get
        Set(ByVal value As TimeSpan)
            ' A change with no MediaLength yet creates one starting at zero through the
            ' MediaLength property, which also runs CheckTimings. Otherwise, only the ends that
            ' now lie past the new total are pulled back. For example, MediaLength 0:10–3:30 with
            ' a new total of 3:00 changes only End.
            If value <> _TotalLength Then
                _TotalLength = value
                If _MediaLength Is Nothing Then
                    Me.MediaLength = New MediaTiming(TimeSpan.Zero, ModGeneral.Max(_TotalLength, TimeSpan.Zero))
                Else
                    If _MediaLength.Start > _TotalLength Then
                        _MediaLength.Start = ModGeneral.Max(_TotalLength, TimeSpan.Zero)
                    End If
                    If _MediaLength.End > _TotalLength Then
                        _MediaLength.End = ModGeneral.Max(_TotalLength, TimeSpan.Zero)
                    End If
                End If
                NotifyPropertyChanged("TotalLength")
                ' HasLength is computed from TotalLength, so it changes with it.
                NotifyPropertyChanged("HasLength")
            End If
        End Set
    End Property

    ''' <summary>
    ''' TotalLength is always written, even when it is zero, for both Json.NET and DataContract.
    ''' Order 10 places it ahead of MediaLength, Extro, Intro and Hook, which come at Order 11 to
    ''' 14.
    ''' </summary>
    <JsonProperty(DefaultValueHandling:=DefaultValueHandling.Include, NullValueHandling:=NullValueHandling.Include)>
    <DataMember(Name:="TotalLength", EmitDefaultValue:=True, Order:=10)>
    Private Property TotalLengthSerializer As TimeSpan
        Get
            Return _TotalLength
        End Get
        Set(ByVal value As TimeSpan)
            _TotalLength = value
        End Set
    End Property

    'NotIncludingExternalContent
    Public ReadOnly Property HasLength As Boolean
        Get
            ' Only a positive length counts, so zero and negative TimeSpans both give False.
            Return _TotalLength.TotalMilliseconds > 0
        End Get
    End Property

    'NotIncludingExternalContent
    Public ReadOnly Property HasPlayableContent() As Boolean
        Get
            ' Decides playability by content type. Files need a positive TotalLength, lists need
            ' at least one related item, commands need non-blank text, and streams are playable
            ' unless ContentExists is explicitly No, or when LocalContentExists is Yes. Any other
            ' type is never playable.
            Select Case _ContentType
                Case ContentTypesEnum.AudioFile, ContentTypesEnum.VideoFile
                    If TotalLength = TimeSpan.Zero Then
                        Return False
                    Else
                        Return TotalLength > TimeSpan.Zero
                    End If
                Case ContentTypesEnum.MediaListAll, ContentTypesEnum.MediaListRotate, ContentTypesEnum.MediaListRandom
                    Return RelatedMediaItems.Count > 0
                Case ContentTypesEnum.Command
                    Return Not String.IsNullOrWhiteSpace(CommandText)
                Case ContentTypesEnum.AudioStream, ContentTypesEnum.VideoStream
                    Return ContentExists <> ContentExistsEnum.No OrElse LocalContentExists = ContentExistsEnum.Yes
                Case Else
                    Return False
            End Select
        End Get
    End Property

    'NotIncludingExternalContent
    Public ReadOnly Property ShouldHaveMediaLength() As Boolean
        Get
            ' Lists and streams always report True, and commands always report False. Files report
            ' True only with a positive TotalLength, so a file whose length is not yet known gives
            ' False.
            Select Case _ContentType
                Case ContentTypesEnum.AudioFile, ContentTypesEnum.VideoFile
                    If TotalLength = TimeSpan.Zero Then
                        Return False
                    Else
                        Return TotalLength > TimeSpan.Zero
                    End If
                Case ContentTypesEnum.MediaListAll, ContentTypesEnum.MediaListRotate, ContentTypesEnum.MediaListRandom
                    Return True
                Case ContentTypesEnum.Command
                    Return False
                Case ContentTypesEnum.AudioStream, ContentTypesEnum.VideoStream
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property

    Public Event MediaTimingPropertyChangedEvent As MediaTimingPropertyChangedEventEventHandler
    ''' <summary>
    ''' The Handles clause ties one handler to all four timing fields. Assigning a new object to any
    ''' of them moves the subscription to that object. Listeners can tell which timing changed by
    ''' comparing sender with MediaLength, Intro, Extro or Hook.
    ''' </summary>
    Private Sub MediaTiming_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles _MediaLength.PropertyChanged, _Extro.PropertyChanged, _Intro.PropertyChanged, _Hook.PropertyChanged
        RaiseEvent MediaTimingPropertyChangedEvent(sender, e)
    End Sub

    Public Property MediaLength As MediaTiming
        Get
            Return _MediaLength
        End Get
        Set(ByVal value As MediaTiming)
            ' Not (x IsNot Nothing) means x Is Nothing, so a missing MediaLength is always
            ' replaced. Otherwise the new value must differ by Equals.
            If Not _MediaLength IsNot Nothing OrElse Not _MediaLength.Equals(value) Then
                _MediaLength = value
                If _MediaLength IsNot Nothing Then
                    ' CheckTimings reshapes the new timing and may create Extro, Intro and Hook.
                    ' All of this happens before "MediaLength" is announced.
                    CheckTimings()
                End If
                NotifyPropertyChanged("MediaLength")
            End If
        End Set
    End Property

    ''' <summary>
    ''' A MediaLength without settings is omitted. The setter assigns only the field, so loaded
    ''' timings are not passed through CheckTimings here.
    ''' </summary>
    <DataMember(Name:="MediaLength", EmitDefaultValue:=False, Order:=11)> _
    Private Property MediaLengthSerializer As MediaTiming
        Get
            If _MediaLength Is Nothing Then
                Return Nothing
            ElseIf Not _MediaLength.HasSettings Then
                Return Nothing
            Else
                Return _MediaLength
            End If
        End Get
        Set(ByVal value As MediaTiming)
            _MediaLength = value
        End Set
    End Property

    ''' <summary>
    ''' The order matters. MediaLength is bounded first, and Extro is then fitted inside it. Intro
    ''' is bounded by Extro.Start, so Intro must come after Extro. Nothing is done when MediaLength
    ''' is Nothing.
    ''' </summary>
    Public Sub CheckTimings()
        If _MediaLength IsNot Nothing Then
            ' With a zero TotalLength, the MediaLength bounds are left as they are, because there
            ' is no length to clamp against.
            If _TotalLength > TimeSpan.Zero Then
                _MediaLength.Start = ModGeneral.ToRange(_MediaLength.Start, TimeSpan.Zero, _TotalLength)
                _MediaLength.End = ModGeneral.ToRange(_MediaLength.End, _MediaLength.Start, _TotalLength)
            End If
            If _Extro Is Nothing Then
                ' A missing Extro is created as a zero-length point at MediaLength.End. It is
                ' assigned through the Extro property, whose setter reads the MediaLength already
                ' checked above.
                Extro = New MediaTiming(_MediaLength.End, _MediaLength.End)
            End If
            With _Extro
                .Start = ModGeneral.ToRange(.Start, _MediaLength.Start, _MediaLength.End)
                If .Start < _MediaLength.Start Then .Start = _MediaLength.Start
                ' Extro always runs to the end of the playable range. Only its start can move.
                .End = _MediaLength.End
            End With
            If _Intro Is Nothing Then
                Intro = New MediaTiming
            End If
            With _Intro
                ' Intro must start no earlier than MediaLength.Start and no later than
                ' Extro.Start. Its End may not fall before its own Start, and Middle is bounded
                ' from zero up to End.
                .Start = ModGeneral.ToRange(.Start, _MediaLength.Start, _Extro.Start)
                .End = ModGeneral.ToRange(.End, .Start, _Extro.Start)
                .Middle = ModGeneral.ToRange(.Middle, TimeSpan.Zero, .End)
            End With
            If _Hook Is Nothing Then
                Hook = New MediaTiming
            End If
            With _Hook
                ' Hook is checked against TotalLength, not MediaLength. For example, with a total
                ' of 3:00, a hook at 3:10–3:20 ends up at 3:00–3:00.
                If .Start > _TotalLength Then
                    .Start = _TotalLength
                    .End = ModGeneral.ToRange(.End, TimeSpan.Zero, _TotalLength)
                End If
                If .End > _TotalLength Then
                    .End = _TotalLength
                End If
            End With
            ' Reading Loops creates an empty collection when there is none. Each loop is fitted
            ' inside MediaLength, with its End no earlier than its Start.
            For Each currentTiming In Loops
                currentTiming.Start = ModGeneral.ToRange(currentTiming.Start, _MediaLength.Start, _MediaLength.End)
                currentTiming.End = ModGeneral.ToRange(currentTiming.End, currentTiming.Start, _MediaLength.End)
            Next
        End If
    End Sub

    Public Property Extro As MediaTiming
        Get
            Return _Extro
        End Get
        Set(ByVal value As MediaTiming)
            ' value must not be Nothing because Equals is called on it. MediaLength must already
            ' be set because its End is read. The passed instance itself is modified.
            If Not value.Equals(_Extro) Then
                ' With MediaLength ending at 3:00, an extro of 3:10–3:20 collapses to 3:00–3:00,
                ' an End of zero becomes 3:00, and a zero Length also has its End set to 3:00.
                If value.Start > _MediaLength.End Then
                    value.Start = _MediaLength.End
                    value.End = _MediaLength.End
                End If
                If value.End = TimeSpan.Zero Then
                    value.End = _MediaLength.End
                End If
                If value.Length = TimeSpan.Zero Then
                    value.End = _MediaLength.End
                End If
                _Extro = value
                NotifyPropertyChanged("Extro")
            End If
        End Set
    End Property

    <DataMember(Name:="Extro", EmitDefaultValue:=False, Order:=12)> _
    Private Property ExtroSerializer As MediaTiming
        Get
            If _Extro Is Nothing Then
                Return Nothing
            ElseIf Not _Extro.HasSettings Then
                Return Nothing
            ElseIf _Extro.Start >= _MediaLength.End Then
                Return Nothing
            Else
                Return _Extro
            End If
        End Get
        Set(ByVal value As MediaTiming)
            _Extro = value
        End Set
    End Property

    ''' <summary>
    ''' ExtroOffset is a plain value and is not used by CheckTimings or the Extro setter.
    ''' </summary>
    <DataMember(EmitDefaultValue:=False, Order:=13)>
    Public Property ExtroOffset As TimeSpan
        Get
            Return _ExtroOffset
        End Get
        Set(ByVal value As TimeSpan)
            If Not _ExtroOffset.Equals(value) Then
                _ExtroOffset = value
                NotifyPropertyChanged("ExtroOffset")
            End If
        End Set
    End Property

    Public Property Intro As MediaTiming
        Get
            Return _Intro
        End Get
        Set(ByVal value As MediaTiming)
            ' No bounds are applied here. Intro is fitted between MediaLength.Start and
            ' Extro.Start only when CheckTimings runs. value must not be Nothing.
            If Not value.Equals(_Intro) Then
                _Intro = value
                NotifyPropertyChanged("Intro")
            End If
        End Set
    End Property

    <DataMember(Name:="Intro", EmitDefaultValue:=False, Order:=13)> _
    Private Property IntroSerializer As MediaTiming
        Get
            If _Intro Is Nothing Then
                Return Nothing
            ElseIf Not _Intro.HasSettings Then
                Return Nothing
            Else
                Return _Intro
            End If
        End Get
        Set(ByVal value As MediaTiming)
            _Intro = value
        End Set
    End Property

    ''' <summary>
    ''' This is True only when the intro begins after the playable start. For example, a media start
    ''' of 0:05 with an intro start of 0:12 gives True, while equal starts give False.
    ''' </summary>
    Public Function HasIntroStart() As Boolean
        If _Intro Is Nothing OrElse _MediaLength Is Nothing Then
            Return False
        Else
            Return _Intro.Start > _MediaLength.Start
        End If
    End Function

    Public Property Hook As MediaTiming
        Get
            Return _Hook
        End Get
        Set(ByVal value As MediaTiming)
            ' Only a start past MediaLength.End is corrected, by collapsing the hook to that
            ' point. CheckTimings bounds Hook against TotalLength instead.
            If Not value.Equals(_Hook) Then
                If value.Start > _MediaLength.End Then
                    value.Start = _MediaLength.End
                    value.End = _MediaLength.End
                End If
                _Hook = value
                NotifyPropertyChanged("Hook")
            End If
        End Set
    End Property

    <DataMember(Name:="Hook", EmitDefaultValue:=False, Order:=14)> _
    Private Property HookSerializer As MediaTiming
        Get
            If _Hook Is Nothing Then
                Return Nothing
            ElseIf Not _Hook.HasSettings Then
                Return Nothing
            Else
                Return _Hook
            End If
        End Get
        Set(ByVal value As MediaTiming)
            _Hook = value
        End Set
    End Property

    ''' <summary>
    ''' ReferenceLength and TimeStretchOption are stored and announced only. No timing calculation
    ''' in this class reads them.
    ''' </summary>
    <DataMember(EmitDefaultValue:=False, Order:=15)>
    Public Property ReferenceLength As TimeSpan
        Get
            Return _ReferenceLength
        End Get
        Set(ByVal value As TimeSpan)
            If Not _ReferenceLength.Equals(value) Then
                _ReferenceLength = value
                NotifyPropertyChanged("ReferenceLength")
            End If
        End Set
    End Property

    <DataMember(EmitDefaultValue:=False, Order:=15)>
    Public Property TimeStretchOption As Integer
        Get
            Return _TimeStretchOption
        End Get
        Set(ByVal value As Integer)
            If Not _TimeStretchOption.Equals(value) Then
                _TimeStretchOption = value
                NotifyPropertyChanged("TimeStretchOption")
            End If
        End Set
    End Property

    'AdditionalState
    <DataMember(EmitDefaultValue:=False, Name:="Status")> _
    Public Property ItemStatus As ItemStatusFlags
        Get
            Return _ItemStatus
        End Get
        Set(ByVal value As ItemStatusFlags)
            If Not _ItemStatus.Equals(value) Then
                _ItemStatus = value
                NotifyPropertyChanged("ItemStatus")
            End If
        End Set
    End Property

    'AdditionalState
    <DataMember(EmitDefaultValue:=False)> _
    Public Property ItemStatusReference As String
        Get
            Return _ItemStatusReference
        End Get
        Set(ByVal value As String)
            If _ItemStatusReference Is Nothing OrElse Not _ItemStatusReference.Equals(value) Then
                _ItemStatusReference = value
                NotifyPropertyChanged("ItemStatusReference")
            End If
        End Set
    End Property

    'AdditionalState
    <DataMember(EmitDefaultValue:=False)> _
    Public Property HasNotes As Boolean
        Get
            Return _HasNotes
        End Get
        Set(ByVal value As Boolean)
            If value <> _HasNotes Then
                _HasNotes = value
                NotifyPropertyChanged("HasNotes")
            End If
        End Set
    End Property

    'AdditionalState
    Public Property Notes As ObservableCollection(Of MediaNote)
        Get
            ' Reads never return Nothing. A missing collection, including one set to Nothing, is
            ' created empty on demand.
            If _Notes Is Nothing Then _Notes = New ObservableCollection(Of MediaNote)
            Return _Notes
        End Get
        Set(ByVal value As ObservableCollection(Of MediaNote))
            If _Notes Is Nothing OrElse Not _Notes.Equals(value) Then
                ' Because _Notes is the field that the CollectionChanged handler watches,
                ' assigning a new collection moves the subscription to it.
                _Notes = value
                NotifyPropertyChanged("Notes")
                NotifyPropertyChanged("FirstAvailableNote")
            End If
        End Set
    End Property

    'FirstAvailable
    Public ReadOnly Property FirstAvailableNote As MediaNote
        Get
            ' This is recomputed on every read from each note's IsValidNow and gives Nothing when
            ' no note qualifies. That is why collection changes re-announce it.
            Return (From n As MediaNote In Notes Where n.IsValidNow).FirstOrDefault
        End Get
    End Property

    <DataMember(Name:="Notes", EmitDefaultValue:=False)> _
    Private Property NotesSerializer As ObservableCollection(Of MediaNote)
        Get
            ' The field is read directly so that serializing does not create an empty list, and an
            ' empty list is omitted just like a missing one.
            If _Notes Is Nothing OrElse _Notes.Count = 0 Then
                Return Nothing
            Else
                Return _Notes
            End If
        End Get
        Set(ByVal value As ObservableCollection(Of MediaNote))
            _Notes = value
        End Set
    End Property

    Public Function ShouldSerializeNotes() As Boolean
        Return _Notes IsNot Nothing AndAlso _Notes.Count > 0
    End Function

    Public Event NotesPropertyChanged As NotesPropertyChangedEventHandler
    ''' <summary>
    ''' Besides forwarding the raw collection change, this re-announces FirstAvailableNote, because
    ''' adding or removing notes can change which note is first valid.
    ''' </summary>
    Private Sub _Notes_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs) Handles _Notes.CollectionChanged
        RaiseEvent NotesPropertyChanged(sender, e)
        NotifyPropertyChanged("FirstAvailableNote")
    End Sub

    'AdditionalState
    <DataMember(EmitDefaultValue:=False)> _
    Public Property AudioFormat As AudioFormat
        Get
            Return _AudioFormat
        End Get
        Set(ByVal value As AudioFormat)
            ' When no format is set yet, any value is assigned and announced, including Nothing.
            If _AudioFormat Is Nothing OrElse Not _AudioFormat.Equals(value) Then
                _AudioFormat = value
                NotifyPropertyChanged("AudioFormat")
            End If
        End Set
    End Property

    Public Property Loops As ObservableCollection(Of MediaLoopTiming)
        Get
            ' Like Notes, this is created lazily, so CheckTimings and other callers can enumerate
            ' it without a null check.
            If _Loops Is Nothing Then _Loops = New ObservableCollection(Of MediaLoopTiming)
            Return _Loops
        End Get
        Set(ByVal value As ObservableCollection(Of MediaLoopTiming))
            If _Loops Is Nothing OrElse Not _Loops.Equals(value) Then
                _Loops = value
                NotifyPropertyChanged("Loops")
                NotifyPropertyChanged("HasLoops")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Empty loop lists are omitted. The field is read directly so no collection is created while
    ''' writing output.
    ''' </summary>
    <DataMember(Name:="Loops", EmitDefaultValue:=False, Order:=16)> _
    Private Property LoopsSerializer As ObservableCollection(Of MediaLoopTiming)
        Get
            If _Loops Is Nothing OrElse _Loops.Count = 0 Then
                Return Nothing
            Else
                Return _Loops
            End If
        End Get
        Set(ByVal value As ObservableCollection(Of MediaLoopTiming))
            _Loops = value
        End Set
    End Property

    Public Function ShouldSerializeLoops() As Boolean
        Return _Loops IsNot Nothing AndAlso _Loops.Count > 0
    End Function

    Public ReadOnly Property HasLoops As Boolean
        Get
            ' This reads the field rather than Loops, so checking for loops never creates a
            ' collection.
            If _Loops Is Nothing Then
                Return False
            Else
                Return _Loops.Count > 0
            End If
        End Get
    End Property

    Public Event LoopsPropertyChanged As LoopsPropertyChangedEventHandler

End Class
