Imports System.Collections.Generic
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Drawing
Imports System.IO
Imports System.Security.Cryptography
Imports System.Windows
Imports GaldeLio.Common5
Imports GaldeLio.Multimedia5.Multimedia5Shared
Imports GaldeLio.MyriadCore5
Imports GaldeLio.SmoothStream5
Imports TagLib

Partial Public Class MediaItem
    Implements INotifyPropertyChanged

#Region "Class events, enumerations, storage & initialization"

    Public Delegate Sub CopyrightPropertyChangedEventHandler(sender As Object, e As PropertyChangedEventArgs)
    Public Delegate Sub CustomFieldsPropertyChangedEventHandler(sender As Object, e As NotifyCollectionChangedEventArgs)
    Public Delegate Sub LoopsPropertyChangedEventHandler(sender As Object, e As NotifyCollectionChangedEventArgs)
    Public Delegate Sub MediaTimingPropertyChangedEventEventHandler(sender As MediaTiming, e As PropertyChangedEventArgs)
    Public Delegate Sub NotesPropertyChangedEventHandler(sender As Object, e As NotifyCollectionChangedEventArgs)

    ''' <summary>
    ''' This enum is not marked Flags, so its values 0, 1, 8 and 16 are compared as whole values.
    ''' </summary>
    Public Enum ReadFromFileResultEnum
        Failed = 0
        BasicOnly = 1
        SimpleMetadata = 1 << 3
        AdvancedMetadata = 1 << 4
        ' Thresholds the chunk readers compare with: below them a chunk may still add its tags.
        SimpleTags = SimpleMetadata
        ExtendedTags = AdvancedMetadata
    End Enum

    Public Enum BoundItemPositionEnum
        Before = -1
        None
        After
        ' The names the playout's code (007) gives these values, and the values only it uses.
        AtBeginning = Before
        AtEnd = After
    End Enum


    <Flags>
    Public Enum AdditionalInfoEnum
        None = 0
        HasNotes = 1 << 2
        FullNotes = 1 << 3
        FirstImage = 1 << 4
        AllImages = 1 << 5
        Copyright = 1 << 6
        CustomFields = 1 << 7
        FullAttributes = 1 << 8
        FirstReleaseYear = 1 << 9
        Album = 1 << 10
        AllDates = 1 << 11
        ItemScheduling = 1 << 12
        PerStationAllAttributes = 1 << 13
        FirstCategory = 1 << 14

        ''' <summary>
        ''' ExtraFields has the same value as PerStationAllAttributes, so a flag test for either one
        ''' is true whenever the other is set.
        ''' </summary>
        ExtraFields = 1 << 13
        ''' <summary>The database reads and writes the item's original media location.</summary>
        OriginalMediaLocation = 1 << 0
        ''' <summary>Read on its own for a database export: the revision and the audio format.</summary>
        DatabaseExport = 1 << 1
        ''' <summary>
        ''' Full sets bits 0 to 15, which covers every flag above as well as bit 15, which has no
        ''' name.
        ''' </summary>
        Full = &HFFFF
        ''' <summary>
        ''' A media search joins the notes (as MN) so it can match their text. Outside Full, since
        ''' the join repeats an item once per note.
        ''' </summary>
        LoadMNNotes = 1 << 16
        ' The names the playout's code (007) gives these values, and the values only it uses.
        All = Full
        Notes = HasNotes Or FullNotes
        Attributes = FullAttributes
        BoundMediaId = 1 << 19
        FileLocations = 1 << 20
        Markers = 1 << 25
        RelatedFlattened = 1 << 27
    End Enum

    <Flags>
    Public Enum ItemStatusFlags
        Normal = &H0 'Item available for schedule, and playlist
        <Description("Reserved for Import")>
        ReservedForImport = &H101 'Reserved for import
        <Description("Reserved for Recording")>
        ReservedForRecording = &H102  'Reserved for recording
    End Enum

    Public Enum MediaEndingEnum
        <Description("Non-specific")>
        NonSpecific = 0
        <Description("Ends")>
        Ends = &H1
        <Description("Fades")>
        Fades = &H2
        <Description("Sustain")>
        Sustain = &H4
        <Description("Slow fade")>
        SlowFade = &H8
        ' The names the playout's code (007) gives these values, and the values only it uses.
        Fade = Fades
        SmxFade = &H20
        SoftSegue = &H40
        Segue = &H80
        AtHour = &H100
        AtMinute = &H200
    End Enum


#End Region

#Region "Methods"

#End Region

#Region "Media metadata access"

#Region "Library-Level Categories"

#End Region


#End Region

End Class
