Option Infer On

Imports System.ComponentModel
Imports GaldeLio.MyriadDatabaseCore5.News.SendTo

Namespace News.Database

''' <summary>
''' Settings for the news story database. Every property setter raises PropertyChanged only when the
''' value differs. The two public fields below never raise it.
''' </summary>
Public Class NewsDatabaseSettings
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' Bindings match on propName, so it must be spelled exactly as the property it reports.
    ''' Renaming a property without updating its string silently stops the refresh.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    'Start/End markers used to mark highlight words
    Private SPAN_START_GUID As String = Guid.NewGuid.ToString
    ''' <summary>
    ''' Both markers are fresh GUIDs for each instance, so story text will not already hold them.
    ''' Highlight matches are wrapped in these first and only turned into HTML after every word has
    ''' been processed. This keeps the words from matching inside the span markup itself.
    ''' </summary>
    Private SPAN_END_GUID As String = Guid.NewGuid.ToString

    ''' <summary>
    ''' These are plain fields rather than properties, so changing them raises no PropertyChanged.
    ''' </summary>
    Public ReadWordsPerMinute As Integer = 200
    Public HighlightWordsLastRead As Date = Date.MinValue

    Private _WarnForAudioInCaptureRange As Boolean = True
    ''' <summary>
    ''' Warn if Audio Out is in the capture range
    ''' </summary>
    ''' <returns></returns>
    Public Property WarnForAudioInCaptureRange As Boolean
        Get
            Return _WarnForAudioInCaptureRange
        End Get
        Set(value As Boolean)
            ' This compare-then-notify shape repeats in every setter. Setting the same value again
            ' raises no event.
            If Not _WarnForAudioInCaptureRange.Equals(value) Then
                _WarnForAudioInCaptureRange = value
                NotifyPropertyChanged("WarnForAudioInCaptureRange")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Both ends of the capture range default to 0. The setters do not check that start is no
    ''' greater than end.
    ''' </summary>
    Private _AudioCaptureRangeStart As Integer
    ''' <summary>
    ''' The starting cue number for audio capture
    ''' </summary>
    Public Property AudioCaptureRangeStart As Integer
        Get
            Return _AudioCaptureRangeStart
        End Get
        Set(value As Integer)
            If Not _AudioCaptureRangeStart.Equals(value) Then
                _AudioCaptureRangeStart = value
                NotifyPropertyChanged("AudioCaptureRangeStart")
            End If
        End Set
    End Property

    Private _AudioCaptureRangeEnd As Integer
    ''' <summary>
    ''' The (inclusive) ending cue number for audio capture
    ''' </summary>
    Public Property AudioCaptureRangeEnd As Integer
        Get
            Return _AudioCaptureRangeEnd
        End Get
        Set(value As Integer)
            If Not _AudioCaptureRangeEnd.Equals(value) Then
                _AudioCaptureRangeEnd = value
                NotifyPropertyChanged("AudioCaptureRangeEnd")
            End If
        End Set
    End Property

    ''' <summary>
    ''' With the defaults, the archive range covers cues 9900 to 9999 inclusive, which is 100 cues.
    ''' </summary>
    Private _ArchiveAudioRangeStart As Integer = 9900
    ''' <summary>
    ''' The starting cue number for audio archive
    ''' </summary>
    Public Property ArchiveAudioRangeStart As Integer
        Get
            Return _ArchiveAudioRangeStart
        End Get
        Set(value As Integer)
            If Not _ArchiveAudioRangeStart.Equals(value) Then
                _ArchiveAudioRangeStart = value
                NotifyPropertyChanged("ArchiveAudioRangeStart")
            End If
        End Set
    End Property

    Private _ArchiveAudioRangeEnd As Integer = 9999
    ''' <summary>
    ''' The (inclusive) ending cue number for audio archive
    ''' </summary>
    Public Property ArchiveAudioRangeEnd As Integer
        Get
            Return _ArchiveAudioRangeEnd
        End Get
        Set(value As Integer)
            If Not _ArchiveAudioRangeEnd.Equals(value) Then
                _ArchiveAudioRangeEnd = value
                NotifyPropertyChanged("ArchiveAudioRangeEnd")
            End If
        End Set
    End Property


    Private _UpdateStoriesWithAudioChanges As Boolean = True
    ''' <summary>
    ''' Update and save all details in the story database based on Myriad Media Engine
    ''' </summary>
    ''' <returns></returns>
    Public Property UpdateStoriesWithAudioChanges As Boolean
        Get
            Return _UpdateStoriesWithAudioChanges
        End Get
        Set(value As Boolean)
            If Not _UpdateStoriesWithAudioChanges.Equals(value) Then
                _UpdateStoriesWithAudioChanges = value
                NotifyPropertyChanged("UpdateStoriesWithAudioChanges")
            End If
        End Set
    End Property

    Private _AlwaysCreatePeakFiles As Boolean
    Public Property AlwaysCreatePeakFiles As Boolean
        Get
            Return _AlwaysCreatePeakFiles
        End Get
        Set(value As Boolean)
            If Not _AlwaysCreatePeakFiles.Equals(value) Then
                _AlwaysCreatePeakFiles = value
                NotifyPropertyChanged("AlwaysCreatePeakFiles")
            End If
        End Set
    End Property

    Private _DeleteStoryAudio As Boolean
    Public Property DeleteStoryAudio As Boolean
        Get
            Return _DeleteStoryAudio
        End Get
        Set(value As Boolean)
            If Not _DeleteStoryAudio.Equals(value) Then
                _DeleteStoryAudio = value
                NotifyPropertyChanged("DeleteStoryAudio")
            End If
        End Set
    End Property

    Private _UpdateAudioWithStoryDetails As Boolean
    Public Property UpdateAudioWithStoryDetails As Boolean
        Get
            Return _UpdateAudioWithStoryDetails
        End Get
        Set(value As Boolean)
            If Not _UpdateAudioWithStoryDetails.Equals(value) Then
                _UpdateAudioWithStoryDetails = value
                NotifyPropertyChanged("UpdateAudioWithStoryDetails")
            End If
        End Set
    End Property

    ''' <summary>
    ''' List(Of T) does not override Equals, so this compares references. Assigning the same list
    ''' instance raises nothing, while any other instance raises the event even with identical
    ''' contents. A field that is Nothing always notifies, even when Nothing is assigned again.
    ''' Editing the list in place raises nothing.
    ''' </summary>
    Private _HtmlTemplateFiles As List(Of String)
    ''' <summary>
    ''' A list of template files that can be exported
    ''' </summary>
    ''' <returns></returns>
    Public Property HtmlTemplateFiles As List(Of String)
        Get
            Return _HtmlTemplateFiles
        End Get
        Set(value As List(Of String))
            If _HtmlTemplateFiles Is Nothing OrElse Not _HtmlTemplateFiles.Equals(value) Then
                _HtmlTemplateFiles = value
                NotifyPropertyChanged("HtmlTemplateFiles")
            End If
        End Set
    End Property

    Private _StoryCategories As List(Of Category)
    ''' <summary>
    ''' A list of the story categories
    ''' </summary>
    Public Property StoryCategories As List(Of Category)
        Get
            Return _StoryCategories
        End Get
        Set(value As List(Of Category))
            If _StoryCategories Is Nothing OrElse Not _StoryCategories.Equals(value) Then
                _StoryCategories = value
                NotifyPropertyChanged("StoryCategories")
            End If
        End Set
    End Property

    Private _StoryPriorities As List(Of Category)
    ''' <summary>
    ''' A list of the story priorities
    ''' </summary>
    Public Property StoryPriorities As List(Of Category)
        Get
            Return _StoryPriorities
        End Get
        Set(value As List(Of Category))
            If _StoryPriorities Is Nothing OrElse Not _StoryPriorities.Equals(value) Then
                _StoryPriorities = value
                NotifyPropertyChanged("StoryPriorities")
            End If
        End Set
    End Property

    Private _BulletinCategories As List(Of Category)
    ''' <summary>
    ''' A list of the bulletin categories
    ''' </summary>
    Public Property BulletinCategories As List(Of Category)
        Get
            Return _BulletinCategories
        End Get
        Set(value As List(Of Category))
            If _BulletinCategories Is Nothing OrElse Not _BulletinCategories.Equals(value) Then
                _BulletinCategories = value
                NotifyPropertyChanged("BulletinCategories")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Unlike the category lists, which start as Nothing, this starts as an empty BulletinSettings
    ''' instance.
    ''' </summary>
    Private _Bulletins As New BulletinSettings
    ''' <summary>
    ''' Default bulletin settings (is this used??)
    ''' </summary>
    ''' <returns></returns>
    Public Property Bulletins As BulletinSettings
        Get
            Return _Bulletins
        End Get
        Set(value As BulletinSettings)
            If _Bulletins Is Nothing OrElse Not _Bulletins.Equals(value) Then
                _Bulletins = value
                NotifyPropertyChanged("Bulletins")
            End If
        End Set
    End Property

    Private _Destinations As List(Of Category)
    ''' <summary>
    ''' A list of destinations
    ''' </summary>
    Public Property Destinations As List(Of Category)
        Get
            Return _Destinations
        End Get
        Set(value As List(Of Category))
            If _Destinations Is Nothing OrElse Not _Destinations.Equals(value) Then
                _Destinations = value
                NotifyPropertyChanged("Destinations")
            End If
        End Set
    End Property

    Private _SendToLocations As List(Of SendToLocation)
    ''' <summary>
    ''' A list of various export locations (FTP/file drops/etc...)
    ''' </summary>
    Public Property SendToLocations As List(Of SendToLocation)
        Get
            Return _SendToLocations
        End Get
        Set(value As List(Of SendToLocation))
            If _SendToLocations Is Nothing OrElse Not _SendToLocations.Equals(value) Then
                _SendToLocations = value
                NotifyPropertyChanged("SendToLocations")
            End If
        End Set
    End Property

    Private _WarnBodyNotWebBodyChanged As Boolean = True
    ''' <summary>
    ''' When exporting, warn if WebBody and Body don't match (until the template changes both...)
    ''' </summary>
    Public Property WarnBodyNotWebBodyChanged As Boolean
        Get
            Return _WarnBodyNotWebBodyChanged
        End Get
        Set(value As Boolean)
            If Not _WarnBodyNotWebBodyChanged.Equals(value) Then
                _WarnBodyNotWebBodyChanged = value
                NotifyPropertyChanged("WarnBodyNotWebBodyChanged")
            End If
        End Set
    End Property

    Private _WarnTitleNotWebTitleChanged As Boolean = True
    ''' <summary>
    ''' When exporting, warn if WebTitle and Title don't match (until the template changes both?)
    ''' </summary>
    Public Property WarnTitleNotWebTitleChanged As Boolean
        Get
            Return _WarnTitleNotWebTitleChanged
        End Get
        Set(value As Boolean)
            If Not _WarnTitleNotWebTitleChanged.Equals(value) Then
                _WarnTitleNotWebTitleChanged = value
                NotifyPropertyChanged("WarnTitleNotWebTitleChanged")
            End If
        End Set
    End Property

    Private _WarnNoBody As Boolean = True
    ''' <summary>
    ''' When exporting, alert if no body is present
    ''' </summary>
    Public Property WarnNoBody As Boolean
        Get
            Return _WarnNoBody
        End Get
        Set(value As Boolean)
            If Not _WarnNoBody.Equals(value) Then
                _WarnNoBody = value
                NotifyPropertyChanged("WarnNoBody")
            End If
        End Set
    End Property

    Private _WarnNoWebBody As Boolean
    ''' <summary>
    ''' When exporting, alert if no web body is present
    ''' </summary>
    Public Property WarnNoWebBody As Boolean
        Get
            Return _WarnNoWebBody
        End Get
        Set(value As Boolean)
            If Not _WarnNoWebBody.Equals(value) Then
                _WarnNoWebBody = value
                NotifyPropertyChanged("WarnNoWebBody")
            End If
        End Set
    End Property

    Private _WarnNoWebShortBody As Boolean
    ''' <summary>
    ''' When exporting, alert if no web short body is present
    ''' </summary>
    Public Property WarnNoWebShortBody As Boolean
        Get
            Return _WarnNoWebShortBody
        End Get
        Set(value As Boolean)
            If Not _WarnNoWebShortBody.Equals(value) Then
                _WarnNoWebShortBody = value
                NotifyPropertyChanged("WarnNoWebShortBody")
            End If
        End Set
    End Property

    Private _WarnNoWebTitle As Boolean
    ''' <summary>
    ''' When exporting, alert if no web title is present
    ''' </summary>
    Public Property WarnNoWebTitle As Boolean
        Get
            Return _WarnNoWebTitle
        End Get
        Set(value As Boolean)
            If Not _WarnNoWebTitle.Equals(value) Then
                _WarnNoWebTitle = value
                NotifyPropertyChanged("WarnNoWebTitle")
            End If
        End Set
    End Property

    Private _WarnNoWebSubTitle As Boolean
    ''' <summary>
    ''' When exporting, alert if no web sub title is present
    ''' </summary>
    Public Property WarnNoWebSubTitle As Boolean
        Get
            Return _WarnNoWebSubTitle
        End Get
        Set(value As Boolean)
            If Not _WarnNoWebSubTitle.Equals(value) Then
                _WarnNoWebSubTitle = value
                NotifyPropertyChanged("WarnNoWebSubTitle")
            End If
        End Set
    End Property

    Private _WarnNoAudioOutCue As Boolean = True
    ''' <summary>
    ''' When exporting, alert if no audio out cue is present
    ''' </summary>
    Public Property WarnNoAudioOutCue As Boolean
        Get
            Return _WarnNoAudioOutCue
        End Get
        Set(value As Boolean)
            If Not _WarnNoAudioOutCue.Equals(value) Then
                _WarnNoAudioOutCue = value
                NotifyPropertyChanged("WarnNoAudioOutCue")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The warn and limit character counts all default to 0. Nothing here checks that the warn
    ''' count is below the limit.
    ''' </summary>
    Private _WebTitleWarnChars As Integer
    ''' <summary>
    ''' The number of chars at which to warn
    ''' </summary>
    ''' <returns></returns>
    Public Property WebTitleWarnChars As Integer
        Get
            Return _WebTitleWarnChars
        End Get
        Set(value As Integer)
            If Not _WebTitleWarnChars.Equals(value) Then
                _WebTitleWarnChars = value
                NotifyPropertyChanged("WebTitleWarnChars")
            End If
        End Set
    End Property

    Private _WebTitleLimitChars As Integer
    ''' <summary>
    ''' The number of chars at which to show an error
    ''' </summary>
    ''' <returns></returns>
    Public Property WebTitleLimitChars As Integer
        Get
            Return _WebTitleLimitChars
        End Get
        Set(value As Integer)
            If Not _WebTitleLimitChars.Equals(value) Then
                _WebTitleLimitChars = value
                NotifyPropertyChanged("WebTitleLimitChars")
            End If
        End Set
    End Property

    Private _WebSubTitleWarnChars As Integer
    ''' <summary>
    ''' The number of chars at which to warn
    ''' </summary>
    ''' <returns></returns>
    Public Property WebSubTitleWarnChars As Integer
        Get
            Return _WebSubTitleWarnChars
        End Get
        Set(value As Integer)
            If Not _WebSubTitleWarnChars.Equals(value) Then
                _WebSubTitleWarnChars = value
                NotifyPropertyChanged("WebSubTitleWarnChars")
            End If
        End Set
    End Property

    Private _WebSubTitleLimitChars As Integer
    ''' <summary>
    ''' The number of chars at which to show an error
    ''' </summary>
    ''' <returns></returns>
    Public Property WebSubTitleLimitChars As Integer
        Get
            Return _WebSubTitleLimitChars
        End Get
        Set(value As Integer)
            If Not _WebSubTitleLimitChars.Equals(value) Then
                _WebSubTitleLimitChars = value
                NotifyPropertyChanged("WebSubTitleLimitChars")
            End If
        End Set
    End Property

    Private _StripEmptyEdgeParagraphs As Boolean = True
    ''' <summary>
    ''' Strip leading and trailing empty paragraphs from Web Subtitle and Web Body Short?
    ''' </summary>
    ''' <returns></returns>
    Public Property StripEmptyEdgeParagraphs As Boolean
        Get
            Return _StripEmptyEdgeParagraphs
        End Get
        Set(value As Boolean)
            If Not _StripEmptyEdgeParagraphs.Equals(value) Then
                _StripEmptyEdgeParagraphs = value
                NotifyPropertyChanged("StripEmptyEdgeParagraphs")
            End If
        End Set
    End Property

    Private _StoriesShowUsed As Boolean
    Public Property StoriesShowUsed As Boolean
        Get
            Return _StoriesShowUsed
        End Get
        Set(value As Boolean)
            If Not _StoriesShowUsed.Equals(value) Then
                _StoriesShowUsed = value
                NotifyPropertyChanged("StoriesShowUsed")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The Description text is the display name, and it can differ from the member name, as with
    ''' "Web Subtitle". Members take implicit values 0 to 4, so inserting one shifts the number of
    ''' every member after it.
    ''' </summary>
    Enum TwitterPostFieldEnum
        <ComponentModel.Description("None")> None
        <ComponentModel.Description("Title")> Title
        <ComponentModel.Description("Web Title")> WebTitle
        <ComponentModel.Description("Web Subtitle")> WebSubTitle
        <ComponentModel.Description("Web Body Short")> WebBodyShort
    End Enum

    Private _TwitterUsername As String
    ''' <summary>
    ''' The username to post to on Twitter
    ''' </summary>
    ''' <returns></returns>
    Public Property TwitterUsername As String
        Get
            Return _TwitterUsername
        End Get
        Set(value As String)
            If _TwitterUsername Is Nothing OrElse Not _TwitterUsername.Equals(value) Then
                _TwitterUsername = value
                NotifyPropertyChanged("TwitterUsername")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Defaults to WebTitle rather than None.
    ''' </summary>
    Private _TwitterPostField As TwitterPostFieldEnum = TwitterPostFieldEnum.WebTitle
    ''' <summary>
    ''' The field to post to Twitter
    ''' </summary>
    ''' <returns></returns>
    Public Property TwitterPostField As TwitterPostFieldEnum
        Get
            Return _TwitterPostField
        End Get
        Set(value As TwitterPostFieldEnum)
            If Not _TwitterPostField.Equals(value) Then
                _TwitterPostField = value
                NotifyPropertyChanged("TwitterPostField")
            End If
        End Set
    End Property

    Private _TwitterPrefix As String
    ''' <summary>
    ''' The prefix to add to posted Twitter messages
    ''' </summary>
    ''' <returns></returns>
    Public Property TwitterPrefix As String
        Get
            Return _TwitterPrefix
        End Get
        Set(value As String)
            If _TwitterPrefix Is Nothing OrElse Not _TwitterPrefix.Equals(value) Then
                _TwitterPrefix = value
                NotifyPropertyChanged("TwitterPrefix")
            End If
        End Set
    End Property

    Private _TwitterSuffix As String
    ''' <summary>
    ''' The suffix to add to posted Twitter messages
    ''' </summary>
    ''' <returns></returns>
    Public Property TwitterSuffix As String
        Get
            Return _TwitterSuffix
        End Get
        Set(value As String)
            If _TwitterSuffix Is Nothing OrElse Not _TwitterSuffix.Equals(value) Then
                _TwitterSuffix = value
                NotifyPropertyChanged("TwitterSuffix")
            End If
        End Set
    End Property

    Private _TwitterEnabled As Boolean
    ''' <summary>
    ''' Enable/disable Twitter posting
    ''' </summary>
    ''' <returns></returns>
    Public Property TwitterEnabled As Boolean
        Get
            Return _TwitterEnabled
        End Get
        Set(value As Boolean)
            If Not _TwitterEnabled.Equals(value) Then
                _TwitterEnabled = value
                NotifyPropertyChanged("TwitterEnabled")
            End If
        End Set
    End Property

    Private _TwitterAccessToken As String
    ''' <summary>
    ''' Twitter API personal Access Token
    ''' </summary>
    ''' <returns></returns>
    Public Property TwitterAccessToken As String
        Get
            Return _TwitterAccessToken
        End Get
        Set(value As String)
            If _TwitterAccessToken Is Nothing OrElse Not _TwitterAccessToken.Equals(value) Then
                _TwitterAccessToken = value
                NotifyPropertyChanged("TwitterAccessToken")
            End If
        End Set
    End Property

    Private _TwitterAccessTokenSecret As String
    ''' <summary>
    ''' Twitter API personal Access Token Secret
    ''' </summary>
    ''' <returns></returns>
    Public Property TwitterAccessTokenSecret As String
        Get
            Return _TwitterAccessTokenSecret
        End Get
        Set(value As String)
            If _TwitterAccessTokenSecret Is Nothing OrElse Not _TwitterAccessTokenSecret.Equals(value) Then
                _TwitterAccessTokenSecret = value
                NotifyPropertyChanged("TwitterAccessTokenSecret")
            End If
        End Set
    End Property

    Private _UseTwitterAppAuth As Boolean = True
    ''' <summary>
    ''' Identify that the Access keys were posted with App keys
    ''' </summary>
    ''' <returns></returns>
    Public Property UseTwitterAppAuth As Boolean
        Get
            Return _UseTwitterAppAuth
        End Get
        Set(value As Boolean)
            If Not _UseTwitterAppAuth.Equals(value) Then
                _UseTwitterAppAuth = value
                NotifyPropertyChanged("UseTwitterAppAuth")
            End If
        End Set
    End Property

    Private _FacebookEnabled As Boolean
    ''' <summary>
    ''' Enable/disable Facebook posting
    ''' </summary>
    ''' <returns></returns>
    Public Property FacebookEnabled As Boolean
        Get
            Return _FacebookEnabled
        End Get
        Set(value As Boolean)
            If Not _FacebookEnabled.Equals(value) Then
                _FacebookEnabled = value
                NotifyPropertyChanged("FacebookEnabled")
            End If
        End Set
    End Property


    Private _StoryBodyFont As New HtmlFont
    ''' <summary>
    ''' The font used in story bodies
    ''' </summary>
    ''' <returns></returns>
    Public Property StoryBodyFont As HtmlFont
        Get
            Return _StoryBodyFont
        End Get
        Set(value As HtmlFont)
            If _StoryBodyFont Is Nothing OrElse Not _StoryBodyFont.Equals(value) Then
                _StoryBodyFont = value
                NotifyPropertyChanged("StoryBodyFont")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Tahoma, red, bold, not italic, not underlined, size 3. Color.Red.ToArgb is &amp;HFFFF0000,
    ''' which as an Integer is -65536.
    ''' </summary>
    Private _StoryHighlightFont As New HtmlFont("Tahoma", System.Drawing.Color.Red.ToArgb, True, False, False, 3)
    ''' <summary>
    ''' The font used to highlight specified words in the story body
    ''' </summary>
    ''' <returns></returns>
    Public Property StoryHighlightFont As HtmlFont
        Get
            Return _StoryHighlightFont
        End Get
        Set(value As HtmlFont)
            If _StoryHighlightFont Is Nothing OrElse Not _StoryHighlightFont.Equals(value) Then
                _StoryHighlightFont = value
                NotifyPropertyChanged("StoryHighlightFont")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Starts as an empty list rather than Nothing, which HighlightWordsDisplay relies on.
    ''' </summary>
    Private _HighlightWords As New List(Of String)
    ''' <summary>
    ''' The words that should be formatted with HighlightFont to display in a popup
    ''' </summary>
    ''' <returns></returns>
    Public Property HighlightWords As List(Of String)
        Get
            Return _HighlightWords
        End Get
        Set(value As List(Of String))
            If _HighlightWords Is Nothing OrElse Not _HighlightWords.Equals(value) Then
                _HighlightWords = value
                NotifyPropertyChanged("HighlightWords")
                ' HighlightWordsDisplay is derived from this list, so it is announced here too. No
                ' other code path raises its change event.
                NotifyPropertyChanged("HighlightWordsDisplay")
            End If
        End Set
    End Property
    Public ReadOnly Property HighlightWordsDisplay As String
        Get
            ' For example, {"fire", "flood"} gives "fire | flood". This throws if HighlightWords
            ' has been set to Nothing.
            Return Join(HighlightWords.ToArray, " | ")
        End Get
    End Property


    Private _ReloadSettingsPrompt As Boolean
    ''' <summary>
    ''' Reload the settings with a prompt when the settings are saved??
    ''' </summary>
    ''' <returns></returns>
    Public Property ReloadSettingsPrompt As Boolean
        Get
            Return _ReloadSettingsPrompt
        End Get
        Set(value As Boolean)
            If Not _ReloadSettingsPrompt.Equals(value) Then
                _ReloadSettingsPrompt = value
                NotifyPropertyChanged("ReloadSettingsPrompt")
            End If
        End Set
    End Property

    Private _AllowImages As Boolean = True
    ''' <summary>
    ''' Allow images to be embedded in News Stories
    ''' </summary>
    ''' <returns></returns>
    Public Property AllowImages As Boolean
        Get
            Return _AllowImages
        End Get
        Set(value As Boolean)
            If Not _AllowImages.Equals(value) Then
                _AllowImages = value
                NotifyPropertyChanged("AllowImages")
            End If
        End Set
    End Property

    Private _RestrictMaxImages As Boolean
    ''' <summary>
    ''' Restrict the number of images that can be embedded in a news story
    ''' </summary>
    ''' <returns></returns>
    Public Property RestrictMaxImages As Boolean
        Get
            Return _RestrictMaxImages
        End Get
        Set(value As Boolean)
            If Not _RestrictMaxImages.Equals(value) Then
                _RestrictMaxImages = value
                NotifyPropertyChanged("RestrictMaxImages")
            End If
        End Set
    End Property

    Private _MaxImages As Integer = 3
    ''' <summary>
    ''' The maximum number of images that can be embedded in a news story
    ''' </summary>
    ''' <returns></returns>
    Public Property MaxImages As Integer
        Get
            Return _MaxImages
        End Get
        Set(value As Integer)
            If Not _MaxImages.Equals(value) Then
                _MaxImages = value
                NotifyPropertyChanged("MaxImages")
            End If
        End Set
    End Property

    Private _RestrictImageSize As Boolean
    ''' <summary>
    ''' Restrict the size of the image width and height
    ''' </summary>
    ''' <returns></returns>
    Public Property RestrictImageSize As Boolean
        Get
            Return _RestrictImageSize
        End Get
        Set(value As Boolean)
            If Not _RestrictImageSize.Equals(value) Then
                _RestrictImageSize = value
                NotifyPropertyChanged("RestrictImageSize")
            End If
        End Set
    End Property

    Private _MaxImageWidth As Integer = 800
    ''' <summary>
    ''' The maximum width of an image (when restricted)
    ''' </summary>
    ''' <returns></returns>
    Public Property MaxImageWidth As Integer
        Get
            Return _MaxImageWidth
        End Get
        Set(value As Integer)
            If Not _MaxImageWidth.Equals(value) Then
                _MaxImageWidth = value
                NotifyPropertyChanged("MaxImageWidth")
            End If
        End Set
    End Property

    Private _MaxImageHeight As Integer = 600
    ''' <summary>
    ''' The maximum height of an image (when restricted)
    ''' </summary>
    ''' <returns></returns>
    Public Property MaxImageHeight As Integer
        Get
            Return _MaxImageHeight
        End Get
        Set(value As Integer)
            If Not _MaxImageHeight.Equals(value) Then
                _MaxImageHeight = value
                NotifyPropertyChanged("MaxImageHeight")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Color.White.ToArgb is &amp;HFFFFFFFF, which is -1 as an Integer.
    ''' </summary>
    Private _ImageBackColour As Integer = System.Drawing.Color.White.ToArgb
    ''' <summary>
    ''' The background for an image (transparency)
    ''' </summary>
    ''' <returns></returns>
    Public Property ImageBackColour As Integer
        Get
            Return _ImageBackColour
        End Get
        Set(value As Integer)
            If Not _ImageBackColour.Equals(value) Then
                _ImageBackColour = value
                NotifyPropertyChanged("ImageBackColour")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Mark HighlightWords in text to be rendered in a different color/font
    ''' </summary>
    ''' <param name="text"></param>
    ''' <param name="color"></param>
    ''' <returns></returns>
    Public Function MarkHighlightWords(ByRef text As String, color As Integer) As Boolean
        'hightlight?
        If String.IsNullOrWhiteSpace(text) = False AndAlso HighlightWords?.Any = True Then

            'A highlight word won't match if it's already been marked as red (it's prefixed, sufixed by GUIDs).
            'Word Boundary below, a b c must appear with a word boundary after the string
            'true is returned if any words matched for formatting

            'Mark the words with a unique string
            For Each highlightWord In HighlightWords
                ' Only the start of the word is anchored by \b, so "rain" also marks the first
                ' four letters of "rainfall". The word is escaped before it is inserted, so
                ' characters like . or ( match literally rather than acting as pattern syntax.
                ' An empty or Nothing entry leaves just "(?i)\b", which matches at
                ' every word boundary and inserts empty spans. Matching is case-insensitive
                ' through both (?i) and the option.
                Dim pattern As String = "(?i)" & "\b" & System.Text.RegularExpressions.Regex.Escape(If(highlightWord, String.Empty))
                ' The matched text (m.Value) keeps its original casing. Words are applied in list
                ' order. With "fire" before "fireman", "fireman" becomes marker+fire+marker+"man",
                ' so the longer word no longer matches.
                text = System.Text.RegularExpressions.Regex.Replace(text, pattern, Function(m) SPAN_START_GUID & m.Value & SPAN_END_GUID, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            Next

            'Did any words match?
            MarkHighlightWords = text.IndexOf(SPAN_START_GUID, StringComparison.InvariantCultureIgnoreCase) >= 0

            'Replace the unique string with the font markup
            text = text.Replace(SPAN_START_GUID, $"<span style='color:#{color And &HFFFFFF:X6}'>")
            ' The start markers were just turned into spans whose colour keeps only the low 24
            ' bits of the ARGB value. For example, &HFFFF0000 gives #FF0000, with the alpha byte
            ' dropped. Each end marker closes the span it pairs with.
            text = text.Replace(SPAN_END_GUID, "</span>")
        Else
            ' Null or whitespace text, or a HighlightWords list that is Nothing or empty, leaves
            ' text untouched.
            Return False
        End If
    End Function

    Public Class BulletinSettings

        ''' <summary>
        ''' Typed as Object, and the setter raises no change notification.
        ''' </summary>
        Private _AnywhereBulletinReaderUseHighRateAudio As Object

        Public Property AnywhereBulletinReaderUseHighRateAudio As Object
            Get
                Return _AnywhereBulletinReaderUseHighRateAudio
            End Get
            Set(value As Object)
                _AnywhereBulletinReaderUseHighRateAudio = value
            End Set
        End Property
    End Class

End Class

End Namespace
