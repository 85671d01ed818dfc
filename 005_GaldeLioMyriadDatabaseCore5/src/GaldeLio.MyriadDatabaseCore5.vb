Option Explicit On
Option Strict On

Imports System.IO
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports GaldeLio.Common5
Imports GaldeLio.Multimedia5
Imports GaldeLio.MyriadMediaEngineCore5

Partial Public Class MyriadMedia
    Implements IMedia
#Region "Local Classes"

#Region "Import Mediaitem"

    Partial Public Class ImportFileSettings
        Private _ForceOriginalMediaLocation As String
        Private _ForceBackColor As System.Windows.Media.Color?
        Private _ForceTextColor As System.Windows.Media.Color?
        Private _ForceExtroOffsetFromMediaEnd As TimeSpan?
        Private _ForceSchedulingInhibited As Boolean?

        Public Property IgnoreSourceItemAdvertLines() As Boolean
            Get
                Return _IgnoreSourceItemAdvertLines
            End Get
            Set(ByVal value As Boolean)
                If (Not _IgnoreSourceItemAdvertLines.Equals(value)) Then
                    _IgnoreSourceItemAdvertLines = value
                    NotifyPropertyChanged("IgnoreSourceItemAdvertLines")
                End If
            End Set
        End Property
        Public Property ForceTimeStretchOption() As Integer?
            Get
                Return _ForceTimeStretchOption
            End Get
            Set(ByVal value As Integer?)
                If (Not _ForceTimeStretchOption.HasValue OrElse Not _ForceTimeStretchOption.Equals(value)) Then
                    _ForceTimeStretchOption = value
                    NotifyPropertyChanged("ForceTimeStretchOption")
                End If
            End Set
        End Property
        Public Property ForceFirstReleaseYear() As Integer
            Get
                Return _ForceFirstReleaseYear
            End Get
            Set(ByVal value As Integer)
                If (Not _ForceFirstReleaseYear.Equals(value)) Then
                    _ForceFirstReleaseYear = value
                    NotifyPropertyChanged("ForceFirstReleaseYear")
                End If
            End Set
        End Property
        Public Property ForceExternalReference() As String
            Get
                Return _ForceExternalReference
            End Get
            Set(ByVal value As String)
                If (_ForceExternalReference Is Nothing OrElse Not _ForceExternalReference.Equals(value)) Then
                    _ForceExternalReference = value
                    NotifyPropertyChanged("ForceExternalReference")
                End If
            End Set
        End Property
        Public Property ForceOriginalMediaLocation() As String
            Get
                Return _ForceOriginalMediaLocation
            End Get
            Set(ByVal value As String)
                ' Unlike the notifying properties above, this setter and the ones that follow
                ' raise no change notification, so bound views do not refresh when they change.
                _ForceOriginalMediaLocation = value
            End Set
        End Property
        Public Property ForceBackColor() As System.Windows.Media.Color?
            Get
                Return _ForceBackColor
            End Get
            Set(ByVal value As System.Windows.Media.Color?)
                _ForceBackColor = value
            End Set
        End Property
        Public Property ForceTextColor() As System.Windows.Media.Color?
            Get
                Return _ForceTextColor
            End Get
            Set(ByVal value As System.Windows.Media.Color?)
                _ForceTextColor = value
            End Set
        End Property
        Public Property ForceExtroOffsetFromMediaEnd() As TimeSpan?
            Get
                Return _ForceExtroOffsetFromMediaEnd
            End Get
            Set(ByVal value As TimeSpan?)
                _ForceExtroOffsetFromMediaEnd = value
            End Set
        End Property
        Public Property ForceItemScheduling() As Dictionary(Of Integer, MediaItemScheduling)
            Get
                Return _ForceItemScheduling
            End Get
            Set(ByVal value As Dictionary(Of Integer, MediaItemScheduling))
                ' The dictionary is stored as given, not copied, so later changes made by the
                ' caller are seen by the import.
                _ForceItemScheduling = value
            End Set
        End Property
        Public Property ForceSchedulingInhibited() As Boolean?
            Get
                Return _ForceSchedulingInhibited
            End Get
            Set(ByVal value As Boolean?)
                _ForceSchedulingInhibited = value
            End Set
        End Property

        Public Sub AddForceAttribute(ByVal stationAttr As StationAttribute)
            If (stationAttr IsNot Nothing) Then
                ' A station attribute is always forced at index 1. Adding two station attributes
                ' with the same station and type therefore overwrites the first one's number.
                AddForceAttribute(New ItemAttribute(stationAttr.StationId, stationAttr.AttributeType, 1, stationAttr.AttributeNumber))
            End If
        End Sub
        Public Sub AddForceAttribute(ByVal attr As ItemAttribute)
            If (attr IsNot Nothing) Then
                ' ForceAttributes stays Nothing until the first attribute is added, so readers
                ' must allow for Nothing.
                If (ForceAttributes Is Nothing) Then
                    ForceAttributes = New List(Of ItemAttribute)()
                End If
                ' An attribute is identified by station, type and index. A match is updated in
                ' place rather than added again, so the list never gains a second entry with the
                ' same key.
                Dim existing = ForceAttributes.Where(Function(x) x.StationId = attr.StationId And x.AttributeType = attr.AttributeType And x.AttributeIndex = attr.AttributeIndex).FirstOrDefault()
                If (existing Is Nothing) Then
                    ForceAttributes.Add(attr)
                    Return
                End If
                ' Only AttributeNumber is copied, so the existing object, and any reference to it,
                ' stays in the list.
                existing.AttributeNumber = attr.AttributeNumber
            End If
        End Sub

        Public Property ForceGenerateRemotePreviews() As Boolean
            Get
                Return _ForceGenerateRemotePreviews
            End Get
            Set(ByVal value As Boolean)
                If (Not _ForceGenerateRemotePreviews.Equals(value)) Then
                    _ForceGenerateRemotePreviews = value
                    NotifyPropertyChanged("ForceGenerateRemotePreviews")
                End If
            End Set
        End Property
    End Class

