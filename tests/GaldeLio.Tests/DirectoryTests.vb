Imports System.Diagnostics
Imports System.Net
Imports System.Net.Sockets
Imports GaldeLio.Directory5
Imports OtpNet

Public Class DirectoryLoginRulesTests

    ''' <summary>
    ''' The Directory's constructor starts its metrics watcher, which needs WPF (missing under
    ''' Mono); the login rules need none of it, so they run on an instance made without it.
    ''' </summary>
    Private Shared Function NewDirectory() As DirectoryDatabase
        ' GetUninitializedObject skips every constructor, so all fields keep their default values.
        ' Only members that do not depend on state set by the constructor can be exercised on this
        ' object.
        Return CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(DirectoryDatabase)), DirectoryDatabase)
    End Function

    Private Shared Function NewUser() As Contact
        ' This baseline user has a login name, is not disabled and has no access end date, so each
        ' test below breaks one of these conditions.
        Return New Contact With {.Name = "Ada Lovelace", .LoginName = "ada", .LoginDisabled = False}
    End Function

    <Fact>
    Public Sub EnabledUserCanLogin()
        ' The check passes when it does not throw.
        NewDirectory().CheckContactCanLogin(NewUser(), False)
    End Sub

    <Fact>
    Public Sub DisabledUserIsRefused()
        Dim user = NewUser()
        user.LoginDisabled = True
        Dim ex = Assert.Throws(Of DirectoryException)(Sub() NewDirectory().CheckContactCanLogin(user, False))
        Assert.Contains("disabled", ex.Message)
    End Sub

    <Fact>
    Public Sub ExpiredUserIsRefused()
        Dim user = NewUser()
        ' An access end of one day ago makes the account expired.
        user.AccessEndUtc = Date.UtcNow.AddDays(-1)
        Dim ex = Assert.Throws(Of DirectoryException)(Sub() NewDirectory().CheckContactCanLogin(user, False))
        Assert.Contains("expired", ex.Message)
    End Sub

    <Fact>
    Public Sub SoftwareAccountOnlyLogsInWhenAllowed()
        Dim user = NewUser()
        user.IsSoftwareAccount = True
        ' A software account is refused while the second argument is False and accepted when it is
        ' True.
        Assert.Throws(Of DirectoryException)(Sub() NewDirectory().CheckContactCanLogin(user, False))
        NewDirectory().CheckContactCanLogin(user, True)
    End Sub

    <Fact>
    Public Sub UserWithoutLoginNameIsRefused()
        Dim user = NewUser()
        ' An empty login name is enough for refusal, even though the account is enabled.
        user.LoginName = ""
        Assert.Throws(Of DirectoryException)(Sub() NewDirectory().CheckContactCanLogin(user, False))
    End Sub

    <Fact>
    Public Sub SystemAccountIsAlwaysLetIn()
        Dim account = NewDirectory().CreateNewContact(True)
        ' CreateNewContact(True) gives an account whose LoginDisabled is set.
        Assert.True(account.LoginDisabled)
        ' That account is accepted even though LoginDisabled is set, so this case must be decided
        ' apart from the disabled check.
        NewDirectory().CheckContactCanLogin(account, False)
    End Sub

    <Fact>
    Public Sub LogoutReportsSuccess()
        ' LogoutAsync reports True on an object with no CurrentUser set.
        Assert.True(NewDirectory().LogoutAsync(True).Result)
    End Sub

    <Fact>
    Public Sub ApplicationUserStaysLoggedIn()
        Dim directory = NewDirectory()
        Dim account = directory.CreateNewContact(True)
        ' With this GUID on the current user, LogoutAsync returns False and keeps that user as
        ' CurrentUser.
        account.GUID = New Guid("E1CF67CF-D839-471A-A1BC-C864299D4B82")
        directory.CurrentUser = account
        Assert.False(directory.LogoutAsync(True).Result)
        Assert.Same(account, directory.CurrentUser)
    End Sub

End Class

