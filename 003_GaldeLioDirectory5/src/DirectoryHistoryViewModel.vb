Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports GaldeLio.Common5

''' <summary>
''' Searches the Directory event log with the choices in SearchParams; the lists offer the
''' registered application areas and events, the users and the computers to choose from.
''' </summary>
Public Class DirectoryHistoryViewModel
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>The Key of the first item of each list, which matches everything.</summary>
    Private Const ANY_KEY As Integer = -1

    ''' <summary>
    ''' Holds area names keyed by ApplicationAreaId. InitialiseAsync reads them once, and they feed
    ''' the ApplicationAreas list. SearchDirectoryAsync uses them to name each result, and falls
    ''' back to the id as text when a name is missing.
    ''' </summary>
    Private ReadOnly _AreaNames As New Dictionary(Of Integer, String)
    ''' <summary>
    ''' Each event name is keyed by its (area id, event id) pair, so the same event id under two
    ''' areas keeps two names. FillEvents picks one area's entries by Item1.
    ''' </summary>
    Private ReadOnly _EventNames As New Dictionary(Of Tuple(Of Integer, Integer), String)
    ''' <summary>
    ''' Maps contact references to login names. The Contacts list is filled from it, and each search
    ''' result looks its contact up here.
    ''' </summary>
    Private ReadOnly _ContactNames As New Dictionary(Of Integer, String)

    Public Sub New(directoryDb As DirectoryDatabase)
        Me.DirectoryDatabase = directoryDb
    End Sub

    Public ReadOnly Property DirectoryDatabase As DirectoryDatabase

    Public ReadOnly Property Results As New ObservableCollection(Of EventItemViewModel)

    Public ReadOnly Property ApplicationAreas As New ObservableCollection(Of BrComboBoxItem)
    Public ReadOnly Property Events As New ObservableCollection(Of BrComboBoxItem)
    Public ReadOnly Property Contacts As New ObservableCollection(Of BrComboBoxItem)
    Public ReadOnly Property Computers As New ObservableCollection(Of BrComboBoxItem)

    ''' <summary>
    ''' The field is WithEvents so that _SearchParams_PropertyChanged can refill Events whenever the
    ''' chosen application area changes.
    ''' </summary>
    Private WithEvents _SearchParams As New EventsSearchParams
    Public ReadOnly Property SearchParams As EventsSearchParams
        Get
            Return _SearchParams
        End Get
    End Property

    ''' <summary>
    ''' The flag is set at the start of InitialiseAsync, not at its end. A search therefore triggers
    ''' at most one initialise, even when that initialise throws part way through.
    ''' </summary>
    Private _IsInitialised As Boolean

    ''' <summary>Reads the names the lists offer.</summary>
    Public Async Function InitialiseAsync(silentMode As Boolean) As Task
        _IsInitialised = True
        ' Both name lookups share one connection. Each reader is disposed by its Using before the
        ' next command runs, because a SqlConnection normally allows only one open reader at a
        ' time.
        Using connection As SqlConnection = Await DirectoryDatabase.SqlConnectionSettings.GetDatabaseConnectionAsync(DirectoryDatabase.DatabaseName, silentMode)
            Using command As New SqlCommand("SELECT [ApplicationAreaId],[Description] FROM [ApplicationAreas]", connection)
                Using reader = Await command.ExecuteReaderAsync()
                    While Await reader.ReadAsync()
                        ' The & "" turns a DBNull description into an empty string. Assigning by
                        ' key means a repeated area id keeps the last row read.
                        _AreaNames(reader("ApplicationAreaId")) = reader("Description") & ""
                    End While
                End Using
            End Using
            Using command As New SqlCommand("SELECT [ApplicationAreaId],[EventId],[Description] FROM [ApplicationEvents]", connection)
                Using reader = Await command.ExecuteReaderAsync()
                    While Await reader.ReadAsync()
                        _EventNames(Tuple.Create(CInt(reader("ApplicationAreaId")), CInt(reader("EventId")))) = reader("Description") & ""
                    End While
                End Using
            End Using
        End Using
        FillList(ApplicationAreas, _AreaNames)
        For Each contact In Await DirectoryDatabase.ReadContactLoginNamesAsync(silentMode)
            _ContactNames(contact.Key) = contact.Value
        Next
        FillList(Contacts, _ContactNames)
        Dim computerNames = Await DirectoryDatabase.ReadLocationNamesAsync(silentMode)
        ' Computers get no database id: each name's key is its position in the returned list, e.g.
        ' names "PC1", "PC2" get keys 0 and 1. That is why CreateSearchCommand filters computers
        ' by Value.
        FillList(Computers, computerNames.Select(Function(name, index) New KeyValuePair(Of Integer, String)(index, name)))
        ' This call runs last because it needs _EventNames and also sets SearchParams.EventType.
        FillEvents()
    End Function

    ''' <summary>
    ''' Clears the list, puts "&lt;All&gt;" with key -1 first, then adds the items sorted by their
    ''' text. Index 0 is therefore always "&lt;All&gt;", which FillEvents relies on.
    ''' </summary>
    Private Shared Sub FillList(list As ObservableCollection(Of BrComboBoxItem), items As IEnumerable(Of KeyValuePair(Of Integer, String)))
        list.Clear()
        list.Add(New BrComboBoxItem With {.Key = ANY_KEY, .Value = "<All>"})
        For Each item In items.OrderBy(Function(i) i.Value)
            list.Add(New BrComboBoxItem With {.Key = item.Key, .Value = item.Value})
        Next
    End Sub

    ''' <summary>Offers the events of the chosen application area.</summary>
    Private Sub FillEvents()
        ' With no area chosen, or with "<All>" chosen, the key is -1. Only events stored under
        ' area -1 then match, so normally just "<All>" is offered.
        Dim areaKey = If(SearchParams.ApplicationArea?.Key, ANY_KEY)
        FillList(Events, From e In _EventNames Where e.Key.Item1 = areaKey Select New KeyValuePair(Of Integer, String)(e.Key.Item2, e.Value))
        ' The event choice goes back to "<All>" on every refill, so an event id from the previous
        ' area is never kept in the search.
        SearchParams.EventType = Events(0)
    End Sub

    Private Sub _SearchParams_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _SearchParams.PropertyChanged
        If e.PropertyName = "ApplicationArea" Then FillEvents()
    End Sub

    ''' <summary>
    ''' This Async Sub is for callers that cannot await. It catches everything here, because an
    ''' exception from an Async Sub would otherwise reach no caller.
    ''' </summary>
    Public Async Sub SearchDirectory()
        Try
            Await SearchDirectoryAsync()
        Catch ex As Exception
            ReportError("searching the Directory history", ex, False)
        End Try
    End Sub

    ''' <summary>Fills Results with the matching events, newest first.</summary>
    Public Async Function SearchDirectoryAsync() As Task
        ' Loads the lists on first use, not silently, for a search made before InitialiseAsync.
        If Not _IsInitialised Then Await InitialiseAsync(False)
        ' Only the references are read under this connection, in the query's newest-first order.
        ' Each full event is read afterwards by ReadEventAsync, once this connection is closed.
        Dim references As New List(Of Integer)
        Using connection As SqlConnection = Await DirectoryDatabase.SqlConnectionSettings.GetDatabaseConnectionAsync(DirectoryDatabase.DatabaseName, False)
            Using command As SqlCommand = CreateSearchCommand(SearchParams)
                command.Connection = connection
                Using reader = Await command.ExecuteReaderAsync()
                    While Await reader.ReadAsync()
                        references.Add(reader.GetInt32(0))
                    End While
                End Using
            End Using
        End Using
        ' Results are cleared only after the query succeeded, so a failing query leaves the
        ' previous results on show.
        Results.Clear()
        For Each reference In references
            Dim item = Await DirectoryDatabase.ReadEventAsync(reference, False)
            ' A reference for which ReadEventAsync returns Nothing is skipped and not shown.
            If item Is Nothing Then Continue For
            Dim contactName As String = Nothing
            _ContactNames.TryGetValue(item.ContactReference, contactName)
            ' Missing names fall back to the id as text: area 7 with no row in ApplicationAreas
            ' shows "7". An unknown contact leaves ActionDescription as Nothing.
            Results.Add(New EventItemViewModel With {
                .EventItem = item,
                .ApplicationAreaName = If(_AreaNames.ContainsKey(item.ApplicationAreaId), _AreaNames(item.ApplicationAreaId), CStr(item.ApplicationAreaId)),
                .EventName = If(_EventNames.ContainsKey(Tuple.Create(item.ApplicationAreaId, item.EventId)), _EventNames(Tuple.Create(item.ApplicationAreaId, item.EventId)), CStr(item.EventId)),
                .ActionDescription = contactName
            })
        Next
    End Function

    ''' <summary>
    ''' The query for the references of the events that match the search choices: the local
    ''' date range always, each other choice when it is made.
    ''' </summary>
    Friend Shared Function CreateSearchCommand(search As EventsSearchParams) As SqlCommand
        ' The command gets no connection here; SearchDirectoryAsync attaches one before executing
        ' it.
        Dim command As New SqlCommand
        ' StartDate and EndDate are local times converted to UTC for EventDateTimeUtc. BETWEEN
        ' includes both ends.
        Dim where As New List(Of String) From {"[EventDateTimeUtc] BETWEEN @StartUtc AND @EndUtc"}
        command.Parameters.AddWithValue("@StartUtc", search.StartDate.ToUniversalTime)
        command.Parameters.AddWithValue("@EndUtc", search.EndDate.ToUniversalTime)
        ' The lambda keeps each condition together with its parameter. User values only ever go in
        ' as parameters, and only fixed column text is written into the SQL.
        Dim addCondition = Sub(condition As String, name As String, value As Object)
                               where.Add(condition)
                               command.Parameters.AddWithValue(name, value)
                           End Sub
        If search.ApplicationArea IsNot Nothing AndAlso search.ApplicationArea.Key <> ANY_KEY Then addCondition("[ApplicationAreaId] = @ApplicationAreaId", "@ApplicationAreaId", search.ApplicationArea.Key)
        If search.EventType IsNot Nothing AndAlso search.EventType.Key <> ANY_KEY Then addCondition("[EventId] = @EventId", "@EventId", search.EventType.Key)
        ' Any adds no condition; any other choice is compared as its integer value.
        If search.SuccessType <> EventsSearchParams.DirectoryEventStatusTypeEnum.Any Then addCondition("[Status] = @Status", "@Status", CInt(search.SuccessType))
        If search.Contact IsNot Nothing AndAlso search.Contact.Key <> ANY_KEY Then addCondition("[ContactReference] = @ContactReference", "@ContactReference", search.Contact.Key)
        ' The computer is matched by its name, since its Key is only its position in the list.
        If search.Computer IsNot Nothing AndAlso search.Computer.Key <> ANY_KEY Then addCondition("[LocationName] = @LocationName", "@LocationName", search.Computer.Value)
        ' The trimmed station name matches anywhere in the column: " Studio " becomes "%Studio%".
        If Not String.IsNullOrWhiteSpace(search.StationName) Then addCondition("[StationName] LIKE @StationName", "@StationName", $"%{search.StationName.Trim}%")
        If Not String.IsNullOrWhiteSpace(search.Notes) Then
            If search.NotesIsWholeWord Then
                ' Padding both sides with spaces lets a word at the start or end match. Notes
                ' "reset password" become " reset password ", which matches "% password %", while
                ' "passwords" would not.
                addCondition("(' ' + [Notes] + ' ') LIKE @Notes", "@Notes", $"% {search.Notes.Trim} %")
            Else
                addCondition("[Notes] LIKE @Notes", "@Notes", $"%{search.Notes.Trim}%")
            End If
        End If
        ' All conditions are joined with AND, and the newest events come first.
        command.CommandText = $"SELECT [Reference] FROM [Events] WHERE {String.Join(" AND ", where)} ORDER BY [EventDateTimeUtc] DESC"
        Return command
    End Function

End Class
