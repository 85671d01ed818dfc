' Lets the application listen for HTTP on a port, and checks incoming Web API calls against API
' keys. Firewall runs two elevated netsh commands in order: first the URL reservation, then an
' inbound TCP firewall rule. It also offers a Yes/No prompt and a help text that show the same
' commands for running by hand. AuthorizeByApiKeyAttribute compares the X-API-Key header with one
' of two process-wide key lists. On a mismatch it hands Web API an AuthenticationFailureResult,
' which becomes a 401 response.
Imports System.Net.Http
Imports System.Security.Claims
Imports System.Threading
Imports System.Web.Http.Filters
Imports System.Windows

Imports GaldeLio.Common5.Logging.debug
Imports GaldeLio.Common5.Logging.general

Namespace Connections
    Public Class Firewall
        Public Const INFOURL_HTTPSERVICE As String = "http://support.example/MV5PHTTP"

        ''' <summary>
        ''' Returns True once both elevated netsh runs have been launched and have exited; exit
        ''' codes are not read. silentMode is passed only when reporting errors from the reservation
        ''' step; errors from the firewall-rule step always pass False.
        ''' </summary>
        Public Shared Function SetupFirewallOptions(baseUrl As String, servicePort As Integer, silentMode As Boolean) As Boolean
            EnterMethod2(DebugMode.Normal, "")

            Try
                ' The url is placed unquoted into the netsh argument string, where quotes or
                ' whitespace would split the url=... argument. The ArgumentException lands in the
                ' outer Catch and the method returns False. A Nothing url passes this check.
                If baseUrl IsNot Nothing AndAlso baseUrl.IndexOfAny({""""c, " "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}) >= 0 Then
                    Throw New ArgumentException("The url contains characters that are not allowed.", NameOf(baseUrl))
                End If

                Dim name As String = GetEveryoneSecurityGroupName()
                ' The runas verb asks Windows for elevation. If that prompt is declined,
                ' Process.Start throws, the outer Catch returns False and the firewall step never
                ' runs.
                Dim startupInfo As New ProcessStartInfo("netsh.exe", $"http add urlacl url={baseUrl} user=""{name}""") With {.Verb = "runas"}

                'launch the process
                Using proc As Process = Process.Start(startupInfo)
                    'and wait 
                    Do Until proc.HasExited
                        ' This polling blocks the calling thread until netsh ends, so the firewall
                        ' rule is added only after the reservation command has finished.
                        Thread.Sleep(100)
                    Loop
                End Using

                ' A separate Try, so that a failure here is reported with False while the
                ' reservation already made stays in place.
                Try
                    Dim cmdParams As String = $"advfirewall firewall add rule name=""Myriad v5 HTTP Connection"" dir=in action=allow protocol=TCP localport={ToInvariantString(servicePort)}"
                    Dim startupInfo2 As New ProcessStartInfo("netsh.exe", cmdParams) With {
                        .Verb = "runas"
                    }

                    'launch the process
                    Using proc As Process = Process.Start(startupInfo2)
                        'and wait 
                        Do Until proc.HasExited
                            Thread.Sleep(100)
                        Loop
                    End Using

                    ExitMethod2(DebugMode.Normal, "")
                    Return True
                Catch ex As Exception
                    ReportError("opening port 9180 on the firewall to allow remote connections", ex, False)
                    ExitMethod2(DebugMode.Normal, "failed to open FW port")
                    Return False
                End Try
            Catch ex As Exception
                ReportError("attempting to request Windows to allow this application to listen for HTTP requests", ex, silentMode)
                ExitMethod2(DebugMode.Normal, "retry Failed")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Returns True only when the user clicks Yes. In the text, placeholder {0} takes baseUrl
        ''' and {1} takes the group name, giving the same urlacl command that SetupFirewallOptions
        ''' runs.
        ''' </summary>
        Public Shared Function PromptForFirewallFix(baseUrl As String, everyoneGroupNameString As String) As Boolean
            Dim message As String = "There was a problem starting the http listener which is required for this application to communicate with other parts of the Myriad system - this is most likely due to security restrictions on the local pc." & vbCrLf &
                vbCrLf &
                "Would you like this application to run the correct Windows commands to allow this feature to start?" & vbCrLf &
                vbCrLf &
                "Alternatively, you can correct this manually by running a Command Prompt 'as Administrator' and enter:" & vbCrLf &
                vbCrLf &
                "  netsh http add urlacl url={0} user=""{1}"""
            Return MessageBox.Show(String.Format(message, baseUrl, everyoneGroupNameString),
                                        GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes
        End Function

        'diplay easy help with firewall diagnostics
        Public Shared Sub DisplayHttpServiceInformation(httpPort As Integer)
            Try
                ' Opening the help page is best effort; any failure is ignored so the command list
                ' is still built.
                Process.Start(INFOURL_HTTPSERVICE)
            Catch _ex As Exception
            End Try

            Dim groupName As String = GetEveryoneSecurityGroupName()

            Dim helpOutput As New System.Text.StringBuilder($"Some of the commands you may need to run from an elevated command prompt (i.e. 'Run As Administrator') are listed below.")
            helpOutput.AppendLine()
            helpOutput.AppendLine($"Note: You will need to restart Myriad for any changes to the Service Host Or Windows Firewall to take effect, also, the first may show an error that the 'rule does not exist' which is normal and can be ignored.")
            helpOutput.AppendLine()
            helpOutput.AppendLine($"netsh http add urlacl url=http://+:{ToInvariantString(httpPort)}/ user=""{groupName}""")
            helpOutput.AppendLine()
            ' Delete comes before add so that rerunning the commands replaces the rule rather than
            ' adding a second one; on a first run, delete reports the missing rule, as the note
            ' says.
            helpOutput.AppendLine($"netsh advfirewall firewall delete rule name=""Myriad v5 HTTP Connection"" dir=in protocol=TCP localport={ToInvariantString(httpPort)}")
            helpOutput.AppendLine($"netsh advfirewall firewall add rule name=""Myriad v5 HTTP Connection"" dir=in action=allow protocol=TCP localport={ToInvariantString(httpPort)}")

            'now get Windows to display the output
            Dim tempFile As String = GetTempFilename("txt")
            ' Written to a .txt temp file and opened through the shell so the user can copy the
            ' commands. If writing the file throws, the same text is shown in a message box
            ' instead.
            Try
                System.IO.File.WriteAllText(tempFile, helpOutput.ToString)
                Try
                    Process.Start(tempFile)
                Catch _ex As Exception
                End Try
            Catch ex As Exception
                MessageBox.Show(helpOutput.ToString(), GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Information)
            End Try
        End Sub

    End Class

    Public Class AuthorizeByApiKeyAttribute
        Inherits Attribute
        Implements IAuthenticationFilter

        'read only keys
        Public Shared ReadOnly ReadAuthorizationApiKeys As New List(Of String)
        'read / write keys
        Public Shared ReadOnly WriteAuthorizationApiKeys As New List(Of String)

        ''' <summary>
        ''' When True, only WriteAuthorizationApiKeys is checked. A key held only in the read list
        ''' is then refused, and a write key passes read targets only if it is also in the read
        ''' list.
        ''' </summary>
        Public Property NeedsWritePermission As Boolean

        Public Sub New()
        End Sub

        ''' <summary>
        ''' False allows at most one instance of this filter on a given target.
        ''' </summary>
        Public ReadOnly Property AllowMultiple As Boolean Implements IFilter.AllowMultiple
            Get
                Return False
            End Get
        End Property

        Public Function AuthenticateAsync(context As HttpAuthenticationContext, cancellationToken As CancellationToken) As Task Implements IAuthenticationFilter.AuthenticateAsync
            Dim apiKeysHeader As IEnumerable(Of String) = Nothing
            Dim apiKeys As List(Of String) = If(NeedsWritePermission, WriteAuthorizationApiKeys, ReadAuthorizationApiKeys)

            ' An empty selected list lets every request through. Otherwise the header must be
            ' present, and at least one of its values must match a stored key case-sensitively;
            ' e.g. header values {"a","k1"} against the list {"k1"} succeed.
            If apiKeys.Count = 0 OrElse (context.Request.Headers.TryGetValues("X-API-Key", apiKeysHeader) AndAlso apiKeysHeader.Intersect(apiKeys).Any()) Then
                ' The non-empty authentication type makes the identity report IsAuthenticated; it
                ' carries no claims.
                context.Principal = New ClaimsPrincipal(New ClaimsIdentity("Negotiate"))
            Else
                ' Setting ErrorResult instead of a principal makes Web API stop the request and
                ' return this result.
                context.ErrorResult = New AuthenticationFailureResult("Invalid or Missing API Key", context.Request)
            End If

            Return Task.CompletedTask
        End Function

        Public Function ChallengeAsync(context As HttpAuthenticationChallengeContext, cancellationToken As CancellationToken) As Task Implements IAuthenticationFilter.ChallengeAsync
            'nothing to do here
            Return Task.CompletedTask
        End Function

    End Class

    ''' <summary>
    ''' Built by AuthorizeByApiKeyAttribute on failure; it yields a 401 Unauthorized response
    ''' carrying the reason phrase and the original request.
    ''' </summary>
    Public Class AuthenticationFailureResult
        Implements System.Web.Http.IHttpActionResult

        Public Sub New(reasonPhrase As String, request As HttpRequestMessage)
            Me.ReasonPhrase = reasonPhrase
            Me.Request = request
        End Sub

        Public Property ReasonPhrase As String
        Public Property Request As HttpRequestMessage

        Public Function ExecuteAsync(cancellationToken As CancellationToken) As Task(Of HttpResponseMessage) Implements System.Web.Http.IHttpActionResult.ExecuteAsync
            Return Task.FromResult(Execute())
        End Function

        Private Function Execute() As HttpResponseMessage
            Dim response As HttpResponseMessage = New HttpResponseMessage(Net.HttpStatusCode.Unauthorized) With {
                    .RequestMessage = [Request],
                    .ReasonPhrase = ReasonPhrase
                }
            Return response
        End Function
    End Class
End Namespace
