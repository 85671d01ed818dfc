Imports System.Threading
Imports System.Windows
Imports System.Windows.Input

Namespace Common5
''' <summary>
''' Lists the databases of one type on a server and lets the user choose one (or, when the
''' parameters allow editing, type a name).
''' </summary>
Public Class SelectDatabaseWindow

    ''' <summary>
    ''' When the caller supplies params, this is the caller's own object. Selections made in the
    ''' list are therefore written into it, even if the dialog is later cancelled.
    ''' </summary>
    Private ReadOnly _Params As SelectDatabaseParams
    Private ReadOnly _ConnectionString As String
    Private ReadOnly _DatabaseType As DatabaseDescription.DatabaseTypeEnum

    ''' <summary>
    ''' The constructor is private, so the window is opened only through Show. A Nothing params is
    ''' replaced with fresh parameters.
    ''' </summary>
    Private Sub New(connectionString As String, databaseType As DatabaseDescription.DatabaseTypeEnum, caption As String, params As SelectDatabaseParams)
        InitializeComponent()
        _Params = If(params, New SelectDatabaseParams)
        _ConnectionString = connectionString
        _DatabaseType = databaseType
        ' The window's bindings resolve against the parameters rather than against the window.
        DataContext = _Params
        CaptionText.Text = caption
    End Sub

    ''' <summary>
    ''' The name of the database chosen, or "" when the user cancelled. The parameters'
    ''' SelectedDatabase starts the choice and holds it afterwards.
    ''' </summary>
    Public Overloads Shared Function Show(owner As Window, connectionString As String, databaseType As DatabaseDescription.DatabaseTypeEnum, caption As String, params As SelectDatabaseParams) As String
        Dim window As New SelectDatabaseWindow(connectionString, databaseType, caption, params)
        If owner IsNot Nothing Then window.Owner = owner
        ' A dialog closed any way other than through OK or a double-click returns "".
        If window.ShowDialog() <> True Then Return ""
        Return window._Params.SelectedDatabase
    End Function

    ''' <summary>
    ''' The Loaded handler is Async Sub, so the window shows at once while the search runs. Code
    ''' after the Await resumes on the UI thread, where the controls may be touched.
    ''' </summary>
    Private Async Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        StatusText.Text = "Looking for databases..."
        Dim found As List(Of DatabaseDescription)
        Using New WaitCursor
            ' The wait cursor stays until the Using block ends, which is after the await
            ' completes.
            found = Await Databases.ReadAllDatabaseDescriptionsAsync(_ConnectionString, _DatabaseType, CancellationToken.None, -1, True)
        End Using
        ' A Nothing result is treated as an unreachable server, which differs from an empty list.
        If found Is Nothing Then
            StatusText.Text = "The server could not be reached."
            Return
        End If
        DatabasesList.ItemsSource = found
        StatusText.Text = If(found.Count = 0, "No databases of this kind were found.", "")
        ' The preselection matches case-insensitively. For example, with SelectedDatabase "MUSIC"
        ' and a server database "Music", "Music" is selected, and SelectionChanged then stores
        ' "Music" back. With no match, nothing is selected.
        DatabasesList.SelectedItem = found.FirstOrDefault(Function(d) String.Equals(d.DBName, _Params.SelectedDatabase, StringComparison.InvariantCultureIgnoreCase))
    End Sub

    Private Sub DatabasesList_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles DatabasesList.SelectionChanged
        Dim database = TryCast(DatabasesList.SelectedItem, DatabaseDescription)
        ' Clearing the selection leaves the previous name in place.
        If database IsNot Nothing Then _Params.SelectedDatabase = database.DBName
    End Sub

    Private Sub DatabasesList_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles DatabasesList.MouseDoubleClick
        If DatabasesList.SelectedItem IsNot Nothing Then DialogResult = True
    End Sub

    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        ' OK does nothing until a non-blank name exists, whether picked or typed through the
        ' bindings.
        If String.IsNullOrWhiteSpace(_Params.SelectedDatabase) Then Return
        DialogResult = True
    End Sub

End Class
End Namespace
