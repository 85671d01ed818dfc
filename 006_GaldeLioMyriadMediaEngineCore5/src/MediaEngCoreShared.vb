Imports GaldeLio.Common5
Imports System.IO
Imports System.Text.RegularExpressions

Public Class MediaEngCoreShared

    ' Shared code for Myriad's Media Engine
    ' Consists of:
    '   o mainly static classes (ie. NOT requiring instancing)
    '   o constants, enumerations, delegates (and their event variables)
    '   o properties and methods

    ' Notes:
    '   o code here CAN use code in the Common EXCEPT in events (see above), enumerations (see above) and code that USES the above (since this code may be across the net, 
    '     we can't use it)

    '   o code can also use any other Shared code in the Media Engine, even in the events etc. listed above.

    ' ############################################################################
    ' ### Constants

    ' azure app center
    Public Const MYRIADPLAYOUT5_APPCENTER_APPID As String = "YOUR_APPCENTER_APP_ID"

    ' Azure insights
    Public Const MYRIADPLAYOUT5_APPINSIGHTS_ID As String = "YOUR_APPINSIGHTS_ID"

    ' Core engine sections
    Public Const MAXIMUM_NUMBER_PLAYERS As Integer = 32
    Public Const MAXIMUM_MEDIAITEM_NUMBER As Integer = 99999999
    Public Const FAVOURITES_NUMBER_PER_SET As Integer = 400
    Public Const LOG_DATE_BASE As Integer = 36525

    ' media items
    Public Const ITEM_PREEXTRO_FIRSTSTAGE As Integer = 10
    Public Const ITEM_PREEXTRO_SECONDSTAGE As Integer = 5
    Public Const MEDIALIST_OVERLAP_SECS As Single = 0.25

    ' Special Media IDs
    ' These occur when media going over the wire is not resolved to actual media iD, and are parsed when presented to the player system
    Public Const MEDIALIST_MEDIAID As Integer = -1
    Public Const MEDIALIST_PAUSE_MEDIAID As Integer = -2
    Public Const MEDIALIST_PAUSE_REFERENCE As String = "<PAUSE>"
    Public Const MEDIALIST_PAUSE_CAPTION As String = "(Pause)"
    Public Const MEDIALIST_CLIP_MEDIAID As Integer = -3
    Public Const MEDIALIST_CLIP_REFERENCE As String = "<CLIP>"
    Public Const MEDIALIST_CLIP_CAPTION As String = "(Clip)"
    Public Const MEDIALIST_FALLBACKLIST_MEDIAID As Integer = -99

    ' Load Control
    ' Messages
    Public Const NEW_RECORDING_MESSAGE As String = "Recording"
    Public Const NEW_EDITING_MESSAGE As String = "Editing"

    ' splitters
    Public Const SPLITS_NUMBER_RANGES As Integer = 20
    Public Const SPLITS_NUMBER_GROUPS_PER_RANGE As Integer = 20
    ''' <summary>
    ''' Must equal SPLITS_NUMBER_RANGES times SPLITS_NUMBER_GROUPS_PER_RANGE (20 x 20 = 400);
    ''' change all three together.
    ''' </summary>
    Public Const SPLITS_NUMBER_GROUPS As Integer = 400 ' SPLITS_NUMBER_RANGES * SPLITS_NUMBER_GROUPS_PER_RANGE

    ' media cues
    Public Const MEDIA_CUE_DELAY As Single = 0.5

    ' Network
    ' Control
    Public Const OCP_NET_CONTROL_BASE As Integer = 6900

    Public Const OCP_MAX_NUMBER_PORTS As Int16 = 20

    Public Const MYRIAD_NETWORK4_DEFAULT_CONTROL_PORT As Integer = 6969


    ' ############################################################################
    ' ### Enumerations


    ' Myriad interface media engine enumerations
    Public Enum LoggingLevelEnum
        Basic = 0
        Full = 10 ' Same as DebugMode.Full
        ' The names the playout's code (007) gives these values, and the values only it uses.
        Off = -1
    End Enum

#Region "Media Player"

    Public Enum PlayMediaSourceEnum
        Unknown = 0
        MediaWall = 1
        MediaLibrary = 2
        Favourites = 3
        LogView = 4
        Qae = 5
        Player = 6
        Command = 7
        Remote = 8
        Hardware = 9
        ClockAutoPlay = 10
        Splits = 11
        DragAndDrop = 12
        MediaGrid = 13
        MediaLibraryGrid = 14
        OnScreen = 15
        Preview = 16
    End Enum