Public Class DirectoryDayCodeTests

    <Fact>
    Public Sub WrongDayCodeIsRefused()
        ' An invalid code is rejected with an ArgumentException whose message says the code is not
        ' valid.
        Dim ex = Assert.Throws(Of ArgumentException)(Sub() DayCodeValidator.ValidateDayCode("NOTACODE", "PSQ-1234", "Test Station", 201))
        Assert.Contains("not valid", ex.Message)
    End Sub

    <Fact>
    Public Sub WrongEvaluationDayCodeIsRefused()
        Assert.Throws(Of ArgumentException)(Sub() DayCodeValidator.ValidateDayCode("9999", DirectoryDatabase.EVAL_PSQUID, DirectoryDatabase.EVAL_LICENSENAME, 201))
    End Sub

    <Fact>
    Public Sub BlankLicenceNameIsRefused()
        ' A licence name made only of whitespace counts as blank. The message names that problem
        ' rather than the bad code, so this check comes before the code itself is judged.
        Dim ex = Assert.Throws(Of ArgumentException)(Sub() DayCodeValidator.ValidateDayCode("NOTACODE", "PSQ-1234", " ", 201))
        Assert.Contains("unlicensed", ex.Message)
    End Sub

    <Fact>
    Public Sub BlankPSquidIsRefused()
        ' Likewise, an empty P-SQUID is reported before the invalid code.
        Dim ex = Assert.Throws(Of ArgumentException)(Sub() DayCodeValidator.ValidateDayCode("NOTACODE", "", "Test Station", 201))
        Assert.Contains("P-SQUID", ex.Message)
    End Sub

End Class

Public Class DirectoryOneTimePinTests

    <Fact>
    Public Sub GeneratedKeyVerifiesItsCurrentCode()
        ' The key is Base32 text. A Totp built from its bytes, with the library defaults, computes
        ' the code for the present moment.
        Dim key = MFAHandler.GenerateOTPKey()
        Dim code = New Totp(Base32Encoding.ToBytes(key)).ComputeTotp()
        Assert.True(MFAHandler.VerifyOTPCode(key, code))
    End Sub

    <Fact>
    Public Sub WrongOrMissingCodeIsRefused()
        Dim key = MFAHandler.GenerateOTPKey()
        Dim totp = New Totp(Base32Encoding.ToBytes(key))
        ' These are the codes for the previous, current and next 30-second steps, so the wrong
        ' code is kept out of any neighbouring window the verifier might accept.
        Dim validCodes = {-1, 0, 1}.Select(Function(steps) totp.ComputeTotp(Date.UtcNow.AddSeconds(30 * steps))).ToList()
        ' The candidates run from 000000 to 999999. Three valid codes can match at most three of
        ' the ten, so First always finds one.
        Dim wrongCode = Enumerable.Range(0, 10).Select(Function(i) New String(CChar(CStr(i)), 6)).First(Function(c) Not validCodes.Contains(c))
        Assert.False(MFAHandler.VerifyOTPCode(key, wrongCode))
        Assert.False(MFAHandler.VerifyOTPCode(key, ""))
        ' An empty code and an empty key are both refused, returning False instead of throwing.
        Assert.False(MFAHandler.VerifyOTPCode("", validCodes(1)))
    End Sub

End Class