#Region "BaseClass ImportItemBase"
    Public MustInherit Class ImportItemBase
        ''' <summary>Hold the <b>import behaviour settings</b> for the media item being imported.</summary>
        Private _Settings As ImportFileSettings
        ''' <summary>Optional reference to a ProgressClass that is prepared to show the progress of this import.</summary>
        Public Progress As ProgressClass
        ''' <summary>Boolean property indicating whether to <b>write a HistoryData entry</b>. If the Params block is set to false, no history log will be written even if the passed History object is not null.</summary>
        Public WriteHistory As Boolean = True
        ''' <summary>Boolean property indicating whether to <b>preserve the last-modified date of the source file</b> when setting the last-modified date of the imported item. The default is to set the same date/time as the moment of import.</summary>
        Public PreserveLastModifiedDate As Boolean = False
        ''' <summary>If the ProgressClass is specified, this represents the Scan File Progress Item.</summary>
        Public ScanFileProgress As ProgressItem = Nothing
        ''' <summary>If the ProgressClass is specified, this represents the Import File Progress Item.</summary>
        Public ImportFileProgress As ProgressItem = Nothing
        ''' <summary>If the ProgressClass is specified, this represents the Post Import Actions Progress Item.</summary>
        Public PostImportActionsProgress As ProgressItem = Nothing
        ''' <summary>If the ProgressClass is specified, this represents the Create Peak File Progress Item.</summary>
        Public CreatePeakFileProgress As ProgressItem = Nothing
        ''' <summary>If the ProgressClass is specified, this represents the Generate Remote Previews Progress Item.</summary>
        Public GenerateRemotePreviewsProgress As ProgressItem = Nothing
        ''' <summary>Hold the <b>import behaviour settings</b> for the media item being imported.</summary>
        Public Property Settings As ImportFileSettings
            Get
                ' Created on first read, so Settings never returns Nothing.
                If (_Settings Is Nothing) Then
                    _Settings = New ImportFileSettings()
                End If

                Return _Settings
            End Get
            Set(value As ImportFileSettings)
                ' Assigning Nothing resets to default settings instead of storing Nothing.
                If (value Is Nothing) Then
                    value = New ImportFileSettings()
                End If
                _Settings = value
            End Set
        End Property
        ''' <summary>Method called when you call the CreateProgressContainer in the underlying database object. The operation is to pass in the database and setup all the requisite Progress Items.</summary>
        Public Overridable Sub PrepareProgress(ByVal database As MyriadDatabase, ByVal importFileName As String)
            ' The base adds nothing, so an import type that does not override this shows no
            ' progress steps.
            Return
        End Sub


    End Class

#End Region

#Region "Class ImportMediaFileParams"
    <Serializable>
    Partial Public Class ImportMediaFileParams
        Inherits ImportItemBase

        ''' <summary>
        ''' Each option is a single bit so options can be combined. SimpleImport, at 0, means no
        ''' option is set. Bit 0 and bit 5 are not assigned.
        ''' </summary>
        <Flags> Enum ImportFlags
            SimpleImport = 0
            PreventCallbacks = 1 << 14
            DeleteOriginal = 1 << 1
            ReadInformation = 1 << 2
            PromptToConvert = 1 << 3
            UseOriginalFormat = 1 << 4
            SetFileAttrTemporary = 1 << 6
            ForceAutoExtro = 1 << 7
            AutoTop = 1 << 8
        End Enum 'ImportFlags

        ''' <summary>
        ''' The delegate is excluded from serialized state, so a deserialized instance has no
        ''' validation delegate until one is assigned again.
        ''' </summary>
        <NonSerialized>
        Private _MediaWriteValidationDelegate As ImportMediaFileParams.MediaWriteValidation

        ''' <summary>
        ''' New() keeps ReadInformation as the starting value; the flags constructor overrides it.
        ''' </summary>
        Public Overridable Property Flags As ImportFlags = ImportMediaFileParams.ImportFlags.ReadInformation
        Public Property TrimStartTime As TimeSpan? = Nothing
        Public Property TrimEndTime As TimeSpan? = Nothing
        Public InformationFilename As String = "" ' eg. MediaInfo
        Friend InfoFromAlternateFile As Boolean = False
        Public Enum NormaliseModeOverrideEnum
            UseRangeDefault = -1
            Peak = 0
            Rms = 1
            ''' <summary>
            ''' Disabled sits at bit 16, well away from the Peak and Rms values.
            ''' </summary>
            Disabled = 1 << 16
        End Enum
        Public NormaliseModeOverride As ImportMediaFileParams.NormaliseModeOverrideEnum = NormaliseModeOverrideEnum.UseRangeDefault
        Public NormaliseOverridePercent As Single = -1
        Public IsHeaderOnlyImport As Boolean

        ''' <summary>Set to true to prevent writing the information to the Imported Media File.</summary>
        Public InhibitWriteToMediaFile As Boolean = False
        ''' <summary>Optional parameter to provide a fallback title, otherwise is taken from the filename.</summary>
        Public FallbackTitle As String = ""

        Public Delegate Sub MediaWriteValidation(ByVal item As MediaItem)

        Public Property MediaWriteValidationDelegate As ImportMediaFileParams.MediaWriteValidation
            Get
                Return _MediaWriteValidationDelegate
            End Get
            Set(ByVal value As ImportMediaFileParams.MediaWriteValidation)
                _MediaWriteValidationDelegate = value
            End Set
        End Property

        Sub New()
            MyBase.New()
        End Sub
        Sub New(flags As ImportFlags)
            MyBase.New()
            ' This replaces the whole flag set, including the ReadInformation default. Callers who
            ' want information read must include that flag themselves.
            Me.Flags = flags
        End Sub

        Public Overrides Sub PrepareProgress(ByVal database As MyriadDatabase, ByVal importFileName As String)
            ' No progress items are created unless both Progress and database are set. The
            ' ProgressItem fields then stay Nothing and must be checked before use.
            If (Not (Progress Is Nothing Or database Is Nothing)) Then
                If (importFileName = "") Then
                    importFileName = ""
                End If
                ' Items are added in the order the import runs through them, so this sequence is
                ' the order shown to the user.
                ScanFileProgress = New ProgressItem("Scanning media file")
                Progress.AddAction(Me.ScanFileProgress)
                ' VB treats a Nothing name as equal to "", and Path.GetFileName keeps only the
                ' final segment. For example, "C:\In\song.wav" shows as Importing 'song.wav', and
                ' an empty name shows as Importing ''.
                ImportFileProgress = New ProgressItem(String.Format("Importing '{0}'", Path.GetFileName(importFileName)))
                Progress.AddAction(Me.ImportFileProgress)
                Me.PostImportActionsProgress = New ProgressItem("Post import actions")
                Progress.AddAction(Me.PostImportActionsProgress)
                ' The waveform step is listed only when peak files are enabled and set to be
                ' created on import. Otherwise CreatePeakFileProgress keeps its previous value.
                If (database.DatabaseSettings.Media.PeakFilesEnabled And database.DatabaseSettings.Media.PeakFilesCreateOnImport) Then
                    CreatePeakFileProgress = New ProgressItem("Creating Waveform")
                    Progress.AddAction(Me.CreatePeakFileProgress)
                End If
                If (Settings.ForceGenerateRemotePreviews) Then
                    ' An item assigned before this call is reused, while the other items are
                    ' always replaced with new ones.
                    If (GenerateRemotePreviewsProgress Is Nothing) Then
                        GenerateRemotePreviewsProgress = New ProgressItem("Creating remote previews")
                    End If
                    Progress.AddAction(Me.GenerateRemotePreviewsProgress)
                End If
            End If
        End Sub

    End Class 'ImportMediaFileParams
#End Region

    Public Class ImportFileDetailsClass
        Public Filename As String
        Public Params As ImportItemBase
        Public MediaId As Integer
        Public Success As Boolean
        Public Skipped As Boolean
    End Class
    ''' <summary>Structure to hold the result of an import operation</summary>
    Public Structure ImportMediaFileResult
        ''' <summary>Import operation succeeded.</summary>
        Public Success As Boolean
        ''' <summary>If failed, this holds the failure reason.</summary>
        Public FailureReason As String
        Public MediaItem As MediaItem
        ''' <summary>Default constructor</summary>
        Sub New(ByVal success As Boolean, ByVal failReason As String)
            Me.Success = success
            Me.FailureReason = failReason
        End Sub
        ''' <summary>Constructor with Media Item</summary>
        Sub New(ByVal success As Boolean, ByVal failReason As String, ByVal item As MediaItem)
            Me.New(success, failReason)
            Me.MediaItem = item
        End Sub
        Public Overrides Function ToString() As String
            If (Success) Then
                Return "Success"
            Else
                ' A Nothing FailureReason prints as empty quotes. The default structure value
                ' therefore prints "Failed: ''".
                Return String.Format("Failed: '{0}'", If(FailureReason, ""))
            End If
        End Function

    End Structure

