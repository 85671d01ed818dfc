' Reads scheduled log files of several formats into the log. LoadFileAsync asks GetLogFileType for
' the format and runs the loader for that format. After a loader has run, it records the result in
' _LogFileType: the loaded type on success, or Unknown on failure. It returns True only when
' loading succeeded. Any file type with no dedicated loader is read line by line as a plain list
' of media ids. Adverts.GetLogFileItemAsync turns one advert log line into an
' AdvertLogFileItemStructure. It tests several line layouts in a fixed order and uses the first
' one that matches.
Option Explicit On
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Xml.Linq
Imports System.Text
Imports System.Text.RegularExpressions

Partial Public Class ScheduledLogFile


#Region "Adverts"
    Partial Public Class Adverts
        ''' <summary>
        ''' Each format test returns as soon as it matches, so the order of the tests matters when a
        ''' line fits more than one layout. When lookupMediaIdViaExternalReference is True, the
        ''' reference text is resolved through the database and also kept as MediaExternalReference.
        ''' Otherwise the reference is parsed locally as a number, and MediaId stays 0 when that
        ''' fails. A field that a branch does not set keeps its structure default: Nothing, 0 or
        ''' False.
        ''' </summary>
        Public Shared Async Function GetLogFileItemAsync(logFileLine As String, database As MyriadDatabase, lookupMediaIdViaExternalReference As Boolean) As Task(Of AdvertLogFileItemStructure)
            Dim LogItem As New AdvertLogFileItemStructure
            Dim MediaId As Integer

            ' #### TYPE see if line has sufficient length
            If logFileLine.Length >= 80 AndAlso (logFileLine Like "##[:]##[:]##[ ]*" And logFileLine(79) > " ") Then
                Dim ExtRef As String

                LogItem.Position = 0
                Try
                    ' A time that cannot be parsed becomes minus one second rather than zero, so
                    ' it stays distinct from a real 00:00:00.
                    LogItem.ReferenceTime = TimeSpan.Parse(logFileLine.Substring(0, 8))
                Catch ex As Exception
                    LogItem.ReferenceTime = TimeSpan.FromSeconds(-1)
                End Try

                ' Zero-based columns 70 to 77 hold the eight-character reference.
                ExtRef = logFileLine.Substring(70, 8)

                If System.String.IsNullOrWhiteSpace(ExtRef) = False Then

                    MediaId = 0

                    If lookupMediaIdViaExternalReference Then
                        MediaId = Await database.Media.FindMediaIdByExternalReferenceAsync(ExtRef, True)
                        LogItem.MediaExternalReference = ExtRef
                    Else
                        ' we need to make sure that ExtRef is a numeric string before parsing it, otherwise we get errors
                        ExtRef = Regex.Replace(ExtRef, "[^\d]", " ") ' replaces all non-numeric characters with spaces

                        ' Leading and trailing spaces are accepted but inner spaces are not. For
                        ' example, "  001234" gives 1234, while "12AB34" becomes "12  34", fails
                        ' to parse and leaves MediaId at 0.
                        Integer.TryParse(ExtRef, MediaId)
                    End If

                    LogItem.MediaId = MediaId

                End If

                ' The title is in columns 9 to 38 and the subtitle in columns 39 to 68, each 30
                ' wide. The length check above keeps both Substring calls in range.
                LogItem.AdvertTitle = logFileLine.Substring(9, 30).Trim
                LogItem.AdvertSubTitle = logFileLine.Substring(39, 30).Trim

                Try
                    ' The length in seconds comes from columns 79 to 81. The three spaces of
                    ' padding keep Substring in range when the line is only 80 or 81 characters
                    ' long. Val reads the leading number, so "30 " gives 30 seconds.
                    LogItem.ReferenceLength = TimeSpan.FromSeconds(Val((logFileLine & "   ").Substring(79, 3)))
                Catch ex As Exception
                    LogItem.ReferenceLength = TimeSpan.Zero
                End Try

                LogItem.Notes = ""
                LogItem.TxChain = ""
                LogItem.SchedulerReference = ""

                Return LogItem
            End If


            ' #### TYPE see if line is in new log file type
            If Left(logFileLine, 1) = "|" AndAlso logFileLine.Split("|").Count = 8 Then

                Dim aryParts() As String = logFileLine.Split("|")
                Dim tsTime As TimeSpan

                TimeSpan.TryParse(aryParts(2), tsTime)
                LogItem.ReferenceTime = tsTime
                Dim tsLen As TimeSpan

                ' The length is given as mm:ss, so "00:" is added in front. For example, "00:30"
                ' becomes "00:00:30", which is thirty seconds. A failed parse leaves zero.
                TimeSpan.TryParse("00:" & aryParts(4), tsLen)
                LogItem.ReferenceLength = tsLen

                ' In VB, the comparison > "" is True for any non-empty string, so an empty
                ' reference leaves MediaId at its default of 0.
                If aryParts(3) > "" Then
                    Dim strExtRef As String = aryParts(3)

                    If Not (System.String.IsNullOrWhiteSpace(strExtRef)) Then
                        Dim numericMediaId As Integer = 0

                        If lookupMediaIdViaExternalReference Then
                            numericMediaId = Await database.Media.FindMediaIdByExternalReferenceAsync(strExtRef, True)
                            LogItem.MediaExternalReference = strExtRef
                        Else
                            ' we need to make sure that ExtRef is a numeric string before parsing it, otherwise we get errors
                            strExtRef = Regex.Replace(strExtRef, "[^\d]", " ") ' replaces all non-numeric characters with spaces

                            Integer.TryParse(strExtRef, numericMediaId)
                        End If

                        LogItem.MediaId = numericMediaId
                    End If
                End If

                LogItem.AdvertTitle = aryParts(6)
                LogItem.AdvertSubTitle = ""

                LogItem.Notes = ""
                LogItem.TxChain = ""
                LogItem.SchedulerReference = ""

                ' the following additions come from the original Edit method
                LogItem.IsReferenceTimeCumulative = True

                Return LogItem
            End If

            ' Check if line is in a tabbed formatted file.
            If (logFileLine > "") AndAlso (logFileLine.IndexOf(ControlChars.Tab) >= 0) AndAlso (logFileLine.Split(ControlChars.Tab).Count >= 5) Then

                Dim aryParts() As String = logFileLine.Split(ControlChars.Tab)
                Dim tsTime As TimeSpan
                Dim tsLen As TimeSpan

                TimeSpan.TryParse(aryParts(0), tsTime)
                LogItem.ReferenceTime = tsTime

                ' Val accepts fractions, so "30.5" gives 30.5 seconds. Non-numeric text gives
                ' zero.
                tsLen = TimeSpan.FromSeconds(Val(aryParts(4)))
                LogItem.ReferenceLength = tsLen

                MediaId = 0
                If aryParts(1) > "" Then

                    Dim ExtRef As String = aryParts(1)

                    If lookupMediaIdViaExternalReference Then
                        MediaId = Await database.Media.FindMediaIdByExternalReferenceAsync(ExtRef, True)
                        LogItem.MediaExternalReference = ExtRef
                    Else
                        ' Unlike the fixed-width and pipe layouts, non-digits are not removed here
                        ' first, so "123A" gives a MediaId of 0.
                        Integer.TryParse(ExtRef, MediaId)
                    End If

                    ' The title is the reference text itself. It stays Nothing when field 1 is
                    ' empty.
                    LogItem.AdvertTitle = aryParts(1)

                End If

                LogItem.MediaId = MediaId

                LogItem.AdvertSubTitle = ""

                LogItem.Notes = ""
                LogItem.TxChain = ""
                LogItem.SchedulerReference = aryParts(3)

                ' the following additions come from the original Edit method
                LogItem.IsReferenceTimeCumulative = True

                Return LogItem

            End If


            ' #### TYPE (try fm64 style) standard myriad log file convert to myriad automatic style log file (the set positions style)
            If logFileLine.Length >= 73 AndAlso Mid(logFileLine, 9, 1) = " " AndAlso Mid(logFileLine, 15, 1) = " " AndAlso Mid(logFileLine, 26, 1) = " " AndAlso Mid(logFileLine, 43, 1) = " " AndAlso Mid(logFileLine, 44, 2).Trim > "" Then
                Dim ts1 As TimeSpan
                Dim ts2 As TimeSpan
                Dim ExtRef As String

                TimeSpan.TryParse(Mid(logFileLine, 1, 8), ts1)
                LogItem.ReferenceTime = ts1

                ' The length must match mm:ss exactly with the invariant culture; for example
                ' "03:45" is three minutes forty-five seconds. A failed parse leaves zero.
                TimeSpan.TryParseExact(Mid(logFileLine, 10, 5), "mm\:ss", System.Globalization.CultureInfo.InvariantCulture, ts2)
                LogItem.ReferenceLength = ts2

                MediaId = 0
                ExtRef = Mid(logFileLine, 16, 10).Trim
                If ExtRef > "" Then
                    If lookupMediaIdViaExternalReference Then
                        MediaId = Await database.Media.FindMediaIdByExternalReferenceAsync(ExtRef, True)
                        LogItem.MediaExternalReference = ExtRef
                    Else
                        Integer.TryParse(ExtRef, MediaId)
                    End If
                End If
                LogItem.MediaId = MediaId

                LogItem.AdvertTitle = Mid(logFileLine, 44, 30).Trim
                LogItem.Notes = ""
                LogItem.TxChain = ""

                ' This branch leaves SubTitle and SchedulerReference as Nothing.
                Return LogItem
            End If

            ' #### all other known style convert to myriad automatic style log file (the mainlog types)
            ' i.e. ##hh:nn:ss##mmmmmmmm##############################ssssssssss###############
            logFileLine = ConvertLineToNewFormat(logFileLine)

            LogItem.Position = 0
            LogItem.ReferenceTime = GetReferenceTimeFromLine(logFileLine)
            LogItem.TxChain = GetTXChainCodeFromLine(logFileLine)

            ' ************************************** figure out the mediaid based on the
            ' string

            ' first get the extref from the line
            Dim mediaIdString As String = GetMediaIdStringFromLine(logFileLine)

            MediaId = 0
            ' This follows the same lookup rule as the other layouts. The numeric path here does
            ' not remove non-digits.
            If mediaIdString > "" Then
                If lookupMediaIdViaExternalReference Then
                    MediaId = Await database.Media.FindMediaIdByExternalReferenceAsync(mediaIdString, True)
                    LogItem.MediaExternalReference = mediaIdString
                Else
                    Integer.TryParse(mediaIdString, MediaId)
                End If
            End If
            LogItem.MediaId = MediaId

            LogItem.AdvertTitle = GetDescriptionFromLine(logFileLine)
            LogItem.ReferenceLength = GetLengthFromLine(logFileLine)

            LogItem.SchedulerReference = GetSchedulerReferenceFromLine(logFileLine)
            LogItem.Notes = GetNotesFromLine(logFileLine)

            Return LogItem

        End Function

        ''' <summary>
        ''' This is a value type, so each call returns its own copy. Position is set to 0 or left at
        ''' its default in every branch.
        ''' </summary>
        Public Structure AdvertLogFileItemStructure

            Public Position As Double
            Public ReferenceTime As System.TimeSpan
            Public TxChain As String
            Public MediaId As Integer
            Public MediaExternalReference As String
            Public AdvertTitle As String
            Public AdvertSubTitle As String
            Public ReferenceLength As System.TimeSpan
            Public SchedulerReference As String
            Public Notes As String
            Public IsReferenceTimeCumulative As Boolean

        End Structure
    End Class
