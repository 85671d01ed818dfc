' Keeps the state of one open Myriad database connection: media engine settings, file locations,
' connection strings, a housekeeping timer, cancellation sources for background media jobs, and
' the linked play log, media and notification objects. CloseDatabase tears this state down in a
' set order. It first stops work that could still touch the database, then records the last access
' while the connection details are still known, then detaches the linked objects and clears the
' strings. CheckExternalInfoTypesTable and CheckNoteTypesTable bring two lookup tables into line
' with their enums over a caller-supplied open SqlConnection. Each reads the existing rows,
' inserts missing values and rewrites changed descriptions.
Imports System.IO
Imports GaldeLio.Common5
Imports GaldeLio.Directory5
Imports GaldeLio.Directory5.CategoryInfo
Imports GaldeLio.Directory5.Media
Imports GaldeLio.Directory5.StationMetadata
Imports GaldeLio.LicensingCore5
Imports GaldeLio.Multimedia5.WaveIO
Imports GaldeLio.MyriadCore5
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Device.Location
Imports System.Net.Http
Imports System.Threading
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadMediaEngineCore5.NoteType
Imports CsvHelper
Imports HtmlAgilityPack
Imports IniFile
Imports MailKit.Net.Smtp
Imports MailKit.Security
Imports GaldeLio.Common5.Logging.Items
Imports MimeKit
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports PushoverDotNet
Imports Xceed.Wpf.Toolkit