#End Region

#Region "Import/Export Transport File"

#Region "Class ImportTransportFileParams"
    Public Class ImportTransportFileParams
        Inherits ImportItemBase

        ''' <summary>
        ''' Names shared with ImportMediaFileParams.ImportFlags use the same bit values, so those
        ''' options keep their meaning if a numeric value is carried across.
        ''' </summary>
        <Flags> Enum ImportFlags
            StraightImport = 0
            PreventCallbacks = 1 << 14
            DeleteOriginal = 1 << 1
            PromptToConvert = 1 << 3
            SetFileAttrTemporary = 1 << 6
            AutoTop = 1 << 8
        End Enum 'ImportFlags

        Public Overridable Property Flags As ImportTransportFileParams.ImportFlags = ImportTransportFileParams.ImportFlags.StraightImport

        ''' <summary>Optional member to add a Progress Item to the Import Transport File operation, without affecting the signature of the PrepareProgress method.</summary>
        Friend CheckUnpackTransportFileProgress As ProgressItem = Nothing

        ''' <summary>Progress Item for the concluding tidying up process.</summary>
        Friend TidyingUpProgress As ProgressItem = Nothing
        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal flags As ImportTransportFileParams.ImportFlags)
            MyBase.New()
            Me.Flags = flags
        End Sub

        Public Overrides Sub PrepareProgress(ByVal database As MyriadDatabase, ByVal importFileName As String)
            If (Not (Progress Is Nothing Or database Is Nothing)) Then
                If (importFileName = "") Then
                    importFileName = ""
                End If
                ' The transport file is checked and unpacked before scanning, so this step is
                ' listed first and tidying up is listed last.
                CheckUnpackTransportFileProgress = New ProgressItem("Checking/unpacking transport file")
                Progress.AddAction(Me.CheckUnpackTransportFileProgress)
                ScanFileProgress = New ProgressItem("Scanning media file")
                Progress.AddAction(Me.ScanFileProgress)
                ImportFileProgress = New ProgressItem(String.Format("Importing '{0}'", Path.GetFileName(importFileName)))
                Progress.AddAction(Me.ImportFileProgress)
                Me.PostImportActionsProgress = New ProgressItem("Post import actions")
                Progress.AddAction(Me.PostImportActionsProgress)
                ' The same peak file condition as a media file import decides whether a waveform
                ' step is listed.
                If (database.DatabaseSettings.Media.PeakFilesEnabled And database.DatabaseSettings.Media.PeakFilesCreateOnImport) Then
                    CreatePeakFileProgress = New ProgressItem("Creating Waveform")
                    Progress.AddAction(Me.CreatePeakFileProgress)
                End If
                TidyingUpProgress = New ProgressItem("Tidying Up")
                Progress.AddAction(Me.TidyingUpProgress)
            End If
        End Sub

    End Class 'ImportTransportFileParams
