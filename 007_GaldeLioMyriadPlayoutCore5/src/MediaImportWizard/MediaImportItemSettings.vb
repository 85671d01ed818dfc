Imports GaldeLio.MyriadDatabaseCore5.MyriadMedia
Imports GaldeLio.MyriadMediaEngineCore5
Imports Newtonsoft.Json

Namespace MediaImportWizard

    Public Class MediaImportItemSettings
        Inherits ImportFileSettings

#Region "Media properties"

        ''' <summary>
        ''' Nullable, so it can hold no id at all; the setter compares with Nullable Equals, so
        ''' assigning Nothing over Nothing raises no notification.
        ''' </summary>
        Private _MediaId As Integer?
        Private _CategoryName As String
        Private _Duration As TimeSpan
        Private _Copyright As New MediaCopyright
        ''' <summary>
        ''' For the Force values, Nothing leaves the media item untouched in ApplyToMediaItem, while
        ''' any other string, including an empty one, overwrites the item's field.
        ''' </summary>
        Private _ForceOutCue As String
        Private _ForceCustomField1 As String
        Private _ForceCustomField2 As String
        Private _ForceCustomField3 As String
        Private _ForceFirstNote As String
        Private _ForceImage As String

        Public Sub CopyTo(ByRef settings As MediaImportItemSettings)

            settings = JsonConvert.DeserializeObject(Of MediaImportItemSettings)(JsonConvert.SerializeObject(Me))

        End Sub

#End Region ' Media properties

#Region "..properties"

