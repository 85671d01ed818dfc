Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Email
Imports GaldeLio.Library.Network
Imports GaldeLio.Network5
Imports Microsoft.Win32

Namespace Common5Tests

    ''' <summary>
    ''' Writes the settings into HKCU and builds MetricsSettings through its non-public constructor.
    ''' It then checks a first load, which must create and store a user id, and a reload, which must
    ''' reuse that id.
    ''' </summary>
    Public Class MetricsSettingsTests
        Private Const KEY As String = "SOFTWARE\GaldeLio\Metrics"

        <Fact>
        Public Sub SettingsComeFromTheUserHiveAndTheNewUserIdIsStoredForLaterLoads()
            Try
                Using metricsKey = Registry.CurrentUser.CreateSubKey(KEY)
                    metricsKey.SetValue("UserIdPrefix", "{MACHINENAME}")
                    metricsKey.SetValue("UserLevel", 64, RegistryValueKind.DWord)
                    metricsKey.SetValue("IsEnabled", 1, RegistryValueKind.DWord)
                    ' Removing UserId makes the first load create a new one. False keeps
                    ' DeleteValue from throwing when no earlier run left the value behind.
                    metricsKey.DeleteValue("UserId", False)
                End Using
                ' The program gets its settings from Metrics.InitSettings, which calls this Friend
                ' constructor; Metrics itself holds a WPF field and cannot load under Mono.
                Dim settings = DirectCast(Activator.CreateInstance(GetType(MetricsSettings), Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic,
                                                                   Nothing, New Object() {False}, Nothing), MetricsSettings)

                ' Reading the id back from the registry proves the constructor stored it. It must
                ' parse as a Guid, and UserId is the {MACHINENAME} prefix expanded and joined with
                ' a dot, e.g. a machine named STUDIO1 gives STUDIO1.<guid>.
                Dim storedId = CStr(Registry.CurrentUser.OpenSubKey(KEY).GetValue("UserId"))
                Assert.True(Guid.TryParse(storedId, Nothing))
                Assert.Equal(Environment.MachineName & "." & storedId, settings.UserId)
                ' A DWord of 64 reads as InternalTester, and an IsEnabled of 1 reads as Enabled.
                Assert.Equal(MetricsSettings.UserLevelEnum.InternalTester, settings.UserLevel)
                Assert.Equal(MetricsSettings.IsEnabledEnum.Enabled, settings.IsEnabled)

                ' With the prefix and IsEnabled gone, the reload must give the bare stored id
                ' rather than a new Guid. IsEnabled must read as Assumed when its value is
                ' missing.
                Using metricsKey = Registry.CurrentUser.CreateSubKey(KEY)
                    metricsKey.DeleteValue("UserIdPrefix")
                    metricsKey.DeleteValue("IsEnabled")
                End Using
                settings.ReloadSettings()
                Assert.Equal(storedId, settings.UserId)
                Assert.Equal(MetricsSettings.IsEnabledEnum.Assumed, settings.IsEnabled)
            Finally
                ' False keeps DeleteSubKeyTree quiet when the key is already gone, so an exception
                ' from the Finally cannot replace a failure raised earlier in the test.
                Registry.CurrentUser.DeleteSubKeyTree(KEY, False)
            End Try
        End Sub
    End Class

    Public Class ControlClient4Tests
        ''' <summary>
        ''' Fails a test after 5 seconds instead of letting it hang. WhenAny returns whichever task
        ''' ends first; if that is the delay, a TimeoutException is thrown and the awaited task is
        ''' left running. Otherwise the second Await gives the result or rethrows the fault.
        ''' </summary>
        Private Shared Async Function WithinSeconds(Of T)(task As Task(Of T)) As Task(Of T)
            If Await Task.WhenAny(task, Task.Delay(5000)) IsNot task Then Throw New TimeoutException()
            Return Await task
        End Function

        ''' <summary>
        ''' Reads one message on the controller's side, one byte at a time and each byte under the
        ''' 5-second limit, until a carriage return (13), which is not kept. Nothing means the other
        ''' end closed. Each byte becomes one character, so the messages compared here are plain
        ''' ASCII.
        ''' </summary>
        Private Shared Async Function ReadMessage(stream As NetworkStream) As Task(Of String)
            Dim text As New StringBuilder
            Dim buffer(0) As Byte
            Do
                If Await WithinSeconds(stream.ReadAsync(buffer, 0, 1)) = 0 Then Return Nothing
                If buffer(0) = 13 Then Return text.ToString()
                text.Append(ChrW(buffer(0)))
            Loop
        End Function

        ''' <summary>
        ''' Every message ends with a carriage return, the terminator ReadMessage and the client
        ''' split on. A test below packs two messages into one write by putting vbCr between them.
        ''' </summary>
        Private Shared Sub Send(stream As NetworkStream, message As String)
            Dim bytes = Encoding.UTF8.GetBytes(message & vbCr)
            stream.Write(bytes, 0, bytes.Length)
        End Sub

        ''' <summary>Starts a client against a loopback controller and returns the controller's end once the client has logged on.</summary>
        Private Shared Async Function ConnectAndLogOn(client As ControlClient4, request As ControlClientBase.NetworkRequestEnum,
                                                      Optional connectedReply As String = "+CONNECTED Studio controller v4") As Task(Of TcpClient)
            ' Port 0 lets the system pick a free port. The real port is read back from
            ' LocalEndpoint and handed to the client.
            Dim listener As New TcpListener(IPAddress.Loopback, 0)
            listener.Start()
            client.StartConnection("127.0.0.1", CType(listener.LocalEndpoint, IPEndPoint).Port, request, ControlClientBase.NetworkReleaseEnum.WaitRelease, "Tester", True)
            Dim peer = Await WithinSeconds(listener.AcceptTcpClientAsync())
            ' The listener is stopped after the one accepted connection. The accepted peer stays
            ' open and goes back to the caller, which disposes it.
            listener.Stop()
            Send(peer.GetStream(), connectedReply)
            ' The client must answer the greeting with its logon: the user name, then 0 and the
            ' request as a number after a comma, then this machine's name.
            Assert.Equal($"NET_CONTROL_LOGON Tester 0,{CInt(request)} {Environment.MachineName}", Await ReadMessage(peer.GetStream()))
            Return peer
        End Function

        <Fact>
        Public Async Function GrantedClientSendsAndReceivesMessages() As Task
            Dim client As New ControlClient4
            Dim granted As New TaskCompletionSource(Of Boolean)
            Dim received As New TaskCompletionSource(Of String)
            ' TrySetResult, not SetResult, so a handler that fires a second time does nothing
            ' instead of throwing.
            AddHandler client.ControlGranted, Sub() granted.TrySetResult(True)
            AddHandler client.MessageRecieved, Sub(sender, e) received.TrySetResult(e.MessageText)
            Using peer = Await ConnectAndLogOn(client, ControlClientBase.NetworkRequestEnum.Polite)
                Dim stream = peer.GetStream()
                ' ServerInformation is the greeting text after +CONNECTED and a space. SendMessage
                ' gives False until NET_CONTROL_START has granted control, and sends nothing
                ' before that.
                Assert.Equal("Studio controller v4", client.ServerInformation)
                Assert.False(client.SendMessage("PLAY 1"))

                Send(stream, "NET_CONTROL_START")
                Await WithinSeconds(granted.Task)
                Assert.Equal(ControlClientBase.StatusEnum.HasControl, client.Status)
                Assert.True(client.SendMessage("PLAY 1"))
                Assert.Equal("PLAY 1", Await ReadMessage(stream))

                ' Both lines arrive in one write. The line starting with a minus sign must raise
                ' no MessageRecieved, since received keeps only the first message it gets and must
                ' hold the second line.
                Send(stream, "-IGNORED" & vbCr & "SET_SHOW Show=""ref""")
                Assert.Equal("SET_SHOW Show=""ref""", Await WithinSeconds(received.Task))

                ' DisconnectAsync sends NET_CONTROL_LOGOFF to the controller and leaves the client
                ' NotConnected.
                Await client.DisconnectAsync()
                Assert.Equal("NET_CONTROL_LOGOFF", Await ReadMessage(stream))
                Assert.Equal(ControlClientBase.StatusEnum.NotConnected, client.Status)
            End Using
        End Function

        <Fact>
        Public Async Function ConnectedReplyWithoutServerInformationStillLogsOn() As Task
            Dim client As New ControlClient4
            ' A bare +CONNECTED still leads to the logon that ConnectAndLogOn checks. It leaves
            ' ServerInformation as an empty string, not Nothing.
            Using peer = Await ConnectAndLogOn(client, ControlClientBase.NetworkRequestEnum.Polite, "+CONNECTED")
                Assert.Equal("", client.ServerInformation)
                Await client.DisconnectAsync()
            End Using
        End Function

        ' The values go as numbers: under Mono, xunit finds no case whose data are enums of Common5
        ' (its WPF assembly attributes do not load), and the theory never ran.
        <Theory>
        <InlineData(CInt(ControlClientBase.NetworkReleaseEnum.NeverRelease), False, CInt(ControlClientBase.StatusEnum.NotConnected))>
        <InlineData(CInt(ControlClientBase.NetworkReleaseEnum.WaitRelease), True, CInt(ControlClientBase.StatusEnum.Connected))>
        Public Async Function PoliteRequestIsRefusedAsTheControllerReleases(controllerRelease As ControlClientBase.NetworkReleaseEnum, grantedLater As Boolean, status As ControlClientBase.StatusEnum) As Task
            ' NET_CONTROL_FAIL carries a reason word and the controller's release mode as a
            ' number. NeverRelease gives WillBeGrantedLater False and a client that ends
            ' NotConnected; WaitRelease gives True and a client that stays Connected.
            Dim client As New ControlClient4
            Dim refused As New TaskCompletionSource(Of ControlClientBase.NetworkControlFailEventArgs)
            AddHandler client.ControlRefused, Sub(sender, e) refused.TrySetResult(e)
            Using peer = Await ConnectAndLogOn(client, ControlClientBase.NetworkRequestEnum.Polite)
                Send(peer.GetStream(), $"NET_CONTROL_FAIL Studio1 {CInt(controllerRelease)}")
                Dim e = Await WithinSeconds(refused.Task)
                Assert.Equal("Studio1", e.Reason)
                Assert.Equal(grantedLater, e.WillBeGrantedLater)
                ' The status is checked only once, so the 200 ms wait gives the client time to act
                ' on the refusal after it has raised ControlRefused.
                Await Task.Delay(200)
                Assert.Equal(status, client.Status)
            End Using
        End Function

        <Fact>
        Public Async Function ServerClosingWhileClientHasControlEndsControlByTheServer() As Task
            Dim client As New ControlClient4
            Dim granted As New TaskCompletionSource(Of Boolean)
            Dim ended As New TaskCompletionSource(Of ControlClientBase.NetworkControlEndedEventArgs)
            AddHandler client.ControlGranted, Sub() granted.TrySetResult(True)
            AddHandler client.ControlEnded, Sub(sender, e) ended.TrySetResult(e)
            Using peer = Await ConnectAndLogOn(client, ControlClientBase.NetworkRequestEnum.Polite)
                Send(peer.GetStream(), "NET_CONTROL_START")
                Await WithinSeconds(granted.Task)
                ' Closing the controller's end while the client has control must raise
                ' ControlEnded with EndedByClient False and leave the client NotConnected.
                peer.Close()
                Assert.False((Await WithinSeconds(ended.Task)).EndedByClient)
                Assert.Equal(ControlClientBase.StatusEnum.NotConnected, client.Status)
            End Using
        End Function
    End Class

    Public Class EmailTests
        <Fact>
        Public Sub ServerDetailsAndAddressesRoundTripThroughXml()
            ' The password holds <, > and &, so the round trip checks that XML escaping keeps it
            ' intact. Turning the XML into text and parsing it again stands for a save and a load.
            Dim details As New EmailServerDetails With {.ServerAddress = "mail.example.org", .ServerPort = 587, .UseSsl = True,
                                                        .RequireLogin = True, .UserName = "studio", .Password = "p<w>&d", .Domain = "STATION"}
            Dim readBack As New EmailServerDetails
            Assert.True(readBack.SetXml(XElement.Parse(details.GetXml().ToString())))
            Assert.Equal({"mail.example.org", "studio", "p<w>&d", "STATION"}, {readBack.ServerAddress, readBack.UserName, readBack.Password, readBack.Domain})
            Assert.Equal(CShort(587), readBack.ServerPort)
            Assert.True(readBack.UseSsl AndAlso readBack.RequireLogin)
            ' GetCredentials must carry the Domain through as well as the other fields.
            Assert.Equal("STATION", readBack.GetCredentials().Domain)

            ' The first address is in the Name <address> form; after the round trip its display
            ' name must come back apart from the address.
            Dim addresses As New EmailAddresses From {New EmailAddress("News Desk <news@example.org>"), New EmailAddress("studio@example.org")}
            Dim addressesBack As New EmailAddresses
            Assert.True(addressesBack.SetXml(XElement.Parse(addresses.GetXml().ToString())))
            Dim mail = addressesBack.GetMailAddressCollection()
            Assert.Equal({"news@example.org", "studio@example.org"}, mail.Select(Function(a) a.Address))
            Assert.Equal("News Desk", mail(0).DisplayName)
        End Sub

        <Fact>
        Public Sub TlsSettingRoundTripsThroughXml()
            Dim readBack As New EmailServerDetails
            Assert.True(readBack.SetXml(XElement.Parse(New EmailServerDetails With {.UseTLS = True}.GetXml().ToString())))
            Assert.True(readBack.UseTLS)
        End Sub

        <Fact>
        Public Sub AnAddressThatCannotBeParsedIsLeftOutOfTheRecipients()
            ' An address that does not parse is left out of the MailAddressCollection instead of
            ' failing the whole list.
            Dim addresses As New EmailAddresses From {New EmailAddress("not an address"), New EmailAddress("studio@example.org")}
            Assert.Equal({"studio@example.org"}, addresses.GetMailAddressCollection().Select(Function(a) a.Address))
        End Sub

        <Fact>
        Public Sub EmptyOrMissingXmlLeavesTheDetailsUnchanged()
            Dim details As New EmailServerDetails With {.ServerAddress = "mail.example.org"}
            ' Nothing, or an element with no children, reads as failure (False). An element
            ' holding only an unreadable port still counts as read, keeps the ServerAddress set
            ' earlier and ends with port 25.
            Assert.False(details.SetXml(Nothing))
            Assert.False(details.SetXml(New XElement("serverDetails")))
            Assert.True(details.SetXml(XElement.Parse("<serverDetails><serverPort>not a port</serverPort></serverDetails>")))
            Assert.Equal("mail.example.org", details.ServerAddress)
            Assert.Equal(CShort(25), details.ServerPort)
        End Sub
    End Class

    Public Class DatabasesTests
        <Fact>
        Public Sub LegacyDescriptionRoundTripsTextWithSpacesAndSeparators()
            ' The connection string, name and description hold spaces, =, ; and %, which the
            ' legacy text must carry without breaking its fields. Version and a UTC time must also
            ' come back exactly.
            Dim description As New DatabaseDescription With {
                .DBConnect = "Data Source=studio\SQLEXPRESS;Integrated Security=True", .DBName = "Myriad Main",
                .Description = "Main = live 100%", .DatabaseType = DatabaseDescription.DatabaseTypeEnum.MyriadDB5,
                .DatabaseSubType = 2, .Version = 5.00061F, .LastAccessedDateTime = New Date(2024, 1, 2, 3, 4, 5, DateTimeKind.Utc),
                .LastAccessedSoftware = "Myriad Playout v5"}
            Dim readBack As New DatabaseDescription
            Assert.True(Databases.SetDatabaseDescriptionLegacySerialisation(readBack, Databases.GetDatabaseDescriptionLegacySerialisation(description)))
            Assert.Equal({description.DBConnect, description.DBName, description.Description, description.LastAccessedSoftware},
                         {readBack.DBConnect, readBack.DBName, readBack.Description, readBack.LastAccessedSoftware})
            Assert.Equal(DatabaseDescription.DatabaseTypeEnum.MyriadDB5, readBack.DatabaseType)
            Assert.Equal(2, readBack.DatabaseSubType)
            Assert.Equal(5.00061F, readBack.Version)
            Assert.Equal(description.LastAccessedDateTime, readBack.LastAccessedDateTime)
        End Sub

        <Fact>
        Public Sub LegacyDescriptionWithoutSectionsKeepsTheDateAndZeroesTheRest()
            Dim lastAccessed = New Date(2020, 5, 6)
            Dim readBack As New DatabaseDescription With {.LastAccessedDateTime = lastAccessed, .Version = 4.5F}
            ' A legacy string without sections: DBName takes the text up to the space and
            ' Description comes back empty. Version is zeroed from 4.5, but LastAccessedDateTime
            ' keeps its earlier value.
            Assert.True(Databases.SetDatabaseDescriptionLegacySerialisation(readBack, "DBName=Old PSQVersion=-2"))
            Assert.Equal("Old", readBack.DBName)
            Assert.Equal("", readBack.Description)
            Assert.Equal(0.0F, readBack.Version)
            Assert.Equal(lastAccessed, readBack.LastAccessedDateTime)
            ' A Nothing target gives False rather than an exception.
            Assert.False(Databases.SetDatabaseDescriptionLegacySerialisation(Nothing, "DBName=Old"))
        End Sub
    End Class

End Namespace