#End Region

#End Region

    Public Class MediaStatisticsItem
        Public Property ItemType As MediaItemTypes
        Public Property Count As Integer
        Public Property TotalDuration As TimeSpan
        Public Sub New()
            MyBase.New()
        End Sub
    End Class
    Public Class MediaStatistics
        Public Property TotalItemCount As Integer
        Public Property TotalDuration As TimeSpan
        ''' <summary>
        ''' ItemTypes starts as Nothing and must be assigned before entries are added.
        ''' </summary>
        Public Property ItemTypes As Dictionary(Of MediaItemTypes, MyriadMedia.MediaStatisticsItem)
        Public Sub New()
            MyBase.New()
        End Sub
    End Class

#Region "Events Classes"
    ''' <summary>Base Class for MyriadMedia Event classes.</summary>
    <DataContract> Public MustInherit Class MyriadMediaEventArgsBase
        Inherits EventArgs
        ''' <summary>
        ''' Specifies the Action to take.
        ''' </summary>
        ''' <returns></returns>
        <DataMember(EmitDefaultValue:=False)> Public Property Action As ActionFlags
        <Flags> Enum ActionFlags
            WriteMediaItem
            ImportMediaFile
            ImportTransportFile
            ImportImageForMediaItem
            ExportMediaFile
            ExportTransportFile
            ImportMediaList
            ''' <summary>The event Is raised when the rotating playlist item at the top changes.</summary>
            RotatingItemNextToPlayChanged
            ''' <summary>The event Is raised when an item Is deleted.</summary>
            ItemDeleted
            ItemCopied
            ItemMoved
            ' The names the playout's code (007) gives these values, and the values only it uses.
            ItemEdited = WriteMediaItem
            RelatedItemSelected = 12
        End Enum
        ''' <summary>
        ''' Allows the subscribing method to specify the MediaId to be written.
        ''' </summary>
        ''' <returns></returns>
        <DataMember(EmitDefaultValue:=False)> Public Property MediaId As Long

        ''' <summary>Live examples - Operation to attend to: ParamString is the item to import or URL.</summary>
        <DataMember(EmitDefaultValue:=False)> Public Property ParamString As String
        ''' <summary>Example use: Property serves as Operation to attend to: ParamValue holds Key of playlist with rotating item that needs changing.</summary>
        <DataMember(EmitDefaultValue:=False)> Public Property ParamValue As Integer
        ''' <summary>Example use: Property serves as Operation to attend to: ParamValue holds Key of playlist with rotating item that needs changing.</summary>
        <DataMember(EmitDefaultValue:=False)> Public Property ParamObject As Object

        ReadOnly Property MediaItem As MediaItem
            Get
                ' This returns Nothing unless ParamObject holds a MediaItem or a subclass of it;
                ' any other payload is hidden from this property.
                If (TypeOf ParamObject Is MediaItem) Then
                    Return CType(ParamObject, MediaItem)
                Else
                    Return Nothing
                End If
            End Get
        End Property

        Public Sub New()
            MyBase.New()
        End Sub
        Public Sub New(ByVal newAction as ActionFlags)
            Action = newAction
        End Sub
        Public Sub New(ByVal id As Integer, ByVal newAction as ActionFlags)
            MediaId = id
            Action = newAction
        End Sub
        ''' <summary>
        ''' A Nothing destination is ignored. Cancel and Completed are not copied, and ParamObject
        ''' is assigned by reference, so both args share the same object.
        ''' </summary>
        Public Sub CloneInto(ByVal destination As MyriadMediaEventArgsBase)
            if (destination Is Nothing) then Exit Sub
            destination.MediaId = MediaId
            destination.Action = Action
            destination.ParamObject = ParamObject
            destination.ParamString = ParamString
            destination.ParamValue = ParamValue
        End Sub
    End Class
    ''' <summary>Args passed on MyriadMedia.PreviewAction event. Can be cancelled if appropriate.</summary>
    <DataContract> Public Class MyriadMediaPreviewActionEventArgs
        Inherits MyriadMediaEventArgsBase
        ''' <summary>
        ''' With EmitDefaultValue False, a False Cancel is omitted from serialized output, and a
        ''' reader sees the default False.
        ''' </summary>
        <DataMember(EmitDefaultValue:=False)> Public Property Cancel As Boolean
        Sub New(ByVal newAction as ActionFlags)
            MyBase.New(newAction)
        End Sub
        Public Sub New(ByVal id As Integer, ByVal newAction as ActionFlags)
            MyBase.New(id, newAction)
        End Sub
    End Class
    ''' <summary>Args passed on MyriadMedia.PostAction event. Cannot be cancelled at this point.</summary>
    <DataContract> Public Class MyriadMediaActionEventArgs
        Inherits MyriadMediaEventArgsBase
        <DataMember(EmitDefaultValue:=False)> Public Property Completed As Boolean
        Sub New(ByVal newAction as ActionFlags)
            MyBase.New(newAction)
            ' A post-action args object is marked completed unless a handler sets Completed to
            ' False.
            Me.Completed = True
        End Sub
        Public Sub New(ByVal id As Integer, ByVal newAction as ActionFlags)
            MyBase.New(id, newAction)
            Completed = True
        End Sub
        ''' <summary>
        ''' fromPreviewArgs must not be Nothing, because CloneInto is called on it. Completed is set
        ''' first and is not touched by the clone, so it ends up True.
        ''' </summary>
        Sub New(ByVal fromPreviewArgs As MyriadMediaPreviewActionEventArgs)
            Completed = True
            fromPreviewArgs.CloneInto(Me)
        End Sub
    End Class

#End Region

    ''' <summary>Holds the details of an itemCache item.</summary>
    Public Structure ReadItemCacheItem
        Public MediaItem As MediaItem
        Public CacheExpiryUtc As DateTime
        Sub New(ByVal item As MediaItem)
            Me.MediaItem = item
            ' The cached entry expires one second after construction. For example, an item cached
            ' at time t is stale from t plus 1 s.
            CacheExpiryUtc = DateTime.UtcNow.AddSeconds(1)
        End Sub
    End Structure
    ''' <summary>Class to hold the Multi-Threaded ReadItems -> Read request as well as the result.</summary>
    Private Class ReadItemsClass
        Public MediaId As Integer
        Public MediaItem As MediaItem
        Sub New(ByVal id As Integer)
            ' This constructor leaves MediaItem as Nothing.
            MyClass.MediaId = id
        End Sub
        Sub New(ByVal id As Integer, ByVal item As MediaItem)
            Me.MediaId = id
            Me.MediaItem = item
        End Sub
    End Class

    Public Class WriteMultipleFieldsClass
            Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

        Private _HasFirstReleaseYear As Boolean = False
        Private _FirstReleaseYear As Short = 0
        Private _HasISRC As Boolean = False
        Private _ISRC As String = ""

        Public Property HasFirstReleaseYear() As Boolean
            Get
                Return _HasFirstReleaseYear
            End Get
            Set(ByVal value As Boolean)
                If (Not _HasFirstReleaseYear.Equals(value)) Then
                    _HasFirstReleaseYear = value
                    NotifyPropertyChanged("HasFirstReleaseYear")
                    ' HasItemChanges is computed from this flag, so its listeners are told here as
                    ' well.
                    NotifyPropertyChanged("HasItemChanges")
                End If
            End Set
        End Property
        Public Property FirstReleaseYear() As Short
            Get
                Return _FirstReleaseYear
            End Get
            Set(ByVal value As Short)
                ' Assigning a positive year also turns HasFirstReleaseYear on, but a year of zero
                ' or less never turns it off. For example, setting 1999 and then 0 leaves
                ' HasFirstReleaseYear True with a year of 0.
                If (Not _FirstReleaseYear.Equals(value)) Then
                    _FirstReleaseYear = value
                    If (_FirstReleaseYear > 0) Then HasFirstReleaseYear = True
                    NotifyPropertyChanged("FirstReleaseYear")
                End If
            End Set
        End Property
        Public Property HasISRC() As Boolean
            Get
                Return _HasISRC
            End Get
            Set(ByVal value As Boolean)
                If (Not _HasISRC.Equals(value)) Then
                    _HasISRC = value
                    NotifyPropertyChanged("HasISRC")
                    ' HasCopyrightChanges is computed from this flag, so its listeners are told
                    ' here as well.
                    NotifyPropertyChanged("HasCopyrightChanges")
                End If
            End Set
        End Property
        Public Property ISRC() As String
            Get
                Return _ISRC
            End Get
            Set(ByVal value As String)
                If (_ISRC Is Nothing OrElse Not _ISRC.Equals(value)) Then
                    _ISRC = value
                    ' Under VB string comparison, Nothing compares equal to "", so only a
                    ' non-empty ISRC turns HasISRC on. Clearing the ISRC leaves the flag set.
                    If (_ISRC > "") Then HasISRC = True
                    NotifyPropertyChanged("ISRC")
                End If
            End Set
        End Property

        Public Overrides Function ToString() As String
            ' Each part begins with a space, and the result is empty when no field is flagged.
            Dim ret = ""
            If (HasFirstReleaseYear) Then
                ret &= " Year: " & FirstReleaseYear.ToString()
            End If
            If (HasISRC) Then
                ret &= " ISRC: " & If(ISRC, "")
            End If
            Return ret
        End Function

        ''' <summary>Test to see if there are any changes at all to the items in this class.</summary>
        ReadOnly Property HasItemChanges As Boolean
            Get
                ' Only the year flag counts here; an ISRC change is reported by
                ' HasCopyrightChanges instead.
                Return _HasFirstReleaseYear
            End Get
        End Property
        ''' <summary>Test to see if there are any changes at all to the Copyright items in this class.</summary>
        ReadOnly Property HasCopyrightChanges As Boolean
            Get
                Return _HasISRC
            End Get
        End Property
    End Class

    Public Class ReadItemStatusResult
        ''' <summary>record ID of media item.</summary>
        Public MediaId As Integer
        ''' <summary>the title of the Media item.</summary>
        Public ItemTitle As String
        ''' <summary>status of media item.</summary>
        Public ItemStatus As MediaItem.ItemStatusFlags
        ''' <summary>status reference of media item.</summary>
        Public ItemStatusReference As String
        ''' <summary>TotalLength of media item.</summary>
        Public TotalLength As TimeSpan
    End Class

    Public Class ImportMediaListParams
        Inherits ImportItemBase

        Public Items As MediaList
        Public HookMode As Boolean
        ''' <summary>If Hook mode active, don't show progress bars etc. and call WriteMediaItem to avoid UI elements being displayed by the Import Media File routine.</summary>
        Public SilentMode As Boolean
        ''' <summary>Optional - Set the temporary attribute on imported items. Only used on Hook mode case for now.</summary>
        Public SetFileTemporaryAttribute As Boolean
        ''' <summary>Optional property - Title to be applied to the List Item.</summary>
        Public ItemTitleOverride As String = ""
        ''' <summary>Optional property - List Item Description.</summary>
        Public ItemDescriptionOverride As String = ""
        ''' <summary>Set by the Import Media List method to the resulting imported Media Item.</summary>
        Public ResultingMediaItem As MediaItem
    End Class
    Partial Public Class ExportFileParams
        Public Progress As ProgressClass
        Public AudioFormat As AudioFormat

    End Class

#End Region

End Class
