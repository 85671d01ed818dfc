' Builds a scheduled log in memory as two lists, media items and log items, and works out which
' format a log file on disk is in. AddMediaItem turns an id into a media item, either read through
' the database when one is attached or created bare, then passes it to the object overload. That
' overload appends the item and builds a log item from the station's shared playout log, or fills
' one directly when that yields nothing. AddLogItem works the other way, completing a supplied log
' item from its media item. GetLogFileType decides the format from the extension, then from XML
' root and namespace checks, then from a line-by-line scan of the text, raising ProgressEvent as
' it reads.
Imports GaldeLio.Common5
Imports GaldeLio.MyriadMediaEngineCore5
Imports System.ComponentModel
Imports System.Xml
Imports System.Xml.XPath
Imports System.IO
Imports System.Text

Partial Public Class ScheduledLogFile

    ''' <summary>
    ''' Raised with a whole percentage from 0 to 100 while GetLogFileType scans a file as text.
    ''' </summary>
    Public Event ProgressEvent As ProgressEventEventHandler

    Private ReadOnly _MainLogAllItemsMediaOffset As Integer
    Private ReadOnly _AdvertLogAllItemsMediaOffset As Integer

    Private ReadOnly _LookupMediaIdViaExternalReference As Boolean
    ''' <summary>
    ''' Handed to the shared playout log when it builds a log item from a media item.
    ''' </summary>
    Private ReadOnly _MediaRanges As List(Of MediaRange)

    Private ReadOnly _progress As ProgressClass
    Private ReadOnly _StationId As Integer

    ''' <summary>
    ''' When Nothing, media ids become bare MediaItem objects instead of database reads, and no
    ''' playout log is consulted.
    ''' </summary>
    Private ReadOnly _MyriadDatabase As MyriadDatabase

    ''' <summary>
    ''' The two lists are not kept one to one: pauses go only into the media list, and AddLogItem
    ''' can add a log item without adding its media item.
    ''' </summary>
    Private _MediaItems As MediaItems
    Private _LogItems As LogItems

    Public ReadOnly Property MediaItems As MediaItems
        Get
            Return _MediaItems
        End Get
    End Property

    Public ReadOnly Property LogItems As LogItems
        Get
            Return _LogItems
        End Get
    End Property

    Public Function AddMediaItem(
        ByVal mediaId As Integer,
        ByVal referenceLength As TimeSpan,
        ByVal silentMode As Boolean) As Boolean

        ' Returns False for id zero or when the database read gives Nothing. Any negative id
        ' becomes a pause item that is never looked up. The reference length is set on the item
        ' before the object overload takes it.
        If (mediaId = 0) Then
            Return False

        Else
            Dim myMediaItem As MediaItem
            If (mediaId < 0) Then
                myMediaItem = New MediaItem()
                With myMediaItem
                    ' -2 is also the id AddLogItem uses for its pause entries, and the object
                    ' overload treats any negative id as a pause.
                    .MediaId = -2
                    .ItemTitle = "(Pause)"
                End With

            ElseIf (_MyriadDatabase Is Nothing) Then
                myMediaItem = New MediaItem(mediaId)

            Else
                myMediaItem = _MyriadDatabase.Media.ReadItem(mediaId, silentMode)

            End If

            If (myMediaItem Is Nothing) Then
                Return False

            Else
                myMediaItem.ReferenceLength = referenceLength
                Return AddMediaItem(myMediaItem, silentMode)

            End If
        End If

    End Function

    Public Function AddMediaItem(ByVal mediaItem As MediaItem, ByVal silentMode As Boolean) As Boolean
        If (mediaItem Is Nothing) Then
            Return False

        Else
            _MediaItems.Add(mediaItem)
            ' A pause goes into the media list only and marks the latest log item as Stop-chained.
            ' If the log is still empty, the pause adds nothing to it.
            If (mediaItem.MediaId < 0) Then
                If (_LogItems.Count > 0) Then
                    _LogItems.Last.ChainType = LogItemChainTypeEnum.Stop
                End If

                Return True

            Else
                Dim myLogItem As LogItem = Nothing
                If (_MyriadDatabase IsNot Nothing) Then
                    ' The playout log is tried first because it takes the media ranges into
                    ' account. If there is no database or no log, or the log returns Nothing, the
                    ' item is filled locally below.
                    Dim myPlayoutLog As MyriadLog = _MyriadDatabase.GetSharedPlayoutLog(_StationId, silentMode)
                    If (myPlayoutLog IsNot Nothing) Then
                        myLogItem = myPlayoutLog.GetNewLogItemFromMediaItem(mediaItem, _MediaRanges)
                    End If
                End If

                If (myLogItem Is Nothing) Then
                    myLogItem = New LogItem()
                    ' Sweepers are filled with Bed chaining and everything else with Normal. The
                    ' station id is passed for both station arguments.
                    MyriadLog.FillLogItemFromMediaItem(
                        myLogItem,
                        mediaItem,
                        MediaItemTypes.MyriadMediaItem,
                        If(mediaItem.IsSweeper, MyriadLog.FillLogItemChainTypeEnum.Bed, MyriadLog.FillLogItemChainTypeEnum.Normal),
                        Nothing,
                        _StationId,
                        _StationId)
                End If

                _LogItems.Add(myLogItem)

                Return True

            End If
        End If

    End Function

    ''' <remarks>
    '''     <paramref name="logItem"/>.<see cref="LogItem.ItemType">ItemType</see> can be updated.
    ''' </remarks>
    Public Function AddLogItem(
        ByVal logItem As LogItem,
        ByVal detectItemTypeFromMediaItem As Boolean,
        ByVal addToMediaItems As Boolean,
        ByVal silentMode As Boolean) As Boolean

        If (logItem Is Nothing) Then
            Return False

        Else
            With logItem

                ' A positive MediaId with no media item attached triggers a lookup, or a bare item
                ' when there is no database. Ids of zero or below are left as they are, so such
                ' items reach the log list without any of the completion below.
                If (.MediaId > 0) AndAlso (.MediaItem Is Nothing) Then
                    If (_MyriadDatabase Is Nothing) Then
                        .MediaItem = New MediaItem(.MediaId)
                    Else
                        .MediaItem = _MyriadDatabase.Media.ReadItem(.MediaId, silentMode)
                    End If
                End If

                If (.MediaItem IsNot Nothing) Then
                    If (detectItemTypeFromMediaItem) Then
                        ' Only a returned value replaces ItemType; Nothing leaves the caller's
                        ' type in place.
                        Dim itemTypeOverrideFromMedia As MyriadItemTypes? = MediaEngCoreShared.GetMyriadItemTypeOverrideFromMediaItem(logItem.MediaItem)

                        If (itemTypeOverrideFromMedia.HasValue) Then
                            logItem.ItemType = itemTypeOverrideFromMedia.Value
                        End If
                    End If

                    If (addToMediaItems) Then
                        _MediaItems.Add(.MediaItem)
                    End If

                    ' The title is replaced when it is blank or just repeats the media id, for
                    ' example title "1234" with MediaId 1234. This happens only if the media item
                    ' has a non-blank title, and the media item's artists are then appended.
                    If ((String.IsNullOrWhiteSpace(.ItemTitle)) OrElse (Trim(.ItemTitle) = Trim(.MediaId))) And Trim(.MediaItem.ItemTitle) > vbNullString Then
                        .ItemTitle = Trim(.MediaItem.ItemTitle)
                        For Each myArtist In .MediaItem.Artists
                            .AddArtist(New ArtistInfo(myArtist))
                        Next myArtist
                    End If

                    ' Zero or negative lengths count as unset and default to the point where the
                    ' media item's extro starts.
                    If (.ActualLength <= TimeSpan.Zero) Then
                        .ActualLength = .MediaItem.Extro.Start
                    End If

                    If (.ReferenceLength <= TimeSpan.Zero) Then
                        .ReferenceLength = .MediaItem.Extro.Start
                    End If

                    ' Every Stop-chained item added to the media list is followed by a pause
                    ' entry, matching how AddMediaItem turns negative ids into pauses.
                    If (addToMediaItems AndAlso .ChainType = LogItemChainTypeEnum.Stop) Then
                        Dim myMediaItem As New MediaItem(-2, "(Pause)", TimeSpan.Zero)
                        _MediaItems.Add(myMediaItem)
                    End If

                End If
            End With

            ' Reached even when no media item was found, so any non-Nothing log item is added and
            ' the result is True.
            _LogItems.Add(logItem)

            Return True

        End If
    End Function

    Private _LogFileType As LogFileTypeEnum
    Public ReadOnly Property LogFileType As LogFileTypeEnum
        Get
            Return _LogFileType
        End Get
    End Property

    Private _SongsMediaOffset As Integer
    Public Property SongsMediaOffset As Integer
        Get
            Return _SongsMediaOffset
        End Get
        Set(value As Integer)
            If (Not _SongsMediaOffset.Equals(value)) Then
                _SongsMediaOffset = value
            End If
        End Set
    End Property

    Private _LinksMediaOffset As Integer
    Public Property LinksMediaOffset As Integer
        Get
            Return _LinksMediaOffset
        End Get
        Set(value As Integer)
            If (Not _LinksMediaOffset.Equals(value)) Then
                _LinksMediaOffset = value
            End If
        End Set
    End Property

    Private _AdvertsMediaOffset As Integer
    Public Property AdvertsMediaOffset As Integer
        Get
            Return _AdvertsMediaOffset
        End Get
        Set(value As Integer)
            If (Not _AdvertsMediaOffset.Equals(value)) Then
                _AdvertsMediaOffset = value
            End If
        End Set
    End Property

    Private _UseUTCForLogItemTimes As Boolean
    Public Property UseUTCForLogItemTimes As Boolean
        Get
            Return _UseUTCForLogItemTimes
        End Get
        Set(value As Boolean)
            If (Not _UseUTCForLogItemTimes.Equals(value)) Then
                _UseUTCForLogItemTimes = value
            End If
        End Set
    End Property


    ''' <summary>
    ''' Public entry point that discards the parsed XML document the private overload can hand back.
    ''' </summary>
    Public Function GetLogFileType(ByVal fName As String) As LogFileTypeEnum
        Dim xDoc As XDocument = Nothing
        Return GetLogFileType(fName, xDoc)
    End Function

    ''' <summary>
    '''     Figures out the format of the given log file.
    ''' </summary>
    Private Function GetLogFileType(ByVal fileName As String, Optional ByRef xDoc As XDocument = Nothing) As LogFileTypeEnum

        ' Empty names, and files whose reported length is zero or less, are Unknown before
        ' anything is opened.
        If (fileName = "") Then
            Return LogFileTypeEnum.Unknown
        ElseIf (GetFileLength(fileName) <= 0) Then
            Return LogFileTypeEnum.Unknown

        Else
            ' Known extensions decide the type without reading content, and XML is parsed. Any
            ' other extension leaves the Select and goes on to the text scan below.
            Select Case Path.GetExtension(fileName).ToUpper
                Case ".CSV"
                    Return LogFileTypeEnum.CSVAudio

                Case ".MML"
                    Return LogFileTypeEnum.MyriadMainLog

                Case ".DPL"
                    Return LogFileTypeEnum.PlayoutOneMusicLog

                Case ".TPL"
                    Return LogFileTypeEnum.AdvertLog

                Case ".XML"
                    Dim xDocTest As XDocument = Nothing

                    Try
                        ' Opened with wide sharing so that a file another process is writing or
                        ' deleting can still be read. Any load failure maps to Unknown.
                        Using fs As FileStream = File.Open(fileName, FileMode.Open, FileAccess.Read, FileShare.Read Or FileShare.Write Or FileShare.Delete)
                            xDocTest = XDocument.Load(fs)
                            fs.Close()
                        End Using

                        If (xDocTest Is Nothing) Then
                            Return LogFileTypeEnum.Unknown
                        End If

                    Catch ex As Exception
                        Return LogFileTypeEnum.Unknown

                    End Try

                    If (xDocTest.FirstNode Is Nothing) Then
                        Return LogFileTypeEnum.Unknown

                    ElseIf (xDocTest.Root.Name.LocalName = "log") Then
                        If (xDocTest.Root.Descendants(XName.Get("logSection", "")).FirstOrDefault IsNot Nothing) Then
                            xDoc = xDocTest
                            Return LogFileTypeEnum.XMLMyriadLogSection

                        ElseIf (xDocTest.Root.Descendants(XName.Get("logsection", "")).FirstOrDefault IsNot Nothing) Then
                            xDoc = xDocTest
                            Return LogFileTypeEnum.XMLMyriadLogSection

                        ElseIf (xDocTest.Root.Descendants(XName.Get("logHour", "")).FirstOrDefault IsNot Nothing) Then
                            xDoc = xDocTest
                            Return LogFileTypeEnum.XMLMyriadLogHours

                        End If
                    End If

                    If (xDocTest.Root.Name.LocalName <> "Schedule") Then
                        Return LogFileTypeEnum.Unknown
                    End If

                    ' The default namespace in scope at the first element must equal
                    ' urn:ScheduleSchema.xml, ignoring case. Only then is the document handed back
                    ' with the XMLRCSLog type.
                    Dim navigator = xDocTest.CreateNavigator
                    navigator.MoveToFollowing(XPathNodeType.Element)
                    Dim xmlns = navigator.GetNamespacesInScope(XmlNamespaceScope.All)(String.Empty)
                    If (xmlns Is Nothing) OrElse (Not (xmlns.Equals("urn:ScheduleSchema.xml", StringComparison.InvariantCultureIgnoreCase))) Then
                        Return LogFileTypeEnum.Unknown
                    Else
                        xDoc = xDocTest
                        Return LogFileTypeEnum.XMLRCSLog

                    End If

            End Select

            Try
                ' The encoding is detected from a byte order mark when one is present, otherwise
                ' the system default is used.
                Using myReader As New StreamReader(fileName, Encoding.Default, True)
                    Dim lastReadPosInt As Integer = 0
                    Dim nRows As Integer = 0
                    While (myReader.Peek >= 0)
                        Dim strText As String = myReader.ReadLine
                        ' This is the share of the underlying stream consumed, for example
                        ' position 2048 of 8192 gives 25, and the event fires only when that whole
                        ' number changes. Position follows the reader's buffer, so it can run
                        ' ahead of the lines returned.
                        Dim posInt As Integer = CInt(100 * (myReader.BaseStream.Position / myReader.BaseStream.Length))
                        If (posInt <> lastReadPosInt) Then
                            lastReadPosInt = posInt
                            RaiseEvent ProgressEvent(posInt)
                        End If

                        ' A first line starting with + marks a music log. Any line starting with #
                        ' always has content after trimming, so it ends the scan and the result is
                        ' BasicAudio.
                        If nRows = 0 And Left(strText, 1) = "+" Then
                            Return LogFileTypeEnum.MusicLog
                        ElseIf Left(strText, 1) = "#" Then
                            If Trim(strText) > vbNullString Then
                                Exit While
                            End If

                        ElseIf (strText.IndexOf("ItemType=", StringComparison.InvariantCultureIgnoreCase) >= 0) Or (strText.IndexOf("IType=", StringComparison.InvariantCultureIgnoreCase) >= 0) Then
                            Return LogFileTypeEnum.LegacySerialLog

                        Else
                            ' A line with a leading pipe and exactly eight fields means an advert
                            ' log. So does a line whose first pipe is at index 4, 5 or 8; for
                            ' example, "0600|..." has its pipe at index 4.
                            Dim seperatorPosInt As Integer = strText.IndexOf("|", StringComparison.InvariantCultureIgnoreCase)

                            If (seperatorPosInt = 0) Then
                                If (strText.Split("|").Count = 8) Then
                                    Return LogFileTypeEnum.AdvertLog
                                End If

                            ElseIf (seperatorPosInt = 4) OrElse (seperatorPosInt = 5) OrElse (seperatorPosInt = 8) Then
                                Return LogFileTypeEnum.AdvertLog

                            End If

                            ' Fixed-column check using 1-based Mid. On a line of at least 73
                            ' characters, it needs spaces at columns 9, 15, 26 and 43 and
                            ' non-blank text in columns 44 and 45.
                            If (strText.Length >= 73) AndAlso (Mid(strText, 9, 1) = " ") AndAlso (Mid(strText, 15, 1) = " ") AndAlso (Mid(strText, 26, 1) = " ") AndAlso (Mid(strText, 43, 1) = " ") AndAlso (Mid(strText, 44, 2).Trim > vbNullString) Then
                                Return LogFileTypeEnum.AdvertLog

                            ElseIf (strText.Length >= 80) AndAlso (strText Like "##[:]##[:]##[ ]*" And CChar(strText(79)) > " ") Then
                                Return LogFileTypeEnum.AdvertLog

                            End If

                        End If

                        nRows = nRows + 1
                    End While

                    myReader.Close()
                End Using

                ' A file whose lines match none of the patterns, or whose scan a # line ends, is
                ' BasicAudio. A read error gives Unknown.
                Return LogFileTypeEnum.BasicAudio

            Catch ex As Exception
                Return LogFileTypeEnum.Unknown

            End Try

        End If
    End Function

End Class