#End Region

    ''' <summary>
    ''' specificLogItems is passed to the loaders as a TimeSpan in seconds, so the default of -1
    ''' becomes minus one second. Early exits, such as an Unknown detection, return False without
    ''' touching _LogFileType.
    ''' </summary>
    Public Async Function LoadFileAsync(fileName As String, baseDateTimeLocal As Date, silentMode As Boolean, Optional currentOrNext As LoadPeriodEnum = LoadPeriodEnum.Query, Optional specificLogItems As Single = -1) As Task(Of Boolean)
        Dim LoadedOKLocal As Boolean
        Dim LogXDocument As XDocument = Nothing
        Dim LogType As LogFileTypeEnum

        ' LogXDocument is passed to GetLogFileType and may come back already parsed. The XML
        ' branches reopen the file only if it is still Nothing.
        LogType = GetLogFileType(fileName, LogXDocument)

        ' the get log file type will return unknown when the XML is not well formed or its contents are definately not compatible with logs
        If LogType = LogFileTypeEnum.Unknown Then Return False


        Select Case LogType
            Case LogFileTypeEnum.XMLMyriadLogSection, LogFileTypeEnum.XMLMyriadLogHours

                If LogXDocument Is Nothing Then
                    Try
                        ' Sharing ReadWrite together with Delete lets the file be read while
                        ' another process writes to it, renames it or deletes it. The two flags
                        ' are separate bits, so adding them is the same as combining them with Or.
                        Using fs As FileStream = System.IO.File.Open(fileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite + FileShare.Delete)
                            LogXDocument = XDocument.Load(fs)
                            fs.Close()
                        End Using
                        If LogXDocument Is Nothing Then Return False
                    Catch ex As Exception
                        Return False
                    End Try
                End If

                ' A document with no nodes is rejected before LoadLogXMLAsync runs. In this
                ' branch, an early failure leaves _LogFileType unchanged.
                If LogXDocument.FirstNode Is Nothing Then Return False

                LoadedOKLocal = Await LoadLogXMLAsync(LogXDocument, fileName, TimeSpan.FromSeconds(specificLogItems), silentMode)

                If LoadedOKLocal Then
                    _LogFileType = LogType
                    Return True
                Else
                    _LogFileType = LogFileTypeEnum.Unknown
                    Return False
                End If

            Case LogFileTypeEnum.MyriadMainLog

                LoadedOKLocal = Await LoadMyriadMainLogAsync(fileName, baseDateTimeLocal, silentMode, currentOrNext, TimeSpan.FromSeconds(specificLogItems))

                If LoadedOKLocal Then
                    _LogFileType = LogFileTypeEnum.MyriadMainLog
                    Return True
                Else
                    _LogFileType = LogFileTypeEnum.Unknown
                    Return False
                End If

            Case LogFileTypeEnum.PlayoutOneMusicLog
                LoadedOKLocal = Await LoadP1MusicLogAsync(fileName, silentMode, currentOrNext, TimeSpan.FromSeconds(specificLogItems))

                If LoadedOKLocal Then
                    _LogFileType = LogFileTypeEnum.PlayoutOneMusicLog
                    Return True
                Else
                    _LogFileType = LogFileTypeEnum.Unknown
                    Return False
                End If

            ' Unlike the Myriad XML branch, every failure here, early ones included, resets
            ' _LogFileType to Unknown.
            Case LogFileTypeEnum.XMLRCSLog
                If LogXDocument Is Nothing Then
                    Try
                        Using fs As FileStream = System.IO.File.Open(fileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite + FileShare.Delete)
                            LogXDocument = XDocument.Load(fs)
                            fs.Close()
                        End Using
                        If LogXDocument Is Nothing Then

                            _LogFileType = LogFileTypeEnum.Unknown
                            Return False
                        End If
                    Catch ex As Exception

                        _LogFileType = LogFileTypeEnum.Unknown
                        Return False
                    End Try
                End If

                If LogXDocument.FirstNode Is Nothing Then

                    _LogFileType = LogFileTypeEnum.Unknown
                    Return False
                End If

                ' This loader is called synchronously, without Await.
                LoadedOKLocal = LoadLogRCSXML(LogXDocument, fileName, silentMode)

                If LoadedOKLocal Then
                    _LogFileType = LogFileTypeEnum.XMLRCSLog
                    Return True
                Else
                    _LogFileType = LogFileTypeEnum.Unknown
                    Return False
                End If

            Case LogFileTypeEnum.AdvertLog
                LoadedOKLocal = Await LoadAdvertLogAsync(fileName, silentMode, currentOrNext, TimeSpan.FromSeconds(specificLogItems))

                If LoadedOKLocal Then
                    _LogFileType = LogFileTypeEnum.AdvertLog
                    Return True
                Else
                    _LogFileType = LogFileTypeEnum.Unknown
                    Return False
                End If

            Case LogFileTypeEnum.MusicLog
                LoadedOKLocal = Await LoadMusicLogAsync(fileName, silentMode, currentOrNext, TimeSpan.FromSeconds(specificLogItems))

                If LoadedOKLocal Then
                    _LogFileType = LogFileTypeEnum.MusicLog
                    Return True
                Else
                    _LogFileType = LogFileTypeEnum.Unknown
                    Return False
                End If

            Case LogFileTypeEnum.LegacySerialLog
                ' Legacy serial logs are always refused, and _LogFileType is left unchanged.
                Return False


            Case LogFileTypeEnum.CSVAudio, LogFileTypeEnum.CSVLog
                If LoadCSV(fileName, silentMode) Then
                    ' Both CSV types load through LoadCSV, and both are recorded as CSVAudio, even
                    ' when the file was detected as CSVLog.
                    _LogFileType = LogFileTypeEnum.CSVAudio
                    Return True
                Else
                    _LogFileType = LogFileTypeEnum.Unknown
                    Return False
                End If


            ' This is the fallback. Each line is read as one media id, and the load counts as
            ' successful if AddMediaItem accepts at least one of them.
            Case Else
                Try
                    Dim anyRecords As Boolean = False
                    Dim lastProgressReported As Integer

                    ' The final True tells the reader to detect a byte order mark and use that
                    ' encoding instead of the system default.
                    Using sr As New IO.StreamReader(fileName, System.Text.Encoding.Default, True)

                        lastProgressReported = 0
                        Do While sr.Peek >= 0

                            Dim thisLine As String = sr.ReadLine
                            Dim ProgressPercent As Integer
                            ' Progress indicator

                            ProgressPercent = CInt(100 * (sr.BaseStream.Position / sr.BaseStream.Length))
                            If ProgressPercent <> lastProgressReported Then
                                lastProgressReported = ProgressPercent
                                RaiseEvent ProgressEvent(ProgressPercent)
                            End If

                            ' End progress indicator

                            If Not Left(thisLine, 1) = "#" Then

                                Dim iPos As Integer = 0

                                ' Any line containing <PAUSE>, in any letter case, is replaced by
                                ' the text "-2" before field splitting.
                                If thisLine.IndexOf("<PAUSE>", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                                    thisLine = CStr(-2)
                                End If

                                ' A line starting with a quote takes field 2 split on quote marks.
                                ' Otherwise it takes field 1 split on commas, or on spaces when
                                ' there is no comma.
                                If Left(thisLine, 1) = """" Then
                                    thisLine = ParseLine(thisLine, 2, """", iPos, True, True)
                                ElseIf thisLine.IndexOf(",") >= 0 Then
                                    thisLine = ParseLine(thisLine, 1, ",", iPos, True, True)
                                Else
                                    thisLine = ParseLine(thisLine, 1, " ", iPos, True, True)
                                End If
                            End If


                            ' Val reads the leading number, so "1234 Song" gives 1234. Every item
                            ' is added with a zero reference time.
                            If AddMediaItem(CInt(Val(thisLine)), TimeSpan.Zero, silentMode) Then
                                anyRecords = True
                            End If

                        Loop

                        sr.Close()

                    End Using

                    If anyRecords Then
                        _LogFileType = LogFileTypeEnum.BasicAudio
                        Return True
                    Else
                        _LogFileType = LogFileTypeEnum.Unknown
                        Return False
                    End If

                Catch ex As Exception

                    ' Any read or add error is reported with silentMode and gives False, leaving
                    ' _LogFileType unchanged.
                    ___BRDebug.ReportError(String.Format("reading from the file {0}", fileName), ex, silentMode)
                    Return False
                End Try



        End Select

    End Function

End Class
