' Produces a summary row for every directory contact that has a login name. Each row shows the
' contact's category, security group, personal media range, local and remote login warnings,
' one-time-password state and last login time. The work method reads users, categories and
' security groups at the same time. It then walks the users in login-name order, copying each into
' a MyriadUser so its Myriad permissions can be filled in. A last-login read is awaited for each
' user, and progress captions and cancellation are checked once per user.
Imports GaldeLio.Common5
Imports GaldeLio.MyriadDatabaseCore5.Stations

Namespace Reports

    Public Class Users

        Public Class UsersSummaryReport
            Inherits ReportBase

            Public Overrides ReadOnly Property UsesRunDates As Boolean = False

            Public Sub New()
                MyBase.New()
                TitlePrefix = "User Summary Report"
            End Sub

            ''' <summary>
            ''' Must be assigned before the report runs; when it is Nothing, the work method returns
            ''' False at once.
            ''' </summary>
            Public DirectoryDatabase As Directory5.DirectoryDatabase

            Public Class UserSummaryReportItem
                Inherits ReportItem

                Public Property LoginName As String
                Public Property FullName As String
                Public Property LastLoginDate As String
                Public Property CategoryDescription As String
                Public Property SecurityGroupDescription As String
                Public Property PersonalMediaStartId As Integer
                Public Property PersonalMediaEndId As Integer
                Public Property LocalLoginStatus As String
                Public Property RemoteLoginStatus As String
                Public Property OTPStatus As String

                Public Sub New()
                    MyBase.New()
                End Sub

                ''' <summary>
                ''' The null-conditional reads leave Reference, LoginName and FullName as Nothing
                ''' when the user is Nothing, instead of throwing.
                ''' </summary>
                Public Sub New(user As MyriadUser)
                    Reference = user?.Reference
                    LoginName = user?.LoginName
                    FullName = user?.Name
                End Sub

            End Class

            Protected Overrides Async Function DoCreateReportWorkAsync(results As IList(Of ReportItem), progress As ProgressClass, props As Dictionary(Of String, String), metrics As Dictionary(Of String, Double), ct As Threading.CancellationToken) As Threading.Tasks.Task(Of Boolean)
                If DirectoryDatabase Is Nothing Then Return False

                Try
                    With DirectoryDatabase

                        ' All three reads start before any is awaited, so they run at the same
                        ' time. After Task.WhenAll, reading .Result does not block.
                        Dim usersTask = .ReadContactsWithLoginNameAsync(SilentMode)
                        Dim categoriesTask = .ReadContactCategoriesAsync(SilentMode)
                        Dim groupsTask = .ReadSecurityGroupsAsync(SilentMode)
                        Await Task.WhenAll(usersTask, categoriesTask, groupsTask)

                        ' Categories are flattened with GetSelfAndChildren, so a user whose
                        ' category is nested under another still finds its description. When a
                        ' reference has no match, FirstOrDefault leaves the description as
                        ' Nothing.
                        Dim categories As New List(Of Directory5.Category)
                        If categoriesTask.Result IsNot Nothing Then
                            For Each category In categoriesTask.Result
                                categories.AddRange(category.GetSelfAndChildren)
                            Next
                        End If

                        Dim groups = groupsTask.Result

                        Dim users As List(Of Directory5.Contact) = usersTask.Result
                        If users Is Nothing Then Return False

                        ' Rows are added in login-name order, because results receives them in
                        ' loop order.
                        users = users.OrderBy(Function(u) u.LoginName).ToList
                        For userIndex = 0 To users.Count - 1
                            Dim user As New MyriadUser
                            users(userIndex).CloneInto(user)
                            user.FillMyriadPermissions()

                            Dim userItem As New UserSummaryReportItem(user)

                            If progress IsNot Nothing Then
                                progress.CurrentActionCaption = "Checking " & user.Name
                                ' The "/" operator divides as floating point, so user 5 of 20
                                ' gives 25. The last user shows 100*(n-1)/n, not 100.
                                progress.CurrentActionProgress = 100 * (userIndex / users.Count)
                            End If

                            ' Cancellation is checked once per user. Stopping returns False and
                            ' keeps the rows already added to results.
                            If ct.IsCancellationRequested Then Return False

                            ' Category
                            userItem.CategoryDescription = categories.Where(Function(c) c.Reference = user.Category).Select(Function(c) c.Description).FirstOrDefault

                            ' SG
                            userItem.SecurityGroupDescription = groups.Where(Function(s) s.Reference = user.SecurityGroup).Select(Function(s) s.Description).FirstOrDefault

                            Dim optionsOK As New List(Of String)
                            Dim optionsRemote As New List(Of String)

                            With user
                                ' A disabled login is a problem for both local and remote access,
                                ' so it goes into both lists.
                                If .LoginDisabled Then optionsOK.Add("Login disabled") : optionsRemote.Add("Login disabled")
                                ' A blank stored hash, or one equal to the hash of an empty
                                ' string, counts as no password. The comparison ignores case, so
                                ' upper- and lower-case hex hashes both match.
                                If String.IsNullOrWhiteSpace(.PasswordMd5) OrElse .PasswordMd5.Equals(GaldeLio.Directory5.DirectoryShared.CreateMd5Hash(""), StringComparison.InvariantCultureIgnoreCase) Then optionsOK.Add("No password set")
                                ' The remote check also flags a password whose hash equals the
                                ' hash of the login name itself.
                                If String.IsNullOrWhiteSpace(.PasswordMd5) OrElse .PasswordMd5.Equals(GaldeLio.Directory5.DirectoryShared.CreateMd5Hash(.LoginName), StringComparison.InvariantCultureIgnoreCase) OrElse .PasswordMd5.Equals(GaldeLio.Directory5.DirectoryShared.CreateMd5Hash(""), StringComparison.InvariantCultureIgnoreCase) Then optionsRemote.Add("Password is simple, may be refused")
                                If Not .MyriadPermissions.General.CanAccessRemotely Then optionsRemote.Add("Remote access disabled")
                            End With

                            userItem.PersonalMediaStartId = user.MyriadPermissions.MediaItems.PersonalMediaRangeStartId
                            userItem.PersonalMediaEndId = user.MyriadPermissions.MediaItems.PersonalMediaRangeEndId
                            ' An empty list becomes "OK". Otherwise entries are joined with a
                            ' comma and no space, for example "Login disabled,No password set".
                            If optionsOK.Count = 0 Then optionsOK.Add("OK")
                            If optionsRemote.Count = 0 Then optionsRemote.Add("OK")
                            userItem.LocalLoginStatus = String.Join(",", optionsOK.ToArray)
                            userItem.RemoteLoginStatus = String.Join(",", optionsRemote.ToArray)

                            ' When MFA is disabled for the login, the row shows "Disabled" whether
                            ' or not an OTP key is stored.
                            If user.LoginDisableMFA Then
                                userItem.OTPStatus = "Disabled"
                            Else
                                userItem.OTPStatus = If(user.HasOTPKey, "Yes", "No")
                            End If

                            Dim lastLogin As Directory5.EventItem = Await DirectoryDatabase.ReadContactLastLoginAsync(user.Reference, SilentMode)
                            ' When there is no login event, LastLoginDate stays Nothing. Otherwise
                            ' the UTC time is converted to local time and formatted with the
                            ' current culture's full date/time pattern.
                            If lastLogin IsNot Nothing Then userItem.LastLoginDate = lastLogin.EventDateUtc.ToLocalTime.ToString("F")

                            results.Add(userItem)
                        Next

                    End With
                Catch ex As Exception
                    ' Any exception from the reads or the loop ends the run here. The error is
                    ' reported using the SilentMode setting, and the run returns False.
                    ___BRDebug.ReportError("reading the User information from the database to create the User Summary Report", ex, SilentMode)
                    Return False
                End Try

                Return True
            End Function

        End Class

    End Class

End Namespace
