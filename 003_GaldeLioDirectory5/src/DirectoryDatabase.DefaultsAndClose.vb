Imports System.Data.SqlClient
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports GaldeLio.Common5
Imports GaldeLio.Common5.DatabaseFn
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO

Partial Public Class DirectoryDatabase
    Implements INotifyPropertyChanged

#Region "Check database exists or create database"

#Region "Create default database"

    Private Async Function CheckDefaultDatabaseGroupsAsync(silentMode As Boolean) As Task(Of Boolean)

#Disable Warning BC42358 ' Because this call is not awaited, execution of the current method continues before the call is completed
        ___BRDebug.EnterMethod2(DebugMode.Normal, "")
#Enable Warning BC42358 ' Because this call is not awaited, execution of the current method continues before the call is completed

        ' Add database groups if there are no database groups

        Dim securitygroups As ObservableCollection(Of SecurityGroup) = Await ReadSecurityGroupsAsync(silentMode)   ' Only if there are no existing records

        ' Seeds only when the read succeeded and found no groups; Nothing means the read failed,
        ' so nothing is written and no duplicates can follow.
        If securitygroups IsNot Nothing AndAlso securitygroups.Count = 0 Then

            ' Add the 'New Users' group first
            Dim newusersgroup As New SecurityGroup With {.Description = "New Users"}

            ' 'New Users' is written before the other three groups, so changing this order changes
            ' which group is created first.
            Dim newusersresultgroup As SecurityGroup = Await WriteSecurityGroupAsync(newusersgroup, silentMode)

            ' A failed write gives Nothing; that group is skipped and not retried, and the
            ' remaining groups are still written.
            If newusersresultgroup IsNot Nothing Then

                securitygroups.Add(newusersresultgroup)

            End If

            ' Add the 'Presenters', 'Producers' and 'Administrators' groups

            Dim descriptions As List(Of String) = New List(Of String) From {"Presenters", "Producers", "Administrators"}

            For counter As Integer = 0 To descriptions.Count - 1

                Dim defaultgroup As New SecurityGroup With {.Description = descriptions(counter)}

                Dim resultgroup As SecurityGroup = Await WriteSecurityGroupAsync(defaultgroup, silentMode)

                If resultgroup IsNot Nothing Then

                    securitygroups.Add(resultgroup)

                End If

            Next

        End If

        ' Add the 'General' contact category record if none exists

        Await InsertGeneralContactsContactCategoryAsync(silentMode)

        ' Task.Run unwraps the inner task, so completed holds the Boolean result of the membership
        ' check and not a task.
        Dim completed As Boolean = Await Task.Run(Function() CheckDefaultDatabaseUserGroupMembershipAsync(silentMode))

        ' Add the 'Guest' user

        Await InsertGuestUserAsync(silentMode)

        ___BRDebug.ExitMethod2(DebugMode.Normal, "")

        ' Only the membership result is returned; failures in the category or guest inserts are
        ' reported there but do not change this value.
        Return completed

    End Function