<LicenseProvider(GetType(DBCoreLicenseProvider))>
Partial Public Class MyriadDatabase
    Inherits MyriadDatabaseBase

    ''' <summary>
    ''' Backing field for MediaEngineSettings; the private setter raises PropertyChanged only when a
    ''' different instance is assigned.
    ''' </summary>
    Private _MediaEngineSettings As MediaEngineSettings

    ''' <summary>
    ''' Backing field for FileLocations; assigning through the property also pushes the favourites
    ''' folder into DbCoreShared.
    ''' </summary>
    Private _FileLocations As SharedSettings.FileLocationsClass

    Private Const MYRIAD5_DB_VERSIONNUMBER As Single = 5.00066F

    Private _SendStatisticsOnOpen As Boolean

    ''' <summary>
    ''' Declared WithEvents so a Handles clause can bind to its events; reassigning the field moves
    ''' that binding to the new timer, and setting it to Nothing removes it.
    ''' </summary>
    Private WithEvents HouseKeepingTimer As System.Timers.Timer

    Private _LastDatabaseAccessedTimer As DateTime

    Private _LastHousekeepingCheckedDateTimeUtc As DateTime

    Private Const UPDATE_LASTACCESSED_INTERVALSECS As Integer = 120

    ''' <summary>
    ''' Cancelled by CloseDatabase so a running recycle cleanup can stop when the database closes.
    ''' </summary>
    Private _CleanupMediaRecycleCTS As CancellationTokenSource

    ''' <summary>
    ''' Cancelled by CloseDatabase alongside _CleanupMediaRecycleCTS.
    ''' </summary>
    Private _DeleteExpiredMediaCTS As CancellationTokenSource

    Private _MyriadMedia As MyriadMedia

    Private _MyriadPlayLog As MyriadPlayLog

    Private _NotificationManager As Notifications.Manager

    Private Const PRODUCT_NAME As String = "BR.MyriadDatabaseCore5"

    Private Shared _lastDesignContext As LicenseContext

    Public Event LogActionEvent As Action(Of MyriadDatabase, EventItem)

    Private _LocationId As Integer

    Private _ScheduleStorage As Schedule.Storage

    Private _ImporterGroupStorage As ImporterGroups.Storage

    Private _AdvertsStorage As Adverts.Storage

    Private _AdvertBreaksStorage As AdvertBreaks.Storage

    ''' <summary>
    ''' Shared by every MyriadDatabase instance and keyed by connection string; ConcurrentDictionary
    ''' allows access from several threads without extra locking.
    ''' </summary>
    Private Shared ReadOnly _DependencyConnectionStrings As New ConcurrentDictionary(Of String, Boolean)

    Private Shared _licenseChecked As Boolean = False

    Public Property MediaEngineSettings As MediaEngineSettings
        Get
            Return _MediaEngineSettings
        End Get
        Private Set(value As MediaEngineSettings)
            ' Reference comparison: assigning the same instance again raises no notification.
            If _MediaEngineSettings IsNot value Then
                _MediaEngineSettings = value
                NotifyPropertyChanged("MediaEngineSettings")
            End If
        End Set
    End Property

    Public Function GetDatabaseConnectionString() As String
        Return _DatabaseConnectionString
    End Function

    Public Property ServerConnectionString As String
        Get
            Return _ServerConnectionString
        End Get
        Private Set(value As String)
            ' The Nothing check avoids calling Equals on a null field on first assignment.
            ' Assigning Nothing over an existing value still counts as a change, because
            ' Equals(Nothing) is False.
            If _ServerConnectionString Is Nothing OrElse Not _ServerConnectionString.Equals(value) Then
                _ServerConnectionString = value
                NotifyPropertyChanged("ServerConnectionString")
            End If
        End Set
    End Property

    Public Property FileLocations As SharedSettings.FileLocationsClass
        Get
            Return _FileLocations
        End Get
        Set(value As SharedSettings.FileLocationsClass)
            ' When value is Nothing, the favourites directory becomes "" through the
            ' null-conditional If, so DbCoreShared never receives Nothing from here.
            If _FileLocations Is Nothing OrElse Not _FileLocations.Equals(value) Then
                _FileLocations = value
                DbCoreShared.SharedFavouritesDirectory = If(value?.Favourites, "")
                NotifyPropertyChanged("FileLocations")
            End If
        End Set
    End Property

    ''' <summary>
    ''' True only when a cache is enabled and has a non-blank path; for example, enabled with
    ''' LocalCache set to "  " gives False, and so does Nothing for FileLocations.
    ''' </summary>
    Public Function IsLocalCacheActive() As Boolean
        If _FileLocations Is Nothing Then
            Return False
        End If
        With _FileLocations
            If Not .IsLocalCacheEnabled Then
                Return False
            ElseIf String.IsNullOrWhiteSpace(.LocalCache) Then
                Return False
            Else
                Return True
            End If
        End With
    End Function

    ''' <summary>
    ''' The timer is stopped first so housekeeping cannot start during teardown. The last-accessed
    ''' update at the next step needs _DatabaseConnectionString and DatabaseSettings, so it must
    ''' come before they are cleared below.
    ''' </summary>
    Public Sub CloseDatabase()
        StopHouseKeepingTimer()

        ' Cancel exceptions are swallowed so a failed cancel cannot stop the rest of the shutdown.
        If _CleanupMediaRecycleCTS IsNot Nothing Then
            Try
                _CleanupMediaRecycleCTS.Cancel()
            Catch ex As Exception
            End Try
        End If

        If _DeleteExpiredMediaCTS IsNot Nothing Then
            Try
                _DeleteExpiredMediaCTS.Cancel()
            Catch ex As Exception
            End Try
        End If

        ' In VB a string compared with "" using > is True for any non-empty string and False for
        ' Nothing, so this skips the update when no database was opened.
        If _DatabaseConnectionString > "" AndAlso Me.DatabaseSettings IsNot Nothing Then
            UpdateDatabaseLastAccessedAsync(True)
        End If

        ' The play log's back-reference to this database is cleared before the PlayLog property is
        ' released.
        If _MyriadPlayLog IsNot Nothing Then
            _MyriadPlayLog.MyriadDatabase = Nothing
            PlayLog = Nothing
        End If

        If _NotificationManager IsNot Nothing Then
            _NotificationManager.Shutdown()
            NotificationManager = Nothing
        End If

        ' Each shared playout log is shut down before the dictionary is emptied, so no log is
        ' dropped while still running.
        For Each playoutLog As MyriadLog In _SharedPlayoutLogDictionary.Values
            playoutLog.Shutdown()
        Next
        _SharedPlayoutLogDictionary.Clear()

        _SharedStationSettingsDictionary.Clear()

        If _MyriadMedia IsNot Nothing Then
            _MyriadMedia.MyriadDatabase = Nothing
            Me.Media = Nothing
        End If

        ' The DatabaseSettings property is set only when there is something to clear, which avoids
        ' a needless assignment.
        If Me.DatabaseSettings IsNot Nothing Then
            Me.DatabaseSettings = Nothing
        End If

        ' The field is cleared directly, while ServerConnectionString goes through its setter and
        ' raises PropertyChanged unless it already holds "".
        _DatabaseConnectionString = ""
        ServerConnectionString = ""
        DatabaseName = ""
    End Sub

    Public Property SendStatisticsOnOpen As Boolean
        Get
            Return _SendStatisticsOnOpen
        End Get
        Set(value As Boolean)
            _SendStatisticsOnOpen = value
        End Set
    End Property

    ''' <summary>
    ''' Each call builds a new one-shot timer: with AutoReset False it fires once, 10000 ms (10 s)
    ''' after Start.
    ''' </summary>
    Public Sub StartHousekeepingTimer()
        HouseKeepingTimer = New System.Timers.Timer(10000) With {.AutoReset = False}
        HouseKeepingTimer.Start()
    End Sub

    ''' <summary>
    ''' Can be called repeatedly; after the first call the field is Nothing and nothing more
    ''' happens.
    ''' </summary>
    Public Sub StopHouseKeepingTimer()
        If HouseKeepingTimer IsNot Nothing Then
            HouseKeepingTimer.Stop()
            HouseKeepingTimer = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Returns False only when no connection is supplied or an error escapes the inner handlers. A
    ''' failed read, insert or update is reported through ___BRDebug with silentMode and skipped,
    ''' and the method still returns True.
    ''' </summary>
    Private Function CheckExternalInfoTypesTable(connection As SqlConnection, silentMode As Boolean) As Boolean
        ___BRDebug.EnterMethod()

        If connection Is Nothing Then
            ___BRDebug.ExitMethod("No Connection supplied")
            Return False
        End If

        Try
            ' Holds each row read, as a pair of enum value and stored description, for comparison
            ' against the enum below.
            Dim externalInfoTypes As New List(Of Tuple(Of ExternalInfoTypesEnum, String))

            Using readCommand As New SqlCommand("Select ExternalInfoType, Description FROM ExternalInfoTypes ORDER BY ExternalInfoType ASC", connection)
                Try
                    Using reader As SqlDataReader = readCommand.ExecuteReader()
                        While reader.Read()
                            ' The defaults given to DatabaseFn.SafeItem are 0 for the type and ""
                            ' for the description.
                            Dim externalInfoType As Tuple(Of ExternalInfoTypesEnum, String) = Tuple.Create(DatabaseFn.SafeItem(Of ExternalInfoTypesEnum)(reader, "ExternalInfoType", CType(0, ExternalInfoTypesEnum)), DatabaseFn.SafeItem(reader, "Description", ""))
                            externalInfoTypes.Add(externalInfoType)
                        End While
                        reader.Close()
                    End Using
                Catch ex As Exception
                    ___BRDebug.ReportError("reading the ExternalInfoTypes from the database", ex, silentMode)
                End Try
            End Using

            ' The insert and update commands are built once with placeholder parameters and reused
            ' for every enum value; only the parameter values change in the loop.
            Dim insertCommand As New SqlCommand("INSERT INTO [ExternalInfoTypes] ([ExternalInfoType],[Description]) VALUES(@ExternalInfoType,@Description)", connection)
            insertCommand.Parameters.Add("@ExternalInfoType", SqlDbType.Int).Value = 0
            insertCommand.Parameters.Add("@Description", SqlDbType.NVarChar).Value = ""

            Dim updateCommand As New SqlCommand("UPDATE [dbo].[ExternalInfoTypes] Set [Description]=@Description WHERE [ExternalInfoType]=@ExternalInfoType", connection)
            updateCommand.Parameters.Add("@ExternalInfoType", SqlDbType.Int).Value = 0
            updateCommand.Parameters.Add("@Description", SqlDbType.NVarChar).Value = ""

            ' For each enum value: with no row, a row is inserted with its enum description. With
            ' a row whose description differs, only the description is updated; for example, a
            ' stored (1, "Old") becomes (1, "New") when value 1 is described as "New". Rows whose
            ' value is not in the enum are left untouched.
            For Each infoType As ExternalInfoTypesEnum In [Enum].GetValues(GetType(ExternalInfoTypesEnum))
                If (From n In externalInfoTypes Where n.Item1 = infoType Select n).FirstOrDefault() Is Nothing Then
                    insertCommand.Parameters("@ExternalInfoType").Value = infoType
                    insertCommand.Parameters("@Description").Value = EnumFunctions.GetEnumDescription(infoType)
                    Try
                        insertCommand.ExecuteNonQuery()
                    Catch ex As Exception
                        ___BRDebug.ReportError(String.Format("adding the ExternalInfo type {0} To the database", EnumFunctions.GetEnumDescription(infoType)), ex, silentMode)
                    End Try
                ElseIf (From n In externalInfoTypes Where n.Item1 = infoType AndAlso n.Item2 <> EnumFunctions.GetEnumDescription(infoType) Select n).FirstOrDefault() IsNot Nothing Then
                    updateCommand.Parameters("@ExternalInfoType").Value = infoType
                    updateCommand.Parameters("@Description").Value = EnumFunctions.GetEnumDescription(infoType)
                    Try
                        updateCommand.ExecuteNonQuery()
                    Catch ex As Exception
                        ___BRDebug.ReportError(String.Format("updating the ExternalInfo type {0} In the database", EnumFunctions.GetEnumDescription(infoType)), ex, silentMode)
                    End Try
                End If
            Next

            ' These commands are not in Using blocks, so they are disposed here after the loop.
            insertCommand.Dispose()
            insertCommand = Nothing
            updateCommand.Dispose()
            updateCommand = Nothing

            ___BRDebug.ExitMethod("Success")
            Return True
        Catch ex As Exception
            ___BRDebug.ReportError("creating a query To read the ExternalInfoTypes from the database", ex, silentMode)
            ___BRDebug.ExitMethod("Failed To read")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same read, insert-missing and update-changed pass as CheckExternalInfoTypesTable, applied to
    ''' the NoteTypes table and NoteType.NotesTypeEnum.
    ''' </summary>
    Private Function CheckNoteTypesTable(connection As SqlConnection, silentMode As Boolean) As Boolean
        ___BRDebug.EnterMethod()

        If connection Is Nothing Then
            ___BRDebug.ExitMethod("No Connection supplied")
            Return False
        End If

        Try
            Dim noteTypes As New List(Of NoteType)

            Using readCommand As New SqlCommand("Select NoteType,Description FROM NoteTypes ORDER BY NoteType ASC", connection)
                Try
                    Using reader As SqlDataReader = readCommand.ExecuteReader()
                        While reader.Read()
                            ' The stored integer is cast to NotesTypeEnum, with 0 and "" as the
                            ' defaults given to SafeItem; rows are kept as NoteType objects for
                            ' the comparison below.
                            Dim readNoteType As New NoteType(CType(DatabaseFn.SafeItem(Of Integer)(reader, "NoteType", 0), NoteType.NotesTypeEnum), DatabaseFn.SafeItem(reader, "Description", ""))
                            noteTypes.Add(readNoteType)
                        End While
                        reader.Close()
                    End Using
                Catch ex As Exception
                    ___BRDebug.ReportError("reading the NoteTypes from the database", ex, silentMode)
                End Try
            End Using

            Dim insertCommand As New SqlCommand("INSERT INTO [NoteTypes] ([NoteType],[Description]) VALUES(@NoteType,@Description)", connection)
            insertCommand.Parameters.Add("@NoteType", SqlDbType.Int).Value = 0
            insertCommand.Parameters.Add("@Description", SqlDbType.NVarChar).Value = ""

            Dim updateCommand As New SqlCommand("UPDATE [dbo].[NoteTypes] Set [Description]=@Description WHERE [NoteType]=@NoteType", connection)
            updateCommand.Parameters.Add("@NoteType", SqlDbType.Int).Value = 0
            updateCommand.Parameters.Add("@Description", SqlDbType.NVarChar).Value = ""

            ' A missing value is inserted and a changed description is updated; values already
            ' matching their enum description cause no database write.
            For Each notesType As NoteType.NotesTypeEnum In [Enum].GetValues(GetType(NoteType.NotesTypeEnum))
                If (From n In noteTypes Where n.NoteType = notesType Select n).FirstOrDefault() Is Nothing Then
                    insertCommand.Parameters("@NoteType").Value = notesType
                    insertCommand.Parameters("@Description").Value = EnumFunctions.GetEnumDescription(notesType)
                    Try
                        insertCommand.ExecuteNonQuery()
                    Catch ex As Exception
                        ___BRDebug.ReportError(String.Format("adding the note type {0} To the database", EnumFunctions.GetEnumDescription(notesType)), ex, silentMode)
                    End Try
                ElseIf (From n In noteTypes Where n.NoteType = notesType AndAlso n.Description <> EnumFunctions.GetEnumDescription(notesType) Select n).FirstOrDefault() IsNot Nothing Then
                    updateCommand.Parameters("@NoteType").Value = notesType
                    updateCommand.Parameters("@Description").Value = EnumFunctions.GetEnumDescription(notesType)
                    Try
                        updateCommand.ExecuteNonQuery()
                    Catch ex As Exception
                        ___BRDebug.ReportError(String.Format("updating the note type {0} In the database", EnumFunctions.GetEnumDescription(notesType)), ex, silentMode)
                    End Try
                End If
            Next

            ' Disposed explicitly because the commands were created outside Using blocks.
            insertCommand.Dispose()
            insertCommand = Nothing
            updateCommand.Dispose()
            updateCommand = Nothing

            ___BRDebug.ExitMethod("Success")
            Return True
        Catch ex As Exception
            ___BRDebug.ReportError("creating a query To read the NoteTypes from the database", ex, silentMode)
            ___BRDebug.ExitMethod("Failed To read")
            Return False
        End Try
    End Function

End Class
