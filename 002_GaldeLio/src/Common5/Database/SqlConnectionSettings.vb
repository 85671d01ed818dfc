Imports System.ComponentModel
Imports System.Data.SqlClient

Namespace Common5
''' <summary>
''' Where and how to reach a SQL Server: the server, Windows or SQL Server authentication, and
''' the other connection keywords, kept as a connection string without a database. Opens server
''' and database connections, and is stored as a sqlConnectionSettings XML element.
''' </summary>
Public Class SqlConnectionSettings
    Implements INotifyPropertyChanged

    Public Const XML_ELEMENT_NAME As String = "sqlConnectionSettings"

    Public Enum AuthenticationModeEnum
        ''' <summary>The Windows login of the user running the program.</summary>
        Windows = 0
        ''' <summary>A SQL Server login: UserName and Password.</summary>
        SqlServer = 1
    End Enum

    Private _Builder As New SqlConnectionStringBuilder With {.IntegratedSecurity = True}

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub New()
    End Sub

    Public Sub New(connectionString As String)
        Me.ConnectionString = connectionString
    End Sub

    Private Sub NotifyAllChanged()
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(String.Empty))
    End Sub

    ''' <summary>The server connection string; setting it takes over every keyword SqlClient accepts.</summary>
    Public Property ConnectionString As String
        Get
            Return _Builder.ConnectionString
        End Get
        Set(value As String)
            _Builder = New SqlConnectionStringBuilder(DatabaseFn.SanitiseConnectionString(value))
            NotifyAllChanged()
        End Set
    End Property

    ''' <summary>The server, with its instance when it has one, e.g. "studio1\SQLEXPRESS".</summary>
    Public Property ServerNameInstance As String
        Get
            Return _Builder.DataSource
        End Get
        Set(value As String)
            _Builder.DataSource = If(value, "").Trim()
            NotifyAllChanged()
        End Set
    End Property

    Public Property AuthenticationMode As AuthenticationModeEnum
        Get
            Return If(_Builder.IntegratedSecurity, AuthenticationModeEnum.Windows, AuthenticationModeEnum.SqlServer)
        End Get
        Set(value As AuthenticationModeEnum)
            _Builder.IntegratedSecurity = value = AuthenticationModeEnum.Windows
            NotifyAllChanged()
        End Set
    End Property

    Public Property UserName As String
        Get
            Return _Builder.UserID
        End Get
        Set(value As String)
            _Builder.UserID = If(value, "")
            NotifyAllChanged()
        End Set
    End Property

    Public Property Password As String
        Get
            Return _Builder.Password
        End Get
        Set(value As String)
            _Builder.Password = If(value, "")
            NotifyAllChanged()
        End Set
    End Property

    ''' <summary>The server and login for messages, without the password.</summary>
    Public ReadOnly Property Description As String
        Get
            Return $"{ServerNameInstance} ({If(AuthenticationMode = AuthenticationModeEnum.Windows, "Windows authentication", "user " & UserName)})"
        End Get
    End Property

    ''' <summary>
    ''' Keeps only the keywords SqlClient accepts and drops any database, since these settings
    ''' name a server. Returns whether the result is complete (see CheckSettingsValid).
    ''' </summary>
    Public Function ValidateConnectionString() As Boolean
        ConnectionString = ConnectionString
        _Builder.Remove("Initial Catalog")
        NotifyAllChanged()
        Return CheckSettingsValid(True)
    End Function

    ''' <summary>True when a server is named and, for SQL Server authentication, a user name.</summary>
    Public Function CheckSettingsValid(silentMode As Boolean) As Boolean
        Dim problem = If(ServerNameInstance = "", "no SQL Server is named",
                         If(AuthenticationMode = AuthenticationModeEnum.SqlServer AndAlso UserName = "", "no user name is given for SQL Server authentication", ""))
        If problem = "" Then Return True
        ___BRDebug.ReportError($"checking the SQL Server connection settings: {problem}", Nothing, silentMode)
        Return False
    End Function

    ''' <summary>The connection string for a database (or the server when databaseName is empty).</summary>
    Public Function GetConnectionString(databaseName As String, pooling As Boolean, Optional timeoutSeconds As Integer = 0) As String
        Dim builder As New SqlConnectionStringBuilder(ConnectionString) With {.Pooling = pooling}
        If Not String.IsNullOrEmpty(databaseName) Then builder.InitialCatalog = databaseName
        If timeoutSeconds > 0 Then builder.ConnectTimeout = timeoutSeconds
        Return builder.ConnectionString
    End Function

    ''' <summary>An open connection to the server (no database), or Nothing after reporting why it failed.</summary>
    Public Function GetServerConnection(pooling As Boolean, silentMode As Boolean) As SqlConnection
        Return OpenConnection("", pooling, 0, 0, silentMode, False).GetAwaiter().GetResult()
    End Function

    Public Function GetServerConnectionAsync(pooling As Boolean, silentMode As Boolean) As Task(Of SqlConnection)
        Return OpenConnection("", pooling, 0, 0, silentMode, True)
    End Function

    ''' <summary>An open (pooled) connection to the database, or Nothing after reporting why it failed.</summary>
    Public Function GetDatabaseConnection(databaseName As String, Optional silentMode As Boolean = False) As SqlConnection
        Return OpenConnection(databaseName, True, 0, 0, silentMode, False).GetAwaiter().GetResult()
    End Function

    Public Function GetDatabaseConnectionAsync(databaseName As String, Optional silentMode As Boolean = False) As Task(Of SqlConnection)
        Return OpenConnection(databaseName, True, 0, 0, silentMode, True)
    End Function

    ''' <summary>As GetDatabaseConnectionAsync, trying to open the connection up to retries more times.</summary>
    Public Function GetDatabaseConnectionAsync(databaseName As String, retries As Integer, silentMode As Boolean) As Task(Of SqlConnection)
        Return OpenConnection(databaseName, True, 0, retries, silentMode, True)
    End Function

    ''' <summary>True when the server can be reached within timeoutSeconds.</summary>
    Public Function TestServerConnection(timeoutSeconds As Integer, silentMode As Boolean) As Boolean
        Using connection = OpenConnection("", False, timeoutSeconds, 0, silentMode, False).GetAwaiter().GetResult()
            Return connection IsNot Nothing
        End Using
    End Function

    Public Async Function TestServerConnectionAsync(timeoutSeconds As Integer, silentMode As Boolean) As Task(Of Boolean)
        Using connection = Await OpenConnection("", False, timeoutSeconds, 0, silentMode, True)
            Return connection IsNot Nothing
        End Using
    End Function

    ' Opens and waits without Await when openAsync is False, so the synchronous callers never block
    ' a thread that the error report needs.
    Private Async Function OpenConnection(databaseName As String, pooling As Boolean, timeoutSeconds As Integer, retries As Integer, silentMode As Boolean, openAsync As Boolean) As Task(Of SqlConnection)
        If Not CheckSettingsValid(silentMode) Then Return Nothing
        Dim attempt = 0
        Do
            Dim connection As New SqlConnection(GetConnectionString(databaseName, pooling, timeoutSeconds))
            Dim failure As Exception
            Try
                If openAsync Then Await connection.OpenAsync() Else connection.Open()
                Return connection
            Catch ex As Exception
                connection.Dispose()
                failure = ex
            End Try
            If attempt >= retries Then
                ___BRDebug.ReportError($"connecting to the SQL Server {Description}{If(databaseName > "", $" database '{databaseName}'", "")}", failure, silentMode)
                Return Nothing
            End If
            attempt += 1
            If openAsync Then Await Task.Delay(250) Else Threading.Thread.Sleep(250)
        Loop
    End Function

    ''' <summary>The settings as a sqlConnectionSettings element.</summary>
    Public Function GetXml() As XElement
        Return New XElement(XML_ELEMENT_NAME, XmlFn.ToXElement(ConnectionString, "connectionString"))
    End Function

    ''' <summary>Takes over settings written by GetXml; Nothing or an element without them leaves the settings as they are.</summary>
    Public Sub SetXml(element As XElement)
        Dim connectionText = XmlFn.ReadSettingFromXml(Of String)(element, "connectionString", Nothing)
        If connectionText IsNot Nothing Then ConnectionString = connectionText
    End Sub

    Public Overrides Function Equals(obj As Object) As Boolean
        Return TypeOf obj Is SqlConnectionSettings AndAlso DirectCast(obj, SqlConnectionSettings).ConnectionString = ConnectionString
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return ConnectionString.GetHashCode()
    End Function
End Class
End Namespace
