Imports System.ComponentModel
Imports GaldeLio.MyriadMediaEngineCore5

Partial Public Class MyriadMedia

    Partial Public Class ImportFileSettings
        Implements INotifyPropertyChanged

        ''' <summary>
        ''' Raised only from NotifyPropertyChanged, by the setters below; handlers run synchronously
        ''' inside the setter call, on whatever thread made the assignment.
        ''' </summary>
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        ''' <summary>
        ''' propName must match the property name exactly, or WPF bindings on that property will not
        ''' refresh.
        ''' </summary>
        Protected Friend Sub NotifyPropertyChanged(propName As String)
            ' RaiseEvent does nothing when no handler is attached, so setters can run before any
            ' binding exists. Each call sends Me as sender and a new args object carrying only the
            ' name.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

        ''' <summary>
        ''' These six fields hold their type defaults until assigned, in order False, Nothing, 0,
        ''' Nothing, Nothing and False.
        ''' </summary>
        Private _IgnoreSourceItemAdvertLines As Boolean
        Private _ForceTimeStretchOption As Integer?
        ''' <summary>
        ''' A plain Integer, so unlike the nullable fields around it, it cannot be Nothing and
        ''' starts at 0.
        ''' </summary>
        Private _ForceFirstReleaseYear As Integer
        Private _ForceExternalReference As String
        ''' <summary>
        ''' Keyed by Integer and Nothing until a dictionary is assigned, so adding scheduling
        ''' entries first needs a new Dictionary stored here.
        ''' </summary>
        Private _ForceItemScheduling As Dictionary(Of Integer, MediaItemScheduling)
        Private _ForceGenerateRemotePreviews As Boolean

        Private _ForceDisplayAs As String
        Public Property ForceDisplayAs() As String
            Get
                Return _ForceDisplayAs
            End Get
            Set(ByVal Value As String)
                ' While the current value is Nothing every assignment raises PropertyChanged,
                ' including assigning Nothing again. Otherwise it raises only when String.Equals
                ' reports a difference, which is case-sensitive.
                If _ForceDisplayAs Is Nothing OrElse Not _ForceDisplayAs.Equals(Value) Then
                    ' The field is written before the event is raised, so a handler that reads
                    ' ForceDisplayAs sees the new value, not the old one.
                    _ForceDisplayAs = Value
                    NotifyPropertyChanged("ForceDisplayAs")
                End If
            End Set
        End Property

        Private _ForceDisplayBy As String
        Public Property ForceDisplayBy() As String
            Get
                Return _ForceDisplayBy
            End Get
            Set(ByVal Value As String)
                ' Same rule as ForceDisplayAs: with "Rock" held, assigning "rock" raises
                ' PropertyChanged and assigning "Rock" does not.
                If _ForceDisplayBy Is Nothing OrElse Not _ForceDisplayBy.Equals(Value) Then
                    _ForceDisplayBy = Value
                    NotifyPropertyChanged("ForceDisplayBy")
                End If
            End Set
        End Property

        Private _ForceItemTitle As String
        Public Property ForceItemTitle() As String
            Get
                Return _ForceItemTitle
            End Get
            Set(ByVal Value As String)
                ' Assigning Nothing over "Title" raises, because "Title".Equals(Nothing) is False.
                ' Assigning Nothing again then raises once more, since the field is now Nothing.
                If _ForceItemTitle Is Nothing OrElse Not _ForceItemTitle.Equals(Value) Then
                    _ForceItemTitle = Value
                    NotifyPropertyChanged("ForceItemTitle")
                End If
            End Set
        End Property

        Private _ForceFirstArtistName As String
        Public Property ForceFirstArtistName() As String
            Get
                Return _ForceFirstArtistName
            End Get
            Set(ByVal Value As String)
                If _ForceFirstArtistName Is Nothing OrElse Not _ForceFirstArtistName.Equals(Value) Then
                    _ForceFirstArtistName = Value
                    NotifyPropertyChanged("ForceFirstArtistName")
                End If
            End Set
        End Property

        Private _ForceItemDescription As String
        Public Property ForceItemDescription() As String
            Get
                Return _ForceItemDescription
            End Get
            Set(ByVal Value As String)
                If _ForceItemDescription Is Nothing OrElse Not _ForceItemDescription.Equals(Value) Then
                    _ForceItemDescription = Value
                    NotifyPropertyChanged("ForceItemDescription")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Nullable, so Nothing is distinct from False; a held False still counts as a value for
        ''' change detection.
        ''' </summary>
        Private _ForceIsSweeper As Boolean?
        Public Property ForceIsSweeper() As Boolean?
            Get
                Return _ForceIsSweeper
            End Get
            Set(ByVal Value As Boolean?)
                ' While no value is held every assignment raises PropertyChanged, including
                ' assigning Nothing again. Once a value is held, assigning Nothing counts as a
                ' change.
                If Not _ForceIsSweeper.HasValue OrElse Not _ForceIsSweeper.Equals(Value) Then
                    _ForceIsSweeper = Value
                    NotifyPropertyChanged("ForceIsSweeper")
                End If
            End Set
        End Property

        Private _ForceEnding As MediaItem.MediaEndingEnum?
        Public Property ForceEnding() As MediaItem.MediaEndingEnum?
            Get
                Return _ForceEnding
            End Get
            Set(ByVal Value As MediaItem.MediaEndingEnum?)
                ' Same nullable rule as ForceIsSweeper: holding a member and assigning that same
                ' member raises nothing, while assigning a different member or Nothing raises
                ' once.
                If Not _ForceEnding.HasValue OrElse Not _ForceEnding.Equals(Value) Then
                    _ForceEnding = Value
                    NotifyPropertyChanged("ForceEnding")
                End If
            End Set
        End Property

        Private _ForceAlbumTitle As String
        Public Property ForceAlbumTitle() As String
            Get
                Return _ForceAlbumTitle
            End Get
            Set(ByVal Value As String)
                If _ForceAlbumTitle Is Nothing OrElse Not _ForceAlbumTitle.Equals(Value) Then
                    _ForceAlbumTitle = Value
                    NotifyPropertyChanged("ForceAlbumTitle")
                End If
            End Set
        End Property

        Private _ForceMediaLength As MediaTiming
        Public Property ForceMediaLength() As MediaTiming
            Get
                ' Returns the stored MediaTiming reference itself, so changing its members through
                ' the getter alters these settings without any PropertyChanged.
                Return _ForceMediaLength
            End Get
            Set(ByVal Value As MediaTiming)
                ' Change detection relies on MediaTiming.Equals. An equal but separate instance
                ' raises nothing.
                If _ForceMediaLength Is Nothing OrElse Not _ForceMediaLength.Equals(Value) Then
                    ' The caller's instance is stored as given and stays shared with the caller,
                    ' so later edits through either reference land here silently.
                    _ForceMediaLength = Value
                    NotifyPropertyChanged("ForceMediaLength")
                End If
            End Set
        End Property

        Private _ForceIntroStart As TimeSpan?
        Public Property ForceIntroStart() As TimeSpan?
            Get
                Return _ForceIntroStart
            End Get
            Set(ByVal Value As TimeSpan?)
                ' Each timing setter checks only its own field, so setting ForceIntroStart and
                ' then ForceIntroEnd raises two notifications, one per name.
                If Not _ForceIntroStart.HasValue OrElse Not _ForceIntroStart.Equals(Value) Then
                    _ForceIntroStart = Value
                    NotifyPropertyChanged("ForceIntroStart")
                End If
            End Set
        End Property

        Private _ForceIntroEnd As TimeSpan?
        Public Property ForceIntroEnd() As TimeSpan?
            Get
                Return _ForceIntroEnd
            End Get
            Set(ByVal Value As TimeSpan?)
                If Not _ForceIntroEnd.HasValue OrElse Not _ForceIntroEnd.Equals(Value) Then
                    _ForceIntroEnd = Value
                    NotifyPropertyChanged("ForceIntroEnd")
                End If
            End Set
        End Property

        Private _ForceHookStart As TimeSpan?
        Public Property ForceHookStart() As TimeSpan?
            Get
                Return _ForceHookStart
            End Get
            Set(ByVal Value As TimeSpan?)
                ' With 00:00:05 held, assigning TimeSpan.FromSeconds(5) raises nothing because the
                ' nullable values compare equal, while FromSeconds(6) raises once.
                If Not _ForceHookStart.HasValue OrElse Not _ForceHookStart.Equals(Value) Then
                    _ForceHookStart = Value
                    NotifyPropertyChanged("ForceHookStart")
                End If
            End Set
        End Property

        Private _ForceHookEnd As TimeSpan?
        Public Property ForceHookEnd() As TimeSpan?
            Get
                Return _ForceHookEnd
            End Get
            Set(ByVal Value As TimeSpan?)
                If Not _ForceHookEnd.HasValue OrElse Not _ForceHookEnd.Equals(Value) Then
                    _ForceHookEnd = Value
                    NotifyPropertyChanged("ForceHookEnd")
                End If
            End Set
        End Property

        Private _ForceExtro As TimeSpan?
        Public Property ForceExtro() As TimeSpan?
            Get
                Return _ForceExtro
            End Get
            Set(ByVal Value As TimeSpan?)
                ' Once ForceExtro holds a value, assigning Nothing clears it and raises. The next
                ' Nothing assignment raises again, because the field then has no value.
                If Not _ForceExtro.HasValue OrElse Not _ForceExtro.Equals(Value) Then
                    _ForceExtro = Value
                    NotifyPropertyChanged("ForceExtro")
                End If
            End Set
        End Property

        ''' <summary>
        ''' These three auto-properties never raise PropertyChanged, so a binding does not see
        ''' changes made to them in code.
        ''' </summary>
        Public Property ForceStartDateUtc As Date? = Nothing
        ''' <summary>
        ''' Initialised to Nothing, the same as the default for Date?, so a new instance carries no
        ''' forced dates.
        ''' </summary>
        Public Property ForceEndDateUtc As Date? = Nothing
        Public Property ForceDeleteDateUtc As Date? = Nothing

        Private _ForceItemType As MediaItemTypes?
        Public Property ForceItemType() As MediaItemTypes?
            Get
                Return _ForceItemType
            End Get
            Set(ByVal Value As MediaItemTypes?)
                ' Follows the nullable rule above: with no type forced yet, even assigning Nothing
                ' notifies bindings.
                If Not _ForceItemType.HasValue OrElse Not _ForceItemType.Equals(Value) Then
                    _ForceItemType = Value
                    NotifyPropertyChanged("ForceItemType")
                End If
            End Set
        End Property

        Private _ForceAttributes As List(Of ItemAttribute)
        Public Property ForceAttributes() As List(Of ItemAttribute)
            Get
                ' Hands out the live list, so a caller's Add or Remove changes the forced
                ' attributes directly. The list is Nothing until one is assigned.
                Return _ForceAttributes
            End Get
            Set(ByVal Value As List(Of ItemAttribute))
                ' List Equals compares references. Assigning a new list with the same items raises
                ' PropertyChanged, while adding to or removing from the current list raises
                ' nothing.
                If _ForceAttributes Is Nothing OrElse Not _ForceAttributes.Equals(Value) Then
                    _ForceAttributes = Value
                    NotifyPropertyChanged("ForceAttributes")
                End If
            End Set
        End Property

        Private _IgnoreSourceItemAttributes As Boolean
        Public Property IgnoreSourceItemAttributes() As Boolean
            Get
                Return _IgnoreSourceItemAttributes
            End Get
            Set(ByVal Value As Boolean)
                ' A plain Boolean has no unset state, so PropertyChanged is raised only on a real
                ' change.
                If Not _IgnoreSourceItemAttributes.Equals(Value) Then
                    ' With False held, assigning False raises nothing and True raises once;
                    ' toggling back to False raises again.
                    _IgnoreSourceItemAttributes = Value
                    NotifyPropertyChanged("IgnoreSourceItemAttributes")
                End If
            End Set
        End Property
    End Class

End Class
