' Reads a contact's one-time-password key from the directory database and opens a window to manage
' it, checks that the connected SQL Server instance is at least major version 11, and writes a
' contact category before raising ContactCategoriesChanged. The OTP path first calls
' ReadUserOTPKey, then builds ManageOTPWindow with that key, an issuer and a label. Server
' validation gets the ProductVersion property through GetSqlServerInstanceVersionAsync and
' compares its major number. Failures are logged through the debug helper and rethrown, except in
' ReadUserOTPKey, which returns Nothing.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.IO
Imports System.Security.AccessControl
Imports System.Transactions
Imports System.Web
Imports System.Windows

Imports GaldeLio.Common5
Imports GaldeLio.Common5.Forms
Imports GaldeLio.Common5.Logging
Imports Newtonsoft.Json
Imports Prism.Commands
Imports Prism.Mvvm
Imports Prism.Regions

Partial Public Class DirectoryDatabase
    Implements INotifyPropertyChanged

#Region "Public Events"

#End Region

#Region "Public Properties"


#End Region

#Region "Public Methods"


#Region "Individual OTP Management"

    ''' <summary>
    ''' Get the user's OTP key from the database, or null if not present
    ''' </summary>
    ''' <param name="contactReference"></param>
    ''' <returns></returns>
    Public Async Function ReadUserOTPKey(contactReference As Integer) As Task(Of String)
        ' Every failure, whether connecting, querying or casting, is reported and becomes Nothing,
        ' so callers cannot tell a missing key from a failed read.
        Try
            'Create a connection to the SQL server
            Using dbConnection = Await SqlConnectionSettings.GetDatabaseConnectionAsync(DatabaseName, False),
                dbCommand = New SqlCommand("SELECT OTPKey from [Contacts] WHERE [Reference] = @Reference", dbConnection)
                dbCommand.Parameters.AddWithValue("@Reference", contactReference)

                ' The scalar query runs through the retry helper rather than a single
                ' ExecuteScalarAsync call.
                Dim queryReturn = Await DatabaseFn.ExecuteScalarRetryAsync(dbCommand, 5, 250)
                ' A NULL OTPKey column comes back as DBNull and maps to Nothing. When no contact
                ' matches, ExecuteScalar returns Nothing, and the cast below also gives Nothing.
                If queryReturn Is DBNull.Value Then Return Nothing

                Return CType(queryReturn, String)
            End Using
        Catch ex As Exception
            ___BRDebug.ReportError("reading the user OTP information", ex, True)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Edit the current user's OTP Key
    ''' </summary>
    ''' <param name="parentElement"></param>
    ''' <param name="contactReference"></param>
    ''' <returns></returns>
    Public Async Function ShowManageContactOTPAsync(parentElement As FrameworkElement, contactReference As Integer) As Task
        ' The label is built from the current user's login name even though contactReference can
        ' name any contact. If CurrentUser is Nothing, Nothing is passed to GetOTPLabel.
        Await ShowManageContactOTPAsync(parentElement, contactReference, GetOTPIssuer(), GetOTPLabel(CurrentUser?.LoginName))
    End Function

    ''' <summary>
    ''' Edit the user's OTP key
    ''' </summary>
    ''' <param name="parentElement"></param>
    ''' <param name="contactReference"></param>
    ''' <param name="issuer"></param>
    ''' <param name="label"></param>
    ''' <returns></returns>
    Public Async Function ShowManageContactOTPAsync(parentElement As FrameworkElement, contactReference As Integer, issuer As String, label As String) As Task
        ___BRDebug.EnterMethod2()
        MetricsWatcher.TrackEvent("ManageContactOTP")
        Try
            ' ReadUserOTPKey swallows its own errors, so a failed read still opens the window,
            ' with OtpKey set to Nothing.
            Dim otpKey = Await ReadUserOTPKey(contactReference)
            Dim manageOtp = New ManageOTPWindow With {
                .DirectoryDatabase = Me,
                .ContactReference = contactReference,
                .Label = label,
                .Issuer = issuer,
                .OtpKey = otpKey
            }
            ' Only a Window can own another window. Other elements leave the dialog unowned but it
            ' is still centred over them.
            If TypeOf parentElement Is Window Then
                manageOtp.Owner = CType(parentElement, Window)
            End If
            HelperWpf.CenterOverElement(manageOtp, parentElement)
            ' Show is modeless, so this task completes as soon as the window appears, not when it
            ' closes.
            manageOtp.Show()
        Catch ex As Exception
            ___BRDebug.ReportError("reading the user's OTP information", ex, False)
            ' ExitMethod2 is called here before rethrowing and after the Try on success, so each
            ' EnterMethod2 is matched exactly once.
            ___BRDebug.ExitMethod2()
            Throw
        End Try
        ___BRDebug.ExitMethod2()
    End Function


#End Region

#End Region

#Region "SqlExtendedProperties"

    Private Shared Async Function GetSqlServerInstanceVersionAsync(sqlSettings As SqlConnectionSettings, silentMode As Boolean) As Task(Of Version)
        ___BRDebug.EnterMethod2()
        Dim sqlVersion As Version = Nothing
        Try
            Using dbConnection = Await sqlSettings.GetServerConnectionAsync(False, silentMode),
                command = New SqlCommand("SELECT SERVERPROPERTY('ProductVersion')", dbConnection)
                Dim commandText = Await command.ExecuteScalarAsync()
                ' Only a non-empty result is parsed. Otherwise sqlVersion stays Nothing and the
                ' check below throws.
                If commandText > "" Then
                    sqlVersion = New Version(CStr(commandText))
                End If
            End Using
            If sqlVersion Is Nothing Then
                Throw New DirectoryException("Failed to read the SQL Server version.")
            End If
        Catch ex As Exception
            'This function is called on various threads, so be VERY careful when
            'appending data to the Debug trace stream
            Dim errorText = String.Format("Failed to get SQL Server version: {0}", ex.Message)
            ___BRDebug.Append(errorText)
            Throw
        Finally
            ' The trace exit runs on both success and failure because it sits in Finally.
            ___BRDebug.ExitMethod2()
        End Try
        Return sqlVersion
    End Function

    Public Shared Async Function ValidateSqlServerSettingsAsync(ByVal sqlSettings As SqlConnectionSettings, ByVal silentMode As Boolean) As Task
        ___BRDebug.EnterMethod2()
        Try
            'Get the SQL Server instance version
            Dim sqlVersion = Await GetSqlServerInstanceVersionAsync(sqlSettings, silentMode)
            'Require the minimum version of SQL Server
            If sqlVersion.Major < 11 Then ' SQL server 2012
                ' The major part decides the check. For example, "10.50.1600.1" gives 10, which is
                ' below 11 and throws, while "11.0.2100.60" gives 11 and passes.
                Throw New DirectoryException($"This application requires Microsoft SQL Server 2012 or later (v11.0.x.x).  You are currently using an older version - reported as v({sqlVersion.ToString}).{Environment.NewLine}{Environment.NewLine}.  Please contact GaldeLio Technical Support for advice on upgrading to a newer version of Microsoft SQL Server.")
            End If
        Catch ex As Exception
            ' Errors from the version read, including its own DirectoryException, are logged again
            ' here and then rethrown to the caller.
            ___BRDebug.AppendException(___BRDebug.DebugMode, ex)
            Throw
        Finally
            ___BRDebug.ExitMethod2()
        End Try
    End Function

#End Region

#Region "WriteContactCategoryAsync"

    Public Async Function WriteContactCategoryAsync(ByVal newCategory As Category, ByVal silentMode As Boolean) As Task(Of Category)
        ___BRDebug.EnterMethod2()
        Try
            ' The null check sits inside the Try, so it is logged by the Catch like any write
            ' failure.
            If newCategory Is Nothing Then Throw New DirectoryException("New Category cannot be null.")
            ' The change event is raised only after the write completes. If the write throws, no
            ' notification is sent.
            Await WriteCategoryToDatabaseAsync(newCategory, silentMode)
            'Raise Contact Category change notification.
            RaiseEvent ContactCategoriesChanged(Me, EventArgs.Empty)
        Catch ex As Exception
            Dim errorText = $"Failed to write Contact category : {ex.Message}"
            ___BRDebug.Append(errorText)
            Throw
        Finally
            ___BRDebug.ExitMethod2()
        End Try

        ' The method returns the same Category instance that was passed in.
        Return newCategory
    End Function

#End Region

End Class