#End Region


    Private Async Function InsertGuestUserAsync(silentMode As Boolean) As Task(Of Boolean)
        ___BRDebug.EnterMethod2(DebugMode.Normal, "")
        Try
            Using sqlconn As SqlConnection = Await SqlConnectionSettings.GetDatabaseConnectionAsync(DatabaseName, silentMode)

                ' Throwing here sends a missing connection through the Catch, so it is reported
                ' and the method returns False.
                If sqlconn Is Nothing Then Throw New ArgumentException("A new connection to the database could not be created")

                Using sqlcmd As SqlCommand = New SqlCommand("SELECT COUNT([Reference]) FROM [Contacts] WHERE LoginName = @LoginName", sqlconn)

                    sqlcmd.Parameters.AddWithValue("@LoginName", GALDELIO_GUEST_USERNAME)

                    ' True if the user name is already in use

                    Dim result As Object = Await ExecuteScalarRetryAsync(sqlcmd, 8, 250)

                    ' Zero means no contact uses the guest login name yet; an existing guest is
                    ' left untouched, so repeated setup runs never create a second one.
                    If result = 0 Then

                        ' Create the guest user

                        Dim ctc As New Contact With {.Name = GALDELIO_GUEST_CONTACTNAME, .LoginName = GALDELIO_GUEST_USERNAME, .LoginCanChangePassword = False, .LoginMustChangePassword = False, .AllowLogin = True, .LoginDisabled = False}

                        Dim ctcresult As Boolean = Await WriteContactAsync(ctc, silentMode)

                        If ctcresult Then

                            ' The contact was created
                            MetricsWatcher.TrackEvent("GuestUserCreated", Nothing, Nothing)

                        End If

                        Return ctcresult

                    End If

                    ' An already existing guest counts as success.
                    Return True

                End Using

            End Using

        Catch ex As Exception

            ___BRDebug.ReportError("creating the 'Guest' user", ex, silentMode)

            Return False

        Finally

            ___BRDebug.ExitMethod2(DebugMode.Normal, "")

        End Try

    End Function

    Private Async Function InsertGeneralContactsContactCategoryAsync(silentMode As Boolean) As Task(Of Boolean)
        ___BRDebug.EnterMethod2(DebugMode.Normal, "")
        Try
            Using sqlconn As SqlConnection = Await SqlConnectionSettings.GetDatabaseConnectionAsync(DatabaseName, silentMode)

                If sqlconn Is Nothing Then Throw New ArgumentException("A new connection to the database could not be created")

                ' IF NOT EXISTS keeps this repeatable: category Reference 1 is inserted only once,
                ' with that fixed Reference.
                Using sqlcmd As SqlCommand = New SqlCommand(<sql>IF NOT EXISTS (SELECT [Reference] FROM [ContactCategories] WHERE Reference = 1)
                        INSERT INTO [ContactCategories] (Reference, ParentReference, SortKey, Description) VALUES (@Reference,@ParentReference, @SortKey, @Description)
                      </sql>.Value, sqlconn)

                    With sqlcmd.Parameters
                        .AddWithValue("@Reference", 1)
                        .AddWithValue("@ParentReference", 0)
                        .AddWithValue("@SortKey", 0)
                        .AddWithValue("@Description", "General Contacts")
                    End With

                    Return Await ExecuteNonQueryRetryAsync(sqlcmd, 8, 250) <> 0

                End Using

            End Using

        Catch ex As Exception

            ___BRDebug.ReportError("creating the default Contacts Category", ex, silentMode)

            Return False

        Finally

            ___BRDebug.ExitMethod2(DebugMode.Normal, "")

        End Try

    End Function


    ''' <summary>
    ''' Closes the current Directory Database - if it is open - makes it unavailable and finally releases all
    ''' resources
    ''' </summary>
    ''' <remarks>
    ''' This method provides an opportunity to release excess resources if running low
    ''' </remarks>
    Public Async Function CloseDatabaseAsync(silentMode As Boolean) As Task

        ___BRDebug.EnterMethod2(DebugMode.Normal, "")

        ' Closing a directory that is not open does nothing and raises no DirectoryClosed event,
        ' so repeated calls are harmless.
        If Not _IsOpen Then

            ___BRDebug.ExitMethod2(DebugMode.Normal, "Directory Database is not open")

            Exit Function

        End If

        ' The close event is logged before logout and before CurrentUser is cleared, so it can
        ' still carry the user's Reference.
        Dim closeevent As New EventItem With {.EventId = DirectoryDatabaseEventsEnum.ApplicationClosed, .ApplicationAreaId = DIRECTORY_APPAREA_ID, .Status = EventItem.DirectoryEventStatusEnum.Success, .IsSystemEvent = True}

        If _CurrentUser IsNot Nothing Then closeevent.ContactReference = _CurrentUser.Reference

        Await AddEventAsync(closeevent)

        ' In case the server connection is available and the user is logged in, log the user out
        ' If logging out fails for some reason, still carry on

        If IsLoggedIn Then Await LogoutAsync(silentMode)

        _ProfileName = "Profile1"

        ' Update the last accessed date on the database when this directory database is closed
        ' This is important as it is the mechansim that tracks if a database is current and active

        Await SetDatabaseLastAccessedAsync((New SqlConnectionStringBuilder(SqlConnectionSettings.ConnectionString) With {.InitialCatalog = DatabaseName}).ConnectionString, 0, Date.UtcNow, _ProductInfo.ProductName, silentMode)

        ' Release all allocated resources

        _ProductInfo = New ProductInfo

        ' State is cleared only after the last-accessed update, which still needs DatabaseName and
        ' the product name.
        CurrentUser = Nothing

        ' Reset after the last-accessed call because that call builds its connection string from
        ' DatabaseName.
        DatabaseName = DEFAULT_DATABASE_NAME

        ' Mark the database as closed
        _IsOpen = False

        ' Release the settings object - exposes another interface for creating and deleting databases
        SqlConnectionSettings = New Common5.SqlConnectionSettings

        ' Raise the Directory Closed event after the database is closed

        ___BRDebug.ExitMethod2(DebugMode.Normal, "")

        ' Raised last, so handlers see the directory already closed and all state reset.
        RaiseEvent DirectoryClosed(Me, EventArgs.Empty)

    End Function

#End Region


End Class
