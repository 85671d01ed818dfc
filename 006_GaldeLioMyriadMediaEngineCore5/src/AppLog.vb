' Keeps an application log in two places: each added entry is appended as a pipe-separated text
' line to a dated file and, unless recent history is turned off, queued for an observable
' in-memory list meant for display. SetupLogging must run first to choose the folder and file
' name; until then file writes are skipped, but the in-memory list still fills. Adders push into a
' concurrent queue and start a 250 ms DispatcherTimer. Its tick moves the queued items into
' RecentItems on the timer's dispatcher thread and trims the list to MaxRecentItemCount. Shared
' helpers find log files by date and flags and parse them back into AppLogItemStruct values.
Imports System.IO
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Windows.Threading
Imports Newtonsoft.Json
Imports GaldeLio.MyriadCore5

Public Class AppLog
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ' ******************************************************************************************************
    ' * Recent History
    ' ******************************************************************************************************

    Public ReadOnly Property RecentItems As New ObservableCollection(Of AppLogItemStruct)
    ''' <summary>
    ''' When False, neither Add nor AddMany queues anything or starts the timer, so RecentItems
    ''' stays empty; only the constructor taking a Boolean changes it.
    ''' </summary>
    Private _enableRecentHistory As Boolean = True
    ''' <summary>
    ''' Hand-off point between the threads that add entries and the tick handler; being concurrent,
    ''' it can take new items while the tick is draining it.
    ''' </summary>
    Private ReadOnly _NewItems As New Concurrent.ConcurrentQueue(Of AppLogItemStruct)
    ''' <summary>
    ''' A DispatcherTimer ticks on the dispatcher of the thread that created it, so RecentItems is
    ''' changed on the thread that constructed this AppLog.
    ''' </summary>
    Private WithEvents _DispatcherTimer As New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(250)}

    ''' <summary>
    ''' The timer is stopped on entry, so it fires again only if Add, AddMany or the check at the
    ''' end starts it.
    ''' </summary>
    Private Sub _DispatcherTimer_Tick(sender As Object, e As EventArgs) Handles _DispatcherTimer.Tick
        '' *** Move the queued items into the ObservableCollection
        _DispatcherTimer.Stop()
        If _NewItems Is Nothing Then Return
        '' *** Add New Items
        Dim item As New AppLogItemStruct
        Do While _NewItems.IsEmpty = False
            If _NewItems.TryDequeue(item) Then
                _RecentItems.Add(item)
            End If
        Loop
        '' *** Remove Excess (if any)
        Do While _RecentItems.Count > _MaxRecentItemCount
            ' Trimming removes the oldest entries from the front; e.g. with the default limit of
            ' 3000 and 3005 items after the drain, RemoveAt(0) runs five times.
            _RecentItems.RemoveAt(0)
        Loop
        ' An item queued after the drain loop finished would otherwise wait for the next Add;
        ' restarting picks it up one interval later.
        If _NewItems.IsEmpty = False Then
            '' *** More were added while we were working...
            _DispatcherTimer.Start()
        End If
    End Sub

    Private Const DEF_MAX_HISTORYITEMS_COUNT As Integer = 3000
    ''' <summary>
    ''' A new limit takes effect on the next tick, because only the tick handler trims the list.
    ''' </summary>
    Private _MaxRecentItemCount As Integer = DEF_MAX_HISTORYITEMS_COUNT

    Public Property MaxRecentItemCount As Integer
        Get
            Return _MaxRecentItemCount
        End Get
        Set(value As Integer)
            ' Limits below 1 are raised to 1, e.g. setting 0 or -5 stores 1; PropertyChanged fires
            ' only when the stored value actually changes.
            value = Max(value, 1)
            If _MaxRecentItemCount.Equals(value) = False Then
                _MaxRecentItemCount = value
                NotifyPropertyChanged("MaxRecentItemCount")
            End If
        End Set
    End Property

    ' ******************************************************************************************************
    ' * Adding
    ' ******************************************************************************************************

    Public Sub Add(ByVal sourceType As AppLogItemStruct.SourceTypeEnum, ByVal sourceInfo As String, ByVal details As String)
        ' The structure's three-argument constructor stamps ItemDateTime with the current time, so
        ' this overload passes the date check in the other Add.
        Add(New AppLogItemStruct(sourceType, sourceInfo, details))
    End Sub

    ''' <summary>
    ''' Writes the whole batch to the file in one append, then queues each item and starts the timer
    ''' once for the batch; these items are not checked for an unset ItemDateTime.
    ''' </summary>
    Public Sub AddMany(items As List(Of AppLogItemStruct))
        AddManyToFile(items, True)
        For Each item As AppLogItemStruct In items
            If _enableRecentHistory Then _NewItems.Enqueue(item)
        Next
        If _enableRecentHistory Then _DispatcherTimer.Start()
    End Sub

    Public Sub Add(ByVal item As AppLogItemStruct)
        ' An item whose ItemDateTime was never set (a structure not built with the three-argument
        ' constructor holds DateTime.MinValue) is dropped without being written or listed.
        If item.ItemDateTime = Date.MinValue Then Return
        AddToFile(item, True)
        If _enableRecentHistory Then _NewItems.Enqueue(item)
        If _enableRecentHistory Then _DispatcherTimer.Start()   '' *** Causes recentlog to be updated shortly (if not updating)
    End Sub

    ' ******************************************************************************************************
    ' * File handling
    ' ******************************************************************************************************

    <Flags>
    Public Enum FileFlags
        ''' <summary>
        ''' Bit flags combined with Or, e.g. UseFilePerDay Or UseComputerName is 6.
        ''' </summary>
        None = 0
        UseUniqueFileIndex = 1
        UseFilePerDay = 2
        UseComputerName = 4
    End Enum

    Private _AppLogFileName As String
    ''' <summary>
    ''' Counter put into the file name when UseUniqueFileIndex is set; UpdateFileName increments it
    ''' before each candidate name and resets it to 0 on a day change.
    ''' </summary>
    Private _AppLogFileIndex As Int16
    Private _AppLogPath As String
    ''' <summary>
    ''' Date the current file name was built for; AddToFile and AddManyToFile compare it with today
    ''' to decide whether to roll over.
    ''' </summary>
    Private _AppLogLastDate As DateTime
    Private _Flags As FileFlags
    ''' <summary>
    ''' Read only when UpdateFileName runs, so changing it after setup affects only file names built
    ''' later.
    ''' </summary>
    Public FileTitleSuffix As String
    ''' <summary>
    ''' Serialises the day rollover and every file append; SetupLogging replaces it with a new
    ''' object, and the write paths create one if it is still Nothing.
    ''' </summary>
    Private _AppLogLockObject As Object

    Public Function SetupLogging(ByVal logPath As String, Optional flags As FileFlags = FileFlags.UseFilePerDay) As Boolean
        ' Shorthand with no suffix and errors not silenced; by default one file per day.
        Return SetupLogging(logPath, "", flags, False)
    End Function

    ''' <summary>
    ''' Returns False, leaving file logging off, when logPath is empty or the folder cannot be
    ''' created; an existing folder is not an error. On success the first line written is an
    ''' Internal "Logfile created" entry.
    ''' </summary>
    Public Function SetupLogging(ByVal logPath As String, fileTitleSuffix As String, flags As FileFlags, silentMode As Boolean) As Boolean
        ___BRDebug.EnterMethod()
        If logPath = "" Then
            ___BRDebug.ExitMethod("No Log path specified")
            Return False
        End If
        Me._AppLogLockObject = New Object()
        _AppLogPath = logPath
        Try
            Directory.CreateDirectory(_AppLogPath)
        Catch ex As Exception
            ___BRDebug.ReportError("creating the log file path " & _AppLogPath, ex, silentMode)
            ___BRDebug.ExitMethod("Failed to create path")
            Return False
        End Try
        _Flags = flags
        ' Because today's date is set here, the MinValue test in UpdateFileName does not apply
        ' after setup; without UseFilePerDay the date stays fixed until SetupLogging runs again.
        _AppLogLastDate = Now.Date
        Me.FileTitleSuffix = fileTitleSuffix
        UpdateFileName()
        AddToFile(New AppLogItemStruct(AppLogItemStruct.SourceTypeEnum.Internal, "", "Logfile created"), True)
        ___BRDebug.ExitMethod()
        Return True
    End Function

    ''' <summary>
    ''' Builds &lt;folder&gt;\yyyy-MM-dd[-computer][-index][-suffix].log. With UseUniqueFileIndex it
    ''' tries indices upward until a name does not exist yet, e.g. if ...-001-Engine.log exists and
    ''' ...-002-Engine.log does not, the index ends at 2; without that flag the loop runs once.
    ''' </summary>
    Private Sub UpdateFileName()
        ' A new day resets the index, so numbering restarts at 001.
        If (_Flags And FileFlags.UseFilePerDay) Or (_AppLogLastDate = Date.MinValue) Then
            If _AppLogLastDate <> Now.Date Then
                '' *** Day changed
                _AppLogFileIndex = 0
                _AppLogLastDate = Now.Date
            End If
        End If
        Dim fileName As String = ""
        Do
            _AppLogFileIndex += 1
            fileName = String.Format("{0}\{1}", _AppLogPath, _AppLogLastDate.ToString("yyyy-MM-dd"))
            If (_Flags And FileFlags.UseComputerName) Then
                fileName &= "-" & My.Computer.Name
            End If
            If (_Flags And FileFlags.UseUniqueFileIndex) Then
                ' ToString("000") pads the index to three digits, the width the ??? wildcard in
                ' GetFiles and GetAllFiles looks for.
                fileName &= "-" & _AppLogFileIndex.ToString("000")
            End If
            If FileTitleSuffix > "" Then
                fileName &= "-" & FileTitleSuffix
            End If
            fileName &= ".log"
        Loop Until ((_Flags And FileFlags.UseUniqueFileIndex) = 0) OrElse (System.IO.File.Exists(fileName) = False)
        _AppLogFileName = fileName
    End Sub

    Private Sub AddToFile(item As AppLogItemStruct, prefixWithTime As Boolean)
        ' VB compares a Nothing string as equal to "", so before a successful SetupLogging this
        ' returns at once and nothing is written.
        If _AppLogFileName = "" Then Return
        ' Checked once outside the lock and again inside, so only the first thread to see the new
        ' day rebuilds the file name.
        If _AppLogLastDate <> Now.Date And (_Flags And FileFlags.UseFilePerDay) Then
            SyncLock _AppLogLockObject
                If _AppLogLastDate <> Now.Date Then UpdateFileName()
            End SyncLock
        End If
        ___BRDebug.Append("AppLog: " & item.ToString(), DebugMode.Normal, DebugIndent.None)
        Dim txt As New System.Text.StringBuilder
        With txt
            ' A written line looks like 14:05:09|MediaPlayer|Deck A|Started; the time is taken
            ' when writing, not from item.ItemDateTime, and hh on a TimeSpan gives hours 00 to 23.
            If (prefixWithTime) Then
                .Append(DateTime.Now.TimeOfDay.ToString("hh\:mm\:ss") & "|")
            End If
            .AppendFormat("{0}|{1}|{2}", item.SourceType.ToString, item.SourceInfo, item.Details)
        End With
        Try
            If _AppLogLockObject Is Nothing Then
                _AppLogLockObject = New Object
            End If
            SyncLock _AppLogLockObject
                ' AppendAllLines creates the file if needed and adds a line terminator; a failure
                ' is reported silently and the entry is then missing from the file.
                IO.File.AppendAllLines(_AppLogFileName, {txt.ToString})
            End SyncLock
        Catch ex As Exception
            ___BRDebug.ReportError(String.Format("writing an entry ('{0}') to the Log file '{1}'", txt.ToString, _AppLogFileName), ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Same layout and rollover as AddToFile, but every entry in the batch gets the same write time
    ''' and the text is appended in one call under the lock.
    ''' </summary>
    Private Sub AddManyToFile(items As List(Of AppLogItemStruct), prefixWithtime As Boolean)
        If _AppLogFileName = "" Then Return
        If _AppLogLastDate <> Now.Date And (_Flags And FileFlags.UseFilePerDay) Then
            SyncLock _AppLogLockObject
                If _AppLogLastDate <> Now.Date Then UpdateFileName()
            End SyncLock
        End If
        Dim txt As New System.Text.StringBuilder
        With txt
            For Each item As AppLogItemStruct In items
                If (prefixWithtime) Then
                    .Append(DateTime.Now.TimeOfDay.ToString("hh\:mm\:ss") & "|")
                End If
                .AppendFormat("{0}|{1}|{2}", item.SourceType.ToString, item.SourceInfo, item.Details)
                .AppendLine()
            Next
        End With
        Try
            If _AppLogLockObject Is Nothing Then
                _AppLogLockObject = New Object
            End If
            SyncLock _AppLogLockObject
                IO.File.AppendAllLines(_AppLogFileName, {txt.ToString})
            End SyncLock
        Catch ex As Exception
            ___BRDebug.ReportError(String.Format("writing an entry ('{0}') to the Log file '{1}'", txt.ToString, _AppLogFileName), ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Walks day by day from startDate to endDate inclusive, building a search pattern per day that
    ''' follows UpdateFileName's layout; e.g. with UseComputerName and UseUniqueFileIndex and no
    ''' computer name, each day searches yyyy-MM-dd-*-???.log. A startDate after endDate gives an
    ''' empty list.
    ''' </summary>
    Public Shared Function GetFiles(logPath As String, startDate As Date, endDate As Date, fileFlags As FileFlags, Optional computerName As String = Nothing) As List(Of String)
        Dim result As New List(Of String)
        Dim dte As Date = startDate
        Do While dte <= endDate
            Dim fileFilter As String = dte.ToString("yyyy-MM-dd")
            If (fileFlags And FileFlags.UseComputerName) Then
                If computerName > "" Then
                    fileFilter &= "-" & computerName
                Else
                    fileFilter &= "-*"
                End If
            End If
            If (fileFlags And FileFlags.UseUniqueFileIndex) Then
                fileFilter &= "-???"
            End If
            fileFilter &= ".log"
            Dim files = Directory.EnumerateFiles(logPath, fileFilter)
            If files.Count > 0 Then
                result.AddRange(files)
            End If
            dte = dte.AddDays(1)
        Loop
        Return result
    End Function

    ''' <summary>
    ''' Same pattern as GetFiles with * in place of the date, so files of every day are returned.
    ''' </summary>
    Public Shared Function GetAllFiles(logPath As String, fileFlags As FileFlags, Optional computerName As String = Nothing) As List(Of String)
        Dim result As New List(Of String)
        Dim fileFilter As String = "*"
        If (fileFlags And FileFlags.UseComputerName) Then
            If computerName > "" Then
                fileFilter &= "-" & computerName
            Else
                fileFilter &= "-*"
            End If
        End If
        If (fileFlags And FileFlags.UseUniqueFileIndex) Then
            fileFilter &= "-???"
        End If
        fileFilter &= ".log"
        Dim files = Directory.EnumerateFiles(logPath, fileFilter)
        If files.Count > 0 Then
            result.AddRange(files)
        End If
        Return result
    End Function

    ' ******************************************************************************************************
    ' * Contructors
    ' ******************************************************************************************************

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Passing False keeps the log file-only: nothing is queued, the timer never starts, and
    ''' RecentItems stays empty.
    ''' </summary>
    Public Sub New(ByVal enableRecentHistory As Boolean)
        _enableRecentHistory = enableRecentHistory
    End Sub

    ''' <summary>
    ''' Reads every file GetFiles finds for that one day, for any computer name, and joins their
    ''' entries in enumeration order. Returns Nothing rather than an empty list when no file
    ''' matches; a file that fails to read adds nothing.
    ''' </summary>
    Public Shared Function ReadLogItems(logPath As String, logDate As DateTime, fileFlags As AppLog.FileFlags, silentMode As Boolean) As List(Of AppLogItemStruct)
        ___BRDebug.EnterMethod("logPath:" & logPath & ", logDate:" & logDate.ToString & ", flags: " & fileFlags.ToString)
        Dim files As List(Of String) = AppLog.GetFiles(logPath, logDate, logDate, fileFlags, Nothing)
        If files Is Nothing OrElse Not files.Any Then
            ___BRDebug.ExitMethod("No files found")
            Return Nothing
        End If
        Dim result As New List(Of AppLogItemStruct)
        For Each file As String In files
            Dim items As List(Of AppLogItemStruct) = AppLog.ReadLogItems(file, silentMode)
            If items IsNot Nothing AndAlso items.Count > 0 Then
                result.AddRange(items)
            End If
        Next
        ___BRDebug.ExitMethod("Returning " & result.Count)
        Return result
    End Function

    ''' <summary>
    ''' Returns Nothing if the file cannot be read and an empty list for an empty file; blank lines
    ''' are skipped.
    ''' </summary>
    Public Shared Function ReadLogItems(logfile As String, silentMode As Boolean) As List(Of AppLogItemStruct)
        ___BRDebug.EnterMethod("logFile:" & logfile & "")
        Try
            Dim result As New List(Of AppLogItemStruct)
            Dim fileContents As String = IO.File.ReadAllText(logfile)
            If fileContents > "" Then
                For Each line As String In Split(fileContents, vbCrLf)
                    If line > "" Then
                        ' Each item starts with ItemDateTime set to the moment of reading and
                        ' SourceType General; these remain when the line does not replace them.
                        Dim item As New AppLogItemStruct(AppLogItemStruct.SourceTypeEnum.General, "", "")
                        Dim cursor As Long = 0
                        ' ParseLine is given "|" as the separator and updates cursor; the code
                        ' below treats a cursor of 0 as meaning there is no further field.
                        Dim tag As String = ParseLine(line, 0, "|", cursor, True, True)
                        ' A first field such as 14:05:09, as AddToFile writes, is a time of day;
                        ' anything else is taken as the source type name.
                        If tag.Length = 8 AndAlso tag.Substring(2, 1) = ":" Then
                            '' *** Old style first item is local time of day
                            Try
                                ' Only the time of day is kept, added to DateTime.MinValue; an
                                ' unparsable time is ignored and the reading time stays.
                                item.ItemDateTime = DateTime.MinValue + TimeSpan.Parse(tag)
                            Catch ex As Exception

                            End Try
                            If cursor > 0 Then
                                '' *** Next item is Source Type
                                Dim sourceTypeStr As String = ParseLine(line, cursor + 1, "|", cursor, True, True)
                                If sourceTypeStr > "" Then
                                    ' TryParse ignores case; a name it cannot match sets
                                    ' SourceType to the enum default, Internal, because the out
                                    ' value is copied back into the property.
                                    [Enum].TryParse(Of AppLogItemStruct.SourceTypeEnum)(sourceTypeStr, True, item.SourceType)
                                End If
                            End If
                        Else
                            '' *** New style, first item is Source Type (avoiding serialization for holding text with datatype)
                            [Enum].TryParse(Of AppLogItemStruct.SourceTypeEnum)(tag, True, item.SourceType)
                        End If
                        If cursor > 0 Then
                            '' *** Next item is Source Info
                            item.SourceInfo = ParseLine(line, cursor + 1, "|", cursor, True, True)
                        End If
                        ' Details take the rest of the line from cursor, so any further "|"
                        ' characters stay inside Details.
                        If cursor > 0 Then
                            '' *** Remainder is Details
                            item.Details = line.Substring(cursor)
                        End If
                        result.Add(item)
                    End If
                Next
            End If
            ___BRDebug.ExitMethod("Returning " & result.Count)
            Return result
        Catch ex As Exception
            ___BRDebug.ReportError("reading the entries from the Log File", ex, silentMode)
            Return Nothing
        End Try
    End Function

End Class

''' <summary>
''' A value type, so each queue, list and file write works with its own copy; ItemDateTime holds
''' DateTime.MinValue until the three-argument constructor or its setter assigns it.
''' </summary>
Public Structure AppLogItemStruct
    ''' <summary>
    ''' Files store these members by name and ReadLogItems parses them back by name, so renaming a
    ''' member stops older lines from matching.
    ''' </summary>
    Public Enum SourceTypeEnum
        [Internal] = 0
        General = 1
        MediaEngine = 2
        MediaPlayer = 3
        MyriadPlayout = 4
        MediaEngineHost = 5
        PlayoutHost = 6

        Ocp = 11

    End Enum

    Public Property ItemDateTime As DateTime
    Public Property SourceType As SourceTypeEnum
    Public Property SourceInfo As String
    Public Property Details As String

    Public ReadOnly Property SourceString As String
        Get
            ' E.g. MediaPlayer with SourceInfo "Deck A" gives "MediaPlayer Deck A"; an empty or
            ' Nothing SourceInfo gives just "MediaPlayer".
            Return SourceType.ToString & If(SourceInfo > "", " " & SourceInfo, "")
        End Get
    End Property

    Public Sub New(sourceType As SourceTypeEnum, sourceInfo As String, details As String)
        Me.ItemDateTime = Now
        Me.SourceType = sourceType
        Me.SourceInfo = sourceInfo
        Me.Details = details
    End Sub

    ''' <summary>
    ''' Space-separated form, used by AddToFile for the debug output, not for the pipe-separated
    ''' file line.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return String.Format("{0} {1} {2}", SourceType.ToString, SourceInfo, Details)
    End Function

    Public ReadOnly Property InfoAndDetails As String
        Get
            Return String.Format("{0}: {1}", SourceInfo, Details)
        End Get
    End Property

End Structure