#End Region


    ' ############################################################################
    ' Static classes


    ' The reason for this is to ensure that the singleton instance is alwasy amd only instantiated when we want to use it
    Private Shared ReadOnly _AppLog As New AppLog


    ' ############################################################################
    ' Static classes


    ' Debug & error reporting
    Public Shared Sub SetDebugMode(customFilePart As String, debugMode As DebugMode)
        ' called at startup to initialise Myriad debug before anything else; subsequent re-calls just change the dbug mode on the fly
        ' NOTE : CALLING THIS CLEARS THE LOCK FLAG, SO ANY DEBUG FILES CREATED ARE OVERWRITTEN
        If debugMode = GaldeLio.Common5.DebugMode.Off Then
            ___BRDebug.DebugMode = GaldeLio.Common5.DebugMode.Off
        Else
            ' set up debug cache and file
            Call BRDebug.InitDebug(customFilePart, Nothing, debugMode)
            ' report start in the debug file ONLY
            Call BRDebug.Append("Myriad Media Engine Debug Initialised", GaldeLio.Common5.DebugMode.Normal, DebugIndent.None)
        End If
    End Sub


    ''' <summary>
    ''' These override checks must stay in the same order as in GetMyriadItemTypeFromMediaItem.
    ''' This function reports only the cases where that function would not just return the
    ''' item's own type.
    ''' </summary>
    Public Shared Function GetMyriadItemTypeOverrideFromMediaItem(mediaItem As MediaItem) As MyriadItemTypes?
        ' Mimics GetMyriadItemTypeFromMediaItem including overrides, but returning NULL if there is no override; this lets us move all smart type resolving into one routine after any overrides
        If mediaItem Is Nothing Then Return Nothing
        With mediaItem
            ' check special flags first
            If .EffectiveContentType = MediaItem.ContentTypesEnum.Command Then
                Return MyriadItemTypes.Command
            ElseIf .EffectiveContentType = MediaItem.ContentTypesEnum.SplitGroup Then
                ' if we're a split group then fine we are, regardless of what happens below
                Return MyriadItemTypes.SplitGroup
            ElseIf .ItemType = MediaItemTypes.VoiceLink Then
                ' same for voicelinks!
                Return MyriadItemTypes.VoiceLink
            End If
            ' set up the actual type from the media item type
            Select Case .TotalLength
                Case < TimeSpan.Zero
                    ' negatives are clip points and not supported
                    Return Nothing
                Case = TimeSpan.Zero
                    ' if script or text block with no duration, special handling
                    If .Notes.Where(Function(n) n.NoteType = NoteType.NotesTypeEnum.Presenter).Count > 0 Then
                        Return MyriadItemTypes.Script
                    ElseIf .Notes.Where(Function(n) n.NoteType = NoteType.NotesTypeEnum.SocialMediaShort Or n.NoteType = NoteType.NotesTypeEnum.SocialMediaShort).Count > 0 Then
                        Return MyriadItemTypes.Social
                    ElseIf .HasNotes Then
                        Return MyriadItemTypes.Script
                    Else
                        ' otherwise leave as applicable empty type (below)
                        Return Nothing
                    End If
                Case Else
                    ' otherwise leave as applicable empty type (below)
                    Return Nothing
            End Select
        End With
    End Function

    ''' <summary>
    ''' Never returns Nothing. A missing item gives Empty, and a negative length gives
    ''' BasicMediaItem where the override version returns Nothing.
    ''' </summary>
    Public Shared Function GetMyriadItemTypeFromMediaItem(mediaItem As MediaItem) As MyriadItemTypes
        ' Takes details of any applicable media item and resolves it to the relevant MyriadItemTypes type
        If mediaItem Is Nothing Then Return MyriadItemTypes.Empty
        With mediaItem
            ' check overrides first
            If .EffectiveContentType = MediaItem.ContentTypesEnum.Command Then
                Return MyriadItemTypes.Command
            ElseIf .EffectiveContentType = MediaItem.ContentTypesEnum.SplitGroup Then
                ' if we're a split group then fine we are, regardless of what happens below
                Return MyriadItemTypes.SplitGroup
            ElseIf .ItemType = MediaItemTypes.VoiceLink Then
                ' same for voicelinks!
                Return MyriadItemTypes.VoiceLink
            End If
            ' set up the actual type from the media item type
            Select Case .TotalLength
                Case < TimeSpan.Zero
                    ' negatives are clip points and not supported
                    Return MyriadItemTypes.BasicMediaItem
                Case = TimeSpan.Zero
                    ' if script or text block with no duration, special handling
                    If .Notes.Where(Function(n) n.NoteType = NoteType.NotesTypeEnum.Presenter).Count > 0 Then
                        Return MyriadItemTypes.Script
                    ElseIf .Notes.Where(Function(n) n.NoteType = NoteType.NotesTypeEnum.SocialMediaShort Or n.NoteType = NoteType.NotesTypeEnum.SocialMediaShort).Count > 0 Then
                        Return MyriadItemTypes.Social
                    ElseIf .HasNotes Then
                        Return MyriadItemTypes.Script
                    Else
                        ' otherwise leave as actual type
                        Return .ItemType
                    End If
                ' Any positive length keeps the item's own type, whatever notes it carries.
                Case Else
                    ' otherwise leave as actual type
                    Return .ItemType
            End Select
        End With
    End Function


    ''' <summary>
    ''' The fourth form of every name here lowercases to an alias that ParseItemType accepts, so
    ''' text written in that form reads back as the same type. Keep both lists in step when
    ''' adding a type. The shorter forms do not all read back: "Scr." parses as Empty.
    ''' </summary>
    Public Shared Function GetItemTypeName(itemType As MyriadItemTypes, descriptionType As ItemDescriptionTypeEnum) As String
        Select Case itemType
            Case MyriadItemTypes.Empty
                ' Choose is 1-based, so the enum value is shifted by one to pick among the
                ' four forms. A value outside 0 to 3 makes Choose return Nothing instead of
                ' text.
                Return Choose(descriptionType + 1, "", "", "", "empty")
            Case MyriadItemTypes.AbsoluteTime
                Return Choose(descriptionType + 1, "Time", "Ab. Time", "Absolute time", "time")
            Case MyriadItemTypes.SoftTime
                Return Choose(descriptionType + 1, "Soft", "Sft. Time", "Soft time", "soft")
            Case MyriadItemTypes.ResetTime
                Return Choose(descriptionType + 1, "Reset", "Res. Time", "Reset time", "reset")
            Case MyriadItemTypes.BasicMediaItem
                Return Choose(descriptionType + 1, "Media", "Media", "Media item", "media")
            Case MyriadItemTypes.Link
                Return Choose(descriptionType + 1, "Link", "Link", "Link", "link")
            Case MyriadItemTypes.Advert
                Return Choose(descriptionType + 1, "Ad", "Advert", "Advert break", "advert")
            Case MyriadItemTypes.NewsStory
                Return Choose(descriptionType + 1, "News", "News Story", "News story", "news")
            Case MyriadItemTypes.NewsMedia
                Return Choose(descriptionType + 1, "NewsMed", "News Media", "News media", "newsMedia")
            Case MyriadItemTypes.NewsBulletin
                Return Choose(descriptionType + 1, "Bul.", "Bulletin", "News bulletin", "newsBulletin")
            Case MyriadItemTypes.Hardware
                Return Choose(descriptionType + 1, "Hdwr", "Hardware", "Hardware", "hardware")
            Case MyriadItemTypes.Clock
                Return Choose(descriptionType + 1, "Clock", "Clock", "Clock", "clock")
            Case MyriadItemTypes.ClockRule
                Return Choose(descriptionType + 1, "Rule", "Clock Rules", "Clock rules", "clockRules")
            Case MyriadItemTypes.Song
                Return Choose(descriptionType + 1, "Song", "Song", "Song", "song")

            Case MyriadItemTypes.Script
                Return Choose(descriptionType + 1, "Scr.", "Script", "Script", "script")
            Case MyriadItemTypes.VoiceLink
                Return Choose(descriptionType + 1, "Voice", "Voice Link", "Voice link", "voiceLink")
            Case MyriadItemTypes.Command
                Return Choose(descriptionType + 1, "Cmd", "Command", "Command", "command")
            Case MyriadItemTypes.Social
                Return Choose(descriptionType + 1, "Social", "Social", "Social", "social")
            Case MyriadItemTypes.AutoHook
                Return Choose(descriptionType + 1, "Hook", "AutoHook", "AutoHook", "autoHook")
            Case MyriadItemTypes.SplitAdvert
                Return Choose(descriptionType + 1, "S.Ad", "Spl. Advert", "Split advert", "splitAdvert")
            Case MyriadItemTypes.SplitGroup
                Return Choose(descriptionType + 1, "S.Gr", "Spl. Group", "Split group", "splitCartGroup")
            Case MyriadItemTypes.HourStart
                Return Choose(descriptionType + 1, "H-St", "HourStart", "Hour start", "hourStart")
            Case Else
                ' Unknown values show their number, so a value of 99 gives "?99?" in three of
                ' the four forms.
                Return Choose(descriptionType + 1, "?" & itemType & "?", "<Unknown>:" & itemType, "?" & itemType & "?", "?" & itemType & "?")
        End Select
    End Function

    ' ReSharper disable once FunctionComplexityOverflow
    ' We are aware this function is hugely complex, and it wouldn't happen if we weren't parsing text from multiple sources.
    Public Shared Function ParseItemType(newValue As String) As MyriadItemTypes
        ' Matching is on the lower-cased text, so case does not matter but surrounding spaces
        ' do. newValue must not be Nothing. Any text not listed maps to Empty.
        Select Case newValue.ToLower
            Case "time", "ab. time", "absolutetime"
                Return MyriadItemTypes.AbsoluteTime
            Case "soft", "sft. time", "softtime", "soft time"
                Return MyriadItemTypes.SoftTime
            Case "reset", "res. time", "reset time"
                Return MyriadItemTypes.ResetTime
            Case "cart", "hditem", "mediaitem", "audio", "media", "video", "stream"
                Return MyriadItemTypes.BasicMediaItem
            Case "link", "random link", "jingle", "sweeper"
                Return MyriadItemTypes.Link
            Case "advert", "ad", "ad. break", "spot"
                Return MyriadItemTypes.Advert
            Case "news", "newsstory", "news story"
                Return MyriadItemTypes.NewsStory
            Case "newsaud", "newsaudio", "news audio", "newsmed", "newsmedia", "news media"
                Return MyriadItemTypes.NewsMedia
            Case "bul.", "bulletin", "news bulletin", "newsbulletin"
                Return MyriadItemTypes.NewsBulletin
            Case "hdwr", "hardware"
                Return MyriadItemTypes.Hardware
            Case "rule", "rul", "showrule", "showrules", "show rules", "clockrule", "clockrules", "clock rule", "clock rules"
                Return MyriadItemTypes.ClockRule
            Case "clock", "clk"
                Return MyriadItemTypes.Clock
            Case "song", "music"
                Return MyriadItemTypes.Song
            Case "script", "text"
                Return MyriadItemTypes.Script
            Case "vc", "voicelink", "voice link"
                Return MyriadItemTypes.VoiceLink
            Case "cmd", "command"
                Return MyriadItemTypes.Command
            Case "social", "twitter", "facebook"
                Return MyriadItemTypes.Social
            Case "hook", "autohook", "auto-hook"
                Return MyriadItemTypes.AutoHook
            Case "s.ad", "splitadvert"
                Return MyriadItemTypes.SplitAdvert
            Case "s.gr", "splitcartgroup", "spl. group"
                Return MyriadItemTypes.SplitGroup
            Case "h-st", "hourstart", "hour start"
                Return MyriadItemTypes.HourStart
            Case Else
                Return MyriadItemTypes.Empty
        End Select
    End Function

    Public Shared Function IsMyriadTypePlayable(itemType As MyriadItemTypes, includeSplitItems As Boolean) As Boolean
        ' returns true if the specified item type is 'playable' - ie, it ends up as a MediaItem to be played eventually (and can be fed to the player system)

        ' NOTES
        ' clocks are STILL ALWAYS playable even though they are not pure 'media', they are still a standard player item with two playing hardware contents
        ' rules are NOT playable - they must be converted to a playable item (see the Smart Timeline code in the Hubs module)
        ' splits are only playable if split playback is enabled
        Select Case itemType
            ' Clocks count as playable here, but not as sweepable or as a media item.
            Case MyriadItemTypes.Clock
                Return True
            Case MyriadItemTypes.BasicMediaItem, MyriadItemTypes.ChildClockedMediaItem, MyriadItemTypes.NetStreamMediaItem, MyriadItemTypes.Link, MyriadItemTypes.Advert, MyriadItemTypes.Song, MyriadItemTypes.VoiceLink, MyriadItemTypes.AutoHook
                Return True
            ' Split items depend on the caller's flag here, whereas both sweep checks always
            ' accept them.
            Case MyriadItemTypes.SplitGroup, MyriadItemTypes.SplitAdvert
                Return includeSplitItems
            Case Else
                Return False
        End Select
    End Function

    Public Shared Function IsMyriadTypeSweepableOver(itemType As MyriadItemTypes) As Boolean
        ' returns true if the specified item types play out to completion, so they can be sweep-faded
        ' news, antrims and breaks never do so and so cannot be done
        ' clocks play to completion but are not sweepable
        ' netstream MediaItems ARE sweepable here since the handling and playout parts are different, and - we think at the mo - should be treated the same


        Select Case itemType
            ' Same set as IsMyriadTypeSweepable. This one asks about the item being faded
            ' over, the other about the item faded into, so the two can be changed apart.
            Case MyriadItemTypes.BasicMediaItem, MyriadItemTypes.ChildClockedMediaItem, MyriadItemTypes.NetStreamMediaItem, MyriadItemTypes.Link, MyriadItemTypes.Advert, MyriadItemTypes.Song, MyriadItemTypes.VoiceLink, MyriadItemTypes.AutoHook
                Return True
            Case MyriadItemTypes.SplitGroup, MyriadItemTypes.SplitAdvert
                Return True
            Case Else
                Return False
        End Select
    End Function

    Public Shared Function IsMyriadTypeMediaItem(itemType As MyriadItemTypes) As Boolean
        ' returns true if the specified item type is AUDIO, REGARDLESS OF WHETHER IT HAS ITS OWN CLOCK (ie. is a ChildClockedMediaItem and not able to be played directly
        '   * returns FALSE for anything that is Not A Hardware type
        Select Case itemType
            Case MyriadItemTypes.BasicMediaItem, MyriadItemTypes.ChildClockedMediaItem, MyriadItemTypes.NetStreamMediaItem ' INCLUDES CHILD CLOCKED STUFF!
                Return True
            Case MyriadItemTypes.Link, MyriadItemTypes.Advert, MyriadItemTypes.Song
                Return True
            Case MyriadItemTypes.VoiceLink ' NOT ChildClockedMediaItem
                Return True
            Case MyriadItemTypes.AutoHook ' NOT ChildClockedMediaItem
                Return True

                ' and all the non-audio types
            Case MyriadItemTypes.SplitGroup
                Return False
            Case MyriadItemTypes.SplitAdvert
                Return False
            Case Else
                Return False
        End Select
    End Function


    Public Shared Function IsMyriadTypeSweepable(itemType As MyriadItemTypes) As Boolean
        ' In a media item, we can elect to overlap fade into this item, thus it can be a fade-over in its own right
        ' netstream likewise

        Select Case itemType
            Case MyriadItemTypes.BasicMediaItem, MyriadItemTypes.ChildClockedMediaItem, MyriadItemTypes.NetStreamMediaItem
                Return True
            Case MyriadItemTypes.Link, MyriadItemTypes.Advert, MyriadItemTypes.Song
                Return True
            Case MyriadItemTypes.VoiceLink
                Return True
            Case MyriadItemTypes.AutoHook
                Return True
            Case MyriadItemTypes.SplitGroup, MyriadItemTypes.SplitAdvert
                Return True
            Case Else
                Return False
        End Select
    End Function

    Public Shared Function GetItemTypeSubTitleCaption(itemType As MyriadItemTypes) As String
        ' returns the field caption for additional information that MUST be displayed for the specified item type
        ' implemented in this way to make adding future types (if the UI is already built!) as easy as possible

        Select Case itemType
            Case MyriadItemTypes.Song
                Return "Artists"

            Case Else
                Return "Other Info"
        End Select
    End Function

    ''' <summary>
    ''' Never returns Nothing; empty or whitespace-only input gives an empty list.
    ''' </summary>
    Public Shared Function SmartProcessArtistNameString(artistNameString As String) As List(Of String)
        ' returns a basic list of strings representing the input string seperated into each artist name.
        ' has NO SPECIAL KNOWLEDGE OF BAND NAMES OR SIMILAR NONSENSE, just splits all instances of seperators and commas
        Dim retList As New List(Of String)

        ' 3k+ special - catch nulls
        If String.IsNullOrWhiteSpace(artistNameString) Then Return retList

        ' Each part before a separator goes back through this function with the whole list,
        ' while the rest goes on to the later separators. Example: " A feat. B & C " cuts at "
        ' feat. " to give A and leave "B & C". " & " then gives B, and C is added at the end,
        ' so the result is A, B, C.
        Dim seperators As String() = {" featuring ", " feat. ", " feat ", " ft ", " ft. ", " and ", " & ", " starring ", " vs. ", " vs ", " with ", "/", ","}

        ' pad string start and end with spaces just to ensure clean seperator finding
        Dim workingString As String = " " & artistNameString & " "

        ' for each in seperators, remove the instances one at a time
        For Each subSeperator In seperators
            If workingString.Length = 0 Then Exit For

            ' find the first instance of this seperator (case insensitive)
            Dim instanceIndex As Integer = workingString.IndexOf(subSeperator, StringComparison.CurrentCultureIgnoreCase)

            ' and remove instances consecutively
            While instanceIndex >= 0

                ' recurse-process the FIRST part of the string as before
                Dim processedList As List(Of String) = SmartProcessArtistNameString(workingString.Substring(0, instanceIndex).Trim)
                ' The recursive call always gets text shorter than the working string, because
                ' at least one separator character was cut off, so the recursion ends.
                ' Whitespace-only parts come back as an empty list and add nothing.
                If processedList IsNot Nothing AndAlso processedList.Count > 0 Then
                    retList.AddRange(processedList)
                End If

                ' AND...

                ' if we are at the end...
                If instanceIndex >= workingString.Length - 1 Then
                    Exit While
                End If

                ' remove the current seperator from the working string and continue if any more remain
                Dim tempWorkingIndex As Integer = instanceIndex + subSeperator.Length
                If tempWorkingIndex >= workingString.Length Then
                    ' (this can't happen NORMALLY but does if the sep match is 1 key and string spaces are overwritten by weird chars)
                    Exit While
                End If
                ' The trim strips the padding added above. Separators that start with a space
                ' can then no longer match at the very start of what remains.
                workingString = workingString.Substring(tempWorkingIndex).Trim

                ' Searches again only for the same separator; other separators in the
                ' remainder are handled by later passes of the For loop.
                instanceIndex = workingString.IndexOf(subSeperator, StringComparison.CurrentCultureIgnoreCase)
            End While
        Next

        ' add any remaining partial string (the whole thing if there were no separators)
        If workingString.Trim > "" Then
            ' Comparing with "" is true for any non-empty text, so whatever follows the last
            ' separator becomes the final name.
            retList.Add(workingString.Trim)
        End If

        Return retList
    End Function

    Public Shared Function GetMyriadLocalFilesDirectory(profileName As String) As String
        ' returns the full LOCAL directory path where Myriad 5 media files on this machine are located
        Return GetLocalFilesDirectory(profileName) & "\Myriad v5"
    End Function

    ''' <summary>
    ''' Returns "" both when reading the drives fails and when no fixed drive is readable, so
    ''' callers must handle an empty path.
    ''' </summary>
    Public Shared Function FindDataLocation(silentMode As Boolean) As String
        Try
            ' loop hard drives and determine which has the largest size
            Dim driveList As List(Of DriveInfo) = DriveInfo.GetDrives.Where(Function(d) d.DriveType = DriveType.Fixed).ToList

            ' find any failures (drives which are fixed but aren't present, like the SD card slot)
            ' just looking at the total size forces this error to happen, we don't then need to try and read it in the next part

            For Each drive As DriveInfo In driveList.ToList
                ' The loop walks a copy of the list, so removing from driveList inside it does
                ' not break the enumeration.
                Try
                    ' Reading TotalSize throws for a drive that is not ready. This is how
                    ' absent drives are dropped before the sort below reads TotalSize again.
                    Dim size As Long = drive.TotalSize
                Catch ex As Exception
                    ' catch errors if this isn't readable (drive not present) and remove it so we don't bother trying again later
                    driveList.Remove(drive)
                End Try
            Next

            If driveList IsNot Nothing Then

                ' return the biggest drive folder location
                Dim biggestDrive As DriveInfo = driveList.OrderByDescending(Function(d) d.TotalSize).FirstOrDefault
                If biggestDrive IsNot Nothing Then
                    ' A drive named "D:\" gives "D:\Myriad\Data".
                    Return Path.Combine(biggestDrive.Name, "Myriad", "Data")
                End If
            End If

        Catch ex As Exception
            BRDebug.ReportError("reading the drives to determine the best location for Myriad's files", ex, silentMode)
        End Try

        ' otherwise return the default
        Return ""
    End Function

    Public Shared ReadOnly Property AppLog() As AppLog
        Get
            Return _AppLog
        End Get
    End Property


    ''' <summary>
    ''' IsRotatingItem comes from the parent's ContentType, not its EffectiveContentType. It is
    ''' set only when at least one item was resolved.
    ''' </summary>
    Public Shared Function ResolveActualMediaToPlay(item As MediaItem, validForDateTimeUtc As DateTime?, randomGeneratorSeed As Integer) As ResolveActualMediaToPlayResults

        ' new fn to replace the ugly, messy, complex and horrid GetItemToPlay code in the hubs code
        ' takes a MediaItem which MUST be playable AND NOT CLOCKED

        ' converts it to an actual item to play and returns it in the result struct, along with
        ' information on the item.  This can be a MediaList or said media item that may or may not be playable
        ' if a selection is required (cases #3, 4)

        ' possible results
        ' 1. media item has no resolvable contents (has list items but none of them are currently playable)
        ' 2. media item has no sub items
        ' 3. media item is a media list which has media available
        ' 4. media item is a random or weighted list which has media available
        ' 5. media item is any one of 1, 2, 3 or 4, AND is actually the media presenter for the referenced media


        Dim retVal As New ResolveActualMediaToPlayResults

        ' safety
        If item Is Nothing Then Return retVal

        With item

            ' init the random generator if required
            Dim randomGenerator As Random
            ' Zero asks for a time-seeded generator. Any other seed makes the random and
            ' weighted choices repeat the same way for the same seed.
            If randomGeneratorSeed = 0 Then
                randomGenerator = New Random
            Else
                ' init rotation random generator with the specified seed
                randomGenerator = New Random(randomGeneratorSeed)
            End If

            ' GET THE LIST OF ACTUAL CONTENTS THAT WE NEED TO PLAY
            ' this sorts out situations like media presenters and nested media lists that might reference other media lists.  It NOW sorts out rotations of media current times (personal folders)

            Dim itemsToPlay As MediaItems = .GetSelfAndRelatedAsFlattened(randomGenerator, validForDateTimeUtc)

            ' No flattened list gives the same empty result as a null item: both fields
            ' Nothing and IsRotatingItem False.
            If itemsToPlay Is Nothing Then Return retVal

            ' remove OFFLINE items from the final list
            For Each itemToPlay In itemsToPlay.ToList
                ' skip if not actually an item for some reason
                If itemToPlay Is Nothing Then Continue For

                ' check for offline stuff to rejig
                If itemToPlay.ContentExists = MediaItem.ContentExistsEnum.No Then
                    ' remove the item from the list
                    itemsToPlay.Remove(itemToPlay)
                End If
            Next

            ' post-process the list to determine the single item (which is itself if we started with a pointless 1-report list)
            ' or the resulting media list.  From here on itemstoPlay is dead to us, all state info etc comes from the single media we're left isngle mediaItem that sums up the list.
            ' The content parts, however, are done from the media list as the list items.
            Select Case itemsToPlay.Count
                ' Only items whose ContentExists is No were removed above; items with any
                ' other value stay. If the list is now empty, the default result is returned,
                ' and the rotation flag below is never set.
                Case 0
                    ' we have no item - we must have made one fail offline or made it fail check conditionals.  Blow out
                    Return New ResolveActualMediaToPlayResults
                ' With a single item, ItemsList stays Nothing. The parent's ExtroOffset is
                ' written onto the chosen item, replacing its own.
                Case 1
                    ' only one item in list (ie. just itself or one of the related items)
                    retVal.ItemToPlay = itemsToPlay(0)
                    ' post fix parent offset info
                    retVal.ItemToPlay.ExtroOffset = item.ExtroOffset

                ' With two or more items, the list takes the parent's MediaId and ExtroOffset.
                ' ItemToPlay is then the list's summary item rather than any one entry.
                Case Else
                    ' make a media list out of all the items

                    retVal.ItemsList = New MediaList(itemsToPlay, False) With {
                        .MediaId = item.MediaId,
                        .ExtroOffset = item.ExtroOffset
                    }

                    ' and get the summary media item for it.
                    retVal.ItemToPlay = retVal.ItemsList.SummaryMediaItem()
            End Select

            ' post fix rotating MediaItems sweepoffset from the summary item, since this doesn't get from the related items.
            retVal.IsRotatingItem = .ContentType = MediaItem.ContentTypesEnum.MediaListRotate

        End With

        ' and return the struct
        Return retVal
    End Function


    Public Shared Function IsMediaItemTitleBracketable(itemTitle As String) As Boolean
        ' returns true if the current media item title is one that needs to be bracketed for extro timing
        ' this is only for audio items that we actually play!

        ' safety - exit on nulls
        If String.IsNullOrWhiteSpace(itemTitle) Then Return False

        ' Each pattern needs the word directly before a closing bracket. "Song (Club Mix)" and
        ' "Song (Clean)" match, but "Mixed Feelings" does not. The patterns are joined into
        ' one alternation and matched ignoring case.
        Dim versionMatchRegExList As New List(Of String) From {"\bMIX\b\)", "\bREMIX\b\)", "\bVERSION\b\)", "\b(CLEAN)\b\)"}

        ' first check any of the TAIL version descriptions and allow matches on those mixes etc. which are plainly NOT 'normal' versions, and exit with true.
        If itemTitle.IndexOf("(Radio", StringComparison.InvariantCultureIgnoreCase) > 0 OrElse
                    itemTitle.IndexOf("edit)", StringComparison.InvariantCultureIgnoreCase) > 0 OrElse
                    Regex.IsMatch(itemTitle, String.Join("|", versionMatchRegExList), RegexOptions.IgnoreCase) Then
            Return True
        End If

        ' everything else is Not bracketed and we can exit with false anyway.
        Return False
    End Function

    Public Shared Function GetTimeStretchSummaryText(playRate As Double) As String
        ' returns text indicating the time stretch
        ' this return value could be customised to include more info

        ' this version is designed for use on a tooltip so includes the name text too
        Dim retVal As String

        ' A rate of 1.05 gives 0.05, shown to one decimal as five percent in the current
        ' culture's format. A rate of 1.005 gives "<1%". A rate of exactly 1 gives "n/a", and
        ' so does NaN, which fails both comparisons.
        If playRate > 1 Then
            ' this is a shrink time - how many % ?
            Dim percentShrink As Double = playRate - 1
            If percentShrink < 0.01 Then
                retVal = "Time shrink by <1%"
            Else
                retVal = "Time shrink by " & percentShrink.ToString("P1")
            End If

        ElseIf playRate < 1 Then
            ' this is a stretch  time - how many % ?
            Dim percentStretch As Double = 1.0 - playRate
            ' A rate of 0.9 gives 0.1, shown as a ten percent stretch. Rates above 0.99 but
            ' below 1 give "<1%".
            If percentStretch < 0.01 Then
                retVal = "Time stretch by <1%"
            Else
                retVal = "Time stretch by " & percentStretch.ToString("P1")
            End If
        Else
            ' this is a normal time item
            retVal = "n/a"
        End If

        Return retVal
    End Function

    ''' <summary>
    ''' Being a Structure, a new or default value has ItemToPlay and ItemsList Nothing and
    ''' IsRotatingItem False. That default is the no-content result returned by
    ''' ResolveActualMediaToPlay.
    ''' </summary>
    Public Structure ResolveActualMediaToPlayResults
        ' this struct stores information about whether the referenced item is an actual item (or needs to be resolved to one) and stores the above
        ' the items to play are stored in a medialist that can be accessed if required
        Public ItemToPlay As MediaItem  ' this is the actual item (either the single item to play or the summary item for the resultant  playing list of items)
        ''' <summary>
        ''' Set only when two or more items resolved; left Nothing for a single item.
        ''' </summary>
        Public ItemsList As MediaList   ' this is the list of items to play, INCLUDING option single item lists to unify single and multi item output processing
        Public IsRotatingItem As Boolean ' set to true if we resolved the media list for a media folder that also applies current play times.

    End Structure

End Class