Public Class DirectoryContactTests

    <Fact>
    Public Sub VCardHoldsTheContactDetails()
        Dim contact As New Contact With {.Name = "Ada King Lovelace", .CompanyName = "Analytical Engines", .Telephone1 = "01632 960001",
                                         .Mobile = "07700 900001", .Email1 = "ada@example.test", .Address = "1 St James's Square" & vbCrLf & "London"}
        ' Lines are split on NewLine, and empty entries are dropped.
        Dim lines = contact.GetVCard().Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal("BEGIN:VCARD", lines.First())
        Assert.Equal("END:VCARD", lines.Last())
        ' The first word of Name becomes the given name, and the rest becomes the family name.
        Assert.Contains("N:King Lovelace;Ada;", lines)
        Assert.Contains("FN:Ada King Lovelace", lines)
        Assert.Contains("ORG:Analytical Engines", lines)
        Assert.Contains("TEL;WORK;VOICE:01632 960001", lines)
        Assert.Contains("TEL;CELL;VOICE:07700 900001", lines)
        Assert.Contains("EMAIL;PREF;INTERNET:ada@example.test", lines)
        ' The CRLF inside the address is written as =0D=0A under quoted-printable encoding, which
        ' keeps the address on one vCard line.
        Assert.Contains("ADR;WORK;ENCODING=QUOTED-PRINTABLE:;;1 St James's Square=0D=0ALondon", lines)
        ' No TITLE: line is written for this contact.
        Assert.DoesNotContain(lines, Function(l) l.StartsWith("TITLE:"))
    End Sub

    <Fact>
    Public Sub CloneKeepsWebsitesAndLdapLoginUnedited()
        Dim ada As New Contact With {.Name = "Ada Lovelace", .Website1 = "http://engines.example", .Website2 = "http://notes.example",
                                     .UseLDAPAuth = True, .LDAPUsername = "cn=ada,dc=galdelio,dc=test"}
        ' Clone copies both websites and the LDAP login, and it leaves the copy marked as not
        ' edited.
        Dim copy = Contact.Clone(ada)
        Assert.Equal("http://engines.example", copy.Website1)
        Assert.Equal("http://notes.example", copy.Website2)
        Assert.True(copy.UseLDAPAuth)
        Assert.Equal("cn=ada,dc=galdelio,dc=test", copy.LDAPUsername)
        Assert.False(copy.IsEdited)
    End Sub

    <Fact>
    Public Sub GroupAndCategoryLoadIntoAViewModelWithoutAContact()
        Dim directory = CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(DirectoryDatabase)), DirectoryDatabase)
        Dim vm As New ContactViewModel(directory)
        Dim operators As New SecurityGroup With {.Reference = 3, .Description = "Operators"}
        ' Setting the list of groups is enough for SecurityGroup to return the single group,
        ' without a contact being loaded.
        vm.SecurityGroups = New ObjectModel.ObservableCollection(Of SecurityGroup) From {operators}
        Assert.Same(operators, vm.SecurityGroup)
        Dim news As New BrComboBoxItem With {.Key = 2, .Value = "News"}
        vm.SelectedContactCategory = news
        Assert.Same(news, vm.SelectedContactCategory)
    End Sub

    <Fact>
    Public Sub SecurityGroupSavedToAnUnreachableServerGivesNothing()
        Dim directory = CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(DirectoryDatabase)), DirectoryDatabase)
        ' Port 1 on loopback with a one-second Connect Timeout makes the connection fail quickly.
        directory.SqlConnectionSettings = New GaldeLio.Common5.SqlConnectionSettings("Data Source=127.0.0.1,1;User ID=sa;Password=x;Connect Timeout=1")
        directory.DatabaseName = DirectoryDatabase.DEFAULT_DATABASE_NAME
        ' On the failed connection, the write returns Nothing instead of throwing.
        Assert.Null(directory.WriteSecurityGroupAsync(New SecurityGroup With {.Description = "Operators"}, True).Result)
    End Sub

    <Fact>
    Public Sub PermissionsRoundTripThroughTheList()
        Dim permissions As New PermissionsList
        Dim rights As New DirectoryPermissions With {.CanEditContacts = False}
        ' Clearing CanEditContacts also makes CanEditUsers read as False.
        Assert.False(rights.CanEditUsers)
        rights.SyncToPermissions(permissions)
        ' The reading object starts with CanEditUsersAnywhere True, to show that the sync
        ' overwrites it with the stored False.
        Dim read As New DirectoryPermissions With {.CanEditUsersAnywhere = True}
        read.SyncFromPermissions(permissions)
        Assert.False(read.CanEditContacts)
        Assert.False(read.CanEditUsers)
        Assert.False(read.CanEditUsersAnywhere)
        ' A right that was never touched comes through the list as True.
        Assert.True(read.CanViewUserHistory)
    End Sub

End Class