#Region "Options"

        ''' <summary>
        ''' Gets or sets the media id
        ''' </summary>
        Public Property MediaId() As Integer?
            Get
                Return _MediaId
            End Get
            Set(ByVal value As Integer?)
                If Not _MediaId.Equals(value) Then
                    _MediaId = value
                    NotifyPropertyChanged("MediaId")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the category name
        ''' </summary>
        Public Property CategoryName() As String
            Get
                Return _CategoryName
            End Get
            Set(ByVal value As String)
                ' When the stored name is Nothing the change is always announced, even if the new
                ' value is also Nothing; otherwise String.Equals decides, which is case-sensitive.
                ' The other string setters below follow the same rule.
                If _CategoryName Is Nothing OrElse Not _CategoryName.Equals(value) Then
                    _CategoryName = value
                    NotifyPropertyChanged("CategoryName")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the duration override
        ''' </summary>
        Public Property Duration() As TimeSpan
            Get
                Return _Duration
            End Get
            Set(ByVal value As TimeSpan)
                If Not _Duration.Equals(value) Then
                    _Duration = value
                    NotifyPropertyChanged("Duration")
                End If
            End Set
        End Property

#End Region ' Options

#End Region ' ..properties

        ''' <summary>
        ''' Gets if any custom values have been specified
        ''' </summary>
        Public ReadOnly Property HasCustomValues As Boolean
            Get
                ' Starts True and is cleared only when every check below finds nothing set.
                Dim result As Boolean = True

                '' Copyright
                With Copyright
                    If .Address Is Nothing AndAlso
                                .Composer Is Nothing AndAlso
                                .CopyrightTitle Is Nothing AndAlso
                                .Custom1 Is Nothing AndAlso
                                .Custom2 Is Nothing AndAlso
                                .Custom3 Is Nothing AndAlso
                                .Custom4 Is Nothing AndAlso
                                .ISRC Is Nothing AndAlso
                                .License Is Nothing AndAlso
                                .Lyricist Is Nothing AndAlso
                                Not .MusicDuration > TimeSpan.Zero AndAlso
                                .Performer Is Nothing AndAlso
                                .Promoter Is Nothing AndAlso
                                .PRS Is Nothing AndAlso
                                .Publisher Is Nothing AndAlso
                                .RecordingNumber Is Nothing AndAlso
                                .RecordLabel Is Nothing AndAlso
                                Not .StartOffset > TimeSpan.Zero AndAlso
                                Not .TotalDuration > TimeSpan.Zero Then

                        If ForceOutCue <= "" AndAlso
                                    ForceCustomField1 <= "" AndAlso
                                    ForceCustomField2 <= "" AndAlso
                                    ForceCustomField3 <= "" AndAlso
                                    ForceFirstNote <= "" AndAlso
                                    ForceImage <= "" Then

                            result = False
                        End If
                    End If
                End With

                Return result
            End Get
        End Property

        Public Sub ApplyToMediaItem(mediaItem As MediaItem)

            ' A Nothing item is ignored rather than raising an error.
            If mediaItem Is Nothing Then
                Return
            End If

            If mediaItem.Copyright IsNot Nothing Then
                With mediaItem.Copyright
                    ' If(a, b) takes the settings value unless it is Nothing, so an empty string
                    ' in the settings still blanks the item's value. Example: a Composer of
                    ' Nothing keeps the item's composer, while a Composer of "" clears it.
                    .Address = If(Copyright.Address, .Address)
                    .Composer = If(Copyright.Composer, .Composer)
                    .CopyrightTitle = If(Copyright.CopyrightTitle, .CopyrightTitle)
                    .Custom1 = If(Copyright.Custom1, .Custom1)
                    .Custom2 = If(Copyright.Custom2, .Custom2)
                    .Custom3 = If(Copyright.Custom3, .Custom3)
                    .Custom4 = If(Copyright.Custom4, .Custom4)
                    .ISRC = If(Copyright.ISRC, .ISRC)
                    .License = If(Copyright.License, .License)
                    .Lyricist = If(Copyright.Lyricist, .Lyricist)
                    ' A TimeSpan cannot be Nothing, so durations are tested against zero instead:
                    ' a setting of 00:03:20 replaces the item's value, and zero or negative keeps
                    ' it.
                    .MusicDuration = If(Copyright.MusicDuration > TimeSpan.Zero, Copyright.MusicDuration, .MusicDuration)
                    .Performer = If(Copyright.Performer, .Performer)
                    .Promoter = If(Copyright.Promoter, .Promoter)
                    .PRS = If(Copyright.PRS, .PRS)
                    .Publisher = If(Copyright.Publisher, .Publisher)
                    .RecordingNumber = If(Copyright.RecordingNumber, .RecordingNumber)
                    .RecordLabel = If(Copyright.RecordLabel, .RecordLabel)
                    .StartOffset = If(Copyright.StartOffset > TimeSpan.Zero, Copyright.StartOffset, .StartOffset)
                    .TotalDuration = If(Copyright.TotalDuration > TimeSpan.Zero, Copyright.TotalDuration, .TotalDuration)
                End With
            End If

            If ForceOutCue IsNot Nothing Then
                mediaItem.OutCue = ForceOutCue
            End If

            If ForceCustomField1 IsNot Nothing Then
                ' The three Force custom fields map to CustomFields indexes 1, 2 and 3.
                mediaItem.CustomFields(1) = ForceCustomField1
            End If

            If ForceCustomField2 IsNot Nothing Then
                mediaItem.CustomFields(2) = ForceCustomField2
            End If

            If ForceCustomField3 IsNot Nothing Then
                mediaItem.CustomFields(3) = ForceCustomField3
            End If

            If ForceFirstNote IsNot Nothing Then
                ' The forced note is created as a General note. It replaces Notes(0) when the item
                ' reports notes; otherwise it is added to Notes.
                If mediaItem.HasNotes Then
                    mediaItem.Notes(0) = New MediaNote(ForceFirstNote, NoteType.NotesTypeEnum.General)
                Else
                    mediaItem.Notes.Add(New MediaNote(ForceFirstNote, NoteType.NotesTypeEnum.General))
                End If
            End If

            ' DisplayAs and DisplayBy follow the same rule as the other Force values: Nothing
            ' leaves the item untouched.
            If ForceDisplayAs IsNot Nothing Then
                mediaItem.DisplayAs = ForceDisplayAs
            End If

            If ForceDisplayBy IsNot Nothing Then
                mediaItem.DisplayBy = ForceDisplayBy
            End If

        End Sub

        ''' <summary>
        ''' Gets or sets the copyright values
        ''' </summary>
        Public Property Copyright() As MediaCopyright
            Get
                Return _Copyright
            End Get
            Set(ByVal value As MediaCopyright)
                If _Copyright Is Nothing OrElse Not _Copyright.Equals(value) Then
                    _Copyright = value
                    NotifyPropertyChanged("Copyright")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the forced out cue
        ''' </summary>
        Public Property ForceOutCue() As String
            Get
                Return _ForceOutCue
            End Get
            Set(ByVal value As String)
                If _ForceOutCue Is Nothing OrElse Not _ForceOutCue.Equals(value) Then
                    _ForceOutCue = value
                    NotifyPropertyChanged("ForceOutCue")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the forced custom field 1
        ''' </summary>
        Public Property ForceCustomField1() As String
            Get
                Return _ForceCustomField1
            End Get
            Set(ByVal value As String)
                If _ForceCustomField1 Is Nothing OrElse Not _ForceCustomField1.Equals(value) Then
                    _ForceCustomField1 = value
                    NotifyPropertyChanged("ForceCustomField1")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the forced custom field 2
        ''' </summary>
        Public Property ForceCustomField2() As String
            Get
                Return _ForceCustomField2
            End Get
            Set(ByVal value As String)
                If _ForceCustomField2 Is Nothing OrElse Not _ForceCustomField2.Equals(value) Then
                    _ForceCustomField2 = value
                    NotifyPropertyChanged("ForceCustomField2")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the forced custom field 3
        ''' </summary>
        Public Property ForceCustomField3() As String
            Get
                Return _ForceCustomField3
            End Get
            Set(ByVal value As String)
                If _ForceCustomField3 Is Nothing OrElse Not _ForceCustomField3.Equals(value) Then
                    _ForceCustomField3 = value
                    NotifyPropertyChanged("ForceCustomField3")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the forced first note
        ''' </summary>
        Public Property ForceFirstNote() As String
            Get
                Return _ForceFirstNote
            End Get
            Set(ByVal value As String)
                If _ForceFirstNote Is Nothing OrElse Not _ForceFirstNote.Equals(value) Then
                    _ForceFirstNote = value
                    NotifyPropertyChanged("ForceFirstNote")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the forced image
        ''' </summary>
        Public Property ForceImage() As String
            Get
                Return _ForceImage
            End Get
            Set(ByVal value As String)
                If _ForceImage Is Nothing OrElse Not _ForceImage.Equals(value) Then
                    _ForceImage = value
                    NotifyPropertyChanged("ForceImage")
                End If
            End Set
        End Property

    End Class

End Namespace