''' <summary>Checks LDAP logins against an OpenLDAP server started for the test on loopback.</summary>
Public Class DirectoryLdapTests
    Implements IDisposable

    Private Const ROOT As String = "dc=galdelio,dc=test"
    Private Const USER_DN As String = "cn=ada," & ROOT
    ''' <summary>
    ''' Each test instance gets its own temporary folder for the configuration, the data and the
    ''' database.
    ''' </summary>
    Private ReadOnly _Folder As String = Path.Combine(Path.GetTempPath(), "slapd-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _Port As Integer
    Private ReadOnly _Server As Process

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(_Folder, "db"))
        Dim config = Path.Combine(_Folder, "slapd.conf")
        ' The configuration loads the core schema and the mdb backend, and it keeps the database
        ' and pid file inside the temporary folder.
        File.WriteAllText(config, String.Join(vbLf,
            "include /etc/ldap/schema/core.schema",
            "modulepath /usr/lib/ldap", "moduleload back_mdb",
            $"pidfile {_Folder}/slapd.pid",
            "database mdb", $"suffix ""{ROOT}""", $"rootdn ""cn=admin,{ROOT}""",
            $"directory {_Folder}/db", ""))
        Dim data = Path.Combine(_Folder, "data.ldif")
        ' The LDIF holds the root entry and one person entry with a password, which is the account
        ' the tests bind as.
        File.WriteAllText(data, String.Join(vbLf,
            $"dn: {ROOT}", "objectClass: dcObject", "objectClass: organization", "dc: galdelio", "o: GaldeLio Tests", "",
            $"dn: {USER_DN}", "objectClass: person", "cn: ada", "sn: Lovelace", "userPassword: engine-1843", ""))
        ' slapadd loads the data before the server starts, and WaitForExit makes sure the load has
        ' finished first.
        Run("/usr/sbin/slapadd", $"-f {config} -l {data}").WaitForExit()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        ' Binding to port 0 lets the system pick a free port. The listener is then stopped so
        ' slapd can bind that port.
        _Port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        ' -d keeps slapd in the foreground, so this Process stays the server and Dispose can kill
        ' it.
        _Server = Run("/usr/sbin/slapd", $"-d 0 -f {config} -h ldap://127.0.0.1:{_Port}/")
        ' The loop polls every 100 ms, up to 50 times (about 5 s), until a connection succeeds, so
        ' the tests do not start before slapd listens.
        For attempt = 1 To 50
            Try
                Using client As New TcpClient("127.0.0.1", _Port)
                    Exit For
                End Using
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    Private Shared Function Run(fileName As String, arguments As String) As Process
        ' The output streams are redirected, so the server's output does not reach the console.
        Return Process.Start(New ProcessStartInfo(fileName, arguments) With {.UseShellExecute = False, .RedirectStandardError = True, .RedirectStandardOutput = True})
    End Function

    Private Function Settings() As DirectorySettings
        Return New DirectorySettings With {.IsLDAPEnabled = True, .LDAPHost = "127.0.0.1", .LDAPPort = _Port, .LDAPRoot = ROOT}
    End Function

    <Fact>
    Public Sub RightPasswordIsAccepted()
        ' The password is accepted when no exception is thrown.
        Call New LdapAuthenticator().Authenticate(New Contact With {.LDAPUsername = USER_DN}, Settings(), "engine-1843")
    End Sub

    <Fact>
    Public Sub WrongPasswordIsRefused()
        Assert.ThrowsAny(Of Exception)(Sub() Call New LdapAuthenticator().Authenticate(New Contact With {.LDAPUsername = USER_DN}, Settings(), "wrong"))
    End Sub

    <Fact>
    Public Sub EmptyPasswordIsRefused()
        ' An empty password must be refused, since an LDAP simple bind with a DN and no password
        ' is an unauthenticated bind that a server may accept.
        Assert.ThrowsAny(Of Exception)(Sub() Call New LdapAuthenticator().Authenticate(New Contact With {.LDAPUsername = USER_DN}, Settings(), ""))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The server is stopped and waited for before the folder is deleted, because slapd holds
        ' its files open while running.
        If Not _Server.HasExited Then _Server.Kill()
        _Server.WaitForExit()
        Directory.Delete(_Folder, True)
    End Sub

End Class
