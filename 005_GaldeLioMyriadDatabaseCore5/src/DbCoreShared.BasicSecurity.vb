' Seeds default permission sets into four named security groups of a directory database, but only
' when the directory looks freshly set up. The checks run in a fixed order: logins other than
' GUEST, then the permissions of that login's group, then those of group 1, then the group list.
' Each check can end the method before anything is written. Each named group that is found then
' goes through the same cycle: read its PermissionsList, load it into DirectoryPermissions and
' MyriadPermissions, override flags, push both back into that list, and write it. Failures are
' passed to ReportError together with silentMode.
Imports System.Threading
Imports System.Threading.Tasks
Imports GaldeLio.Common5
Imports GaldeLio.Media5
Imports GaldeLio.LogDatabase5
Imports GaldeLio.MyriadMEUtils5
Imports GaldeLio.Playout5
Imports GaldeLio.MyriadMECore5

Imports GaldeLio.Directory5
Imports Xceed.Wpf.DataGrid
Imports Timer = System.Timers.Timer
Imports GaldeLio.Multimedia5
Imports System.IO
Imports System.Collections.ObjectModel
Imports GaldeLio.HardwareServiceCore5
Imports System.Net.Http


Partial Public Class DbCoreShared

    ''' <summary>
    ''' Applies default permissions to the New Users, Presenters, Producers and Administrators
    ''' groups only when the directory looks unconfigured. Returns False, with nothing written, when
    ''' more than one non-guest login exists, when that login's group already has permissions, or
    ''' when the contacts, their permissions, group 1 or the group list cannot be read. Otherwise
    ''' returns True, including after an
    ''' error.
    ''' </summary>
    Public Shared Async Function CheckBasicDirectorySecurityAsync(db As DirectoryDatabase, silentMode As Boolean) As Task(Of Boolean)
        Try

            Dim cleanDB As DirectoryDatabase = db

            ' A failure while reading contacts or their permissions is reported and returns False,
            ' so nothing is written.
            Try
                ' A Nothing result skips every login check, and execution carries on to the group
                ' 1 check rather than stopping here.
                Dim cs As List(Of Contact) = Await cleanDB.ReadContactsWithLoginNameAsync(silentMode)
                If cs IsNot Nothing Then
                    'get rid of the guest account
                    cs.RemoveAll(Function(c As Contact) String.Equals(c.LoginName, "GUEST", StringComparison.InvariantCultureIgnoreCase))

                    ' Example: GUEST plus two other logins leaves a count of 2, so the method
                    ' returns False and writes nothing; GUEST plus one login leaves 1 and
                    ' continues.
                    If cs.Count > 1 Then
                        Return False
                    End If

                    ' After the count check the list holds zero or one contact, so this loop runs
                    ' at most once; with zero contacts it is skipped.
                    For Each c In cs
                        'if it gets to here then we have a user specific permissions
                        Dim csp As PermissionsList = Await cleanDB.ReadSecurityGroupPermissionsAsync(c.SecurityGroup, silentMode)
                        If csp IsNot Nothing Then
                            ' Any existing item means that group was already configured, so the
                            ' defaults must not be applied over it.
                            If csp.Items.Count > 0 Then
                                Return False
                            End If
                        Else
                            ' A Nothing list is treated as unreadable, not as empty, and blocks
                            ' the setup.
                            Return False
                        End If
                    Next
                End If
            Catch ex As Exception
                ' This inner handler covers only the contact and contact-group reads above and
                ' returns False. Errors from later steps fall to the outer handler instead, which
                ' returns True.
                ReportError("checking the default security group information in the Directory Database", ex, silentMode)
                Return False
            End Try

            'next check the security groups
            Dim asgp As PermissionsList = Await cleanDB.ReadSecurityGroupPermissionsAsync(1, silentMode)
            If asgp Is Nothing Then
                Return False
            End If
            ' If group 1 already has items, the method returns True without writing any group. It
            ' differs from the False paths above only in the value the caller sees.
            If asgp.Items.Count > 0 Then
                Return True
            End If

            Dim sgl As ObservableCollection(Of SecurityGroup) = Await cleanDB.ReadSecurityGroupsAsync(silentMode)
            If sgl Is Nothing Then
                Return False
            End If

            ' Only the count is checked here, not the descriptions. A list of four groups with
            ' other names passes, and any name not matched below is silently skipped.
            If sgl.Count < 4 Then
                Return True
            End If

            'new users group
            Dim pg As SecurityGroup = sgl.Where(Function(g As SecurityGroup) g.Description.Equals("New Users", StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault

            ' FirstOrDefault takes the first group whose Description matches case-insensitively.
            ' If none matches, pg is Nothing and this block is skipped without error.
            If pg IsNot Nothing Then
                ' Permissions are read fresh per group, and a Nothing result skips that group's
                ' write.
                Dim pp As PermissionsList = Await cleanDB.ReadSecurityGroupPermissionsAsync(pg.Reference, silentMode)
                If pp IsNot Nothing Then

                    'read in the directory permissions
                    Dim pd As New DirectoryPermissions
                    ' Both typed views share the same pp list. The directory flags are loaded,
                    ' overridden and synced back into pp first, then the Myriad view is loaded
                    ' from that updated pp, changed, synced back, and pp is written once.
                    pd.SyncFromPermissions(pp)

                    With pd
                        .CanEditDirectorySettings = False
                        .CanEditContacts = False
                        .CanEditUsers = False
                        .CanEditUsersAnywhere = False
                        .CanViewUserHistory = False
                    End With

                    pd.SyncToPermissions(pp)

                    Dim ppp As New MyriadPermissions
                    ppp.SyncMyriadPermissionsFromPermissions(pp)

                    With ppp.General
                        .CanEditApplicationSettings = False
                        .CanEditDatabaseSettings = False
                        .CanEditStationAttributes = False
                        .CanAccessRemotely = False
                        .CanChangeStation = False
                        .CanEditLiveReadScripts = False
                        .CanEditScheduleClocks = False
                        .CanSetMediaItemScheduling = False
                        .CanUseMyriadAnywhereLive = False
                        ' The role is still set to Announcer even though CanUseMyriadAnywhereLive
                        ' is False for this group.
                        .MyriadAnywhereLiveRole = GeneralPermissions.MyriadAnywhereLiveRoleEnum.Announcer
                        .CanUseMyriadSchedule = False
                        .CanUsePlayoutRemote = False
                    End With

                    With ppp.MediaItems
                        .CanEditLocalJumps = False
                        .CanEditPersonalJumps = True
                        .CanEditSharedJumps = False
                        .CanExportLocally = False
                        .CanExportPersonalMediaRemotely = False
                        .CanExportRemotely = False
                        .CanImportMediaPacks = False
                        .CanImportRemotely = False
                        .CanPublishItems = False
                        ' Clearing WriteRanges removes every media write range that was read.
                        ' Presenters get the same clear, while Producers and Administrators keep
                        ' whatever ranges were stored.
                        .WriteRanges.Clear()
                    End With

                    With ppp.Favourites
                        .CanEditPersonal = True
                        .CanEditShared = False
                    End With

                    With ppp.Log
                        .CanEditLog = False
                        .CanMassEditLog = False
                        .CanEditOnAirHourAnywhere = False
                        .CanLockUnlockItems = False
                        .CanMassEditLogRemotely = False
                        .CanRecordVoiceLinks = False
                        ' RestrictStationAccess is forced False here and for Producers and
                        ' Administrators. The Presenters block never assigns it, so Presenters
                        ' keep the stored value.
                        .RestrictStationAccess = False
                    End With

                    With ppp.News
                        .CanApproveStories = False
                        .CanEditSettings = False
                        .CanEditStories = False
                        .CanUseMyriadNews = False
                    End With

                    With ppp.Reports
                        .CanRunPlayLogReports = False
                    End With

                    With ppp.StationConnections
                        .CanStartStopEncoders = False
                        .CanUpdateNowPlayingInformation = False
                    End With

                    ppp.SyncMyriadPermissionsToPermissions(pp)

                    ' The write is awaited before the next group is handled. If it throws, the
                    ' outer handler returns True with earlier groups already written and later
                    ' ones untouched.
                    Await cleanDB.WriteSecurityGroupPermissionsAsync(pg.Reference, pp, silentMode)

                End If
            End If

            ' pg is reused for the next lookup, so each block depends only on its own
            ' FirstOrDefault result and not on whether the previous group was found.
            pg = sgl.Where(Function(g As SecurityGroup) g.Description.Equals("Presenters", StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault

            If pg IsNot Nothing Then
                Dim pp As PermissionsList = Await cleanDB.ReadSecurityGroupPermissionsAsync(pg.Reference, silentMode)
                If pp IsNot Nothing Then

                    'read in the directory permissions
                    Dim pd As New DirectoryPermissions
                    pd.SyncFromPermissions(pp)

                    ' Presenters get the same directory restrictions as New Users; the differences
                    ' between the two groups are all in the Myriad flags below.
                    With pd
                        .CanEditDirectorySettings = False
                        .CanEditContacts = False
                        .CanEditUsers = False
                        .CanEditUsersAnywhere = False
                        .CanViewUserHistory = False
                    End With

                    pd.SyncToPermissions(pp)

                    Dim ppp As New MyriadPermissions
                    ppp.SyncMyriadPermissionsFromPermissions(pp)

                    With ppp.General
                        .CanEditApplicationSettings = False
                        .CanEditDatabaseSettings = False
                        .CanEditStationAttributes = False
                        .CanAccessRemotely = True
                        .CanChangeStation = True
                        .CanEditLiveReadScripts = False
                        .CanEditScheduleClocks = False
                        .CanSetMediaItemScheduling = False
                        .CanUseMyriadAnywhereLive = True
                        ' The Presenter role is paired here with CanUseMyriadAnywhereLive set
                        ' True, unlike New Users.
                        .MyriadAnywhereLiveRole = GeneralPermissions.MyriadAnywhereLiveRoleEnum.Presenter
                        .CanUseMyriadSchedule = False
                        .CanUsePlayoutRemote = True
                    End With

                    With ppp.MediaItems
                        .CanEditLocalJumps = False
                        .CanEditPersonalJumps = True
                        .CanEditSharedJumps = False
                        ' Presenters may import remotely and export locally or personal media
                        ' remotely, but CanExportRemotely stays False for general media.
                        .CanImportRemotely = True
                        .CanExportLocally = True
                        .CanExportPersonalMediaRemotely = True
                        .CanExportRemotely = False
                        .CanImportMediaPacks = False
                        .CanPublishItems = False
                        .WriteRanges.Clear()
                    End With

                    With ppp.Favourites
                        .CanEditPersonal = True
                        .CanEditShared = False
                    End With

                    ' Presenters can edit the log and record voice links but get no mass-edit,
                    ' on-air-hour or lock rights. RestrictStationAccess is left as read.
                    With ppp.Log
                        .CanEditLog = True
                        .CanMassEditLog = False
                        .CanEditOnAirHourAnywhere = False
                        .CanLockUnlockItems = False
                        .CanMassEditLogRemotely = False
                        .CanRecordVoiceLinks = True
                    End With

                    ' Presenters can use news and edit stories but cannot approve them or change
                    ' news settings.
                    With ppp.News
                        .CanUseMyriadNews = True
                        .CanEditStories = True
                        .CanApproveStories = False
                        .CanEditSettings = False
                    End With

                    With ppp.Reports
                        .CanRunPlayLogReports = False
                    End With

                    ' Presenters may update now-playing information, but CanStartStopEncoders
                    ' stays False.
                    With ppp.StationConnections
                        .CanStartStopEncoders = False
                        .CanUpdateNowPlayingInformation = True
                    End With

                    ppp.SyncMyriadPermissionsToPermissions(pp)

                    Await cleanDB.WriteSecurityGroupPermissionsAsync(pg.Reference, pp, silentMode)

                End If
            End If

            ' The Producers lookup follows the same find, read, override and write cycle as the
            ' groups above.
            pg = sgl.Where(Function(g As SecurityGroup) g.Description.Equals("Producers", StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault

            If pg IsNot Nothing Then
                Dim pp As PermissionsList = Await cleanDB.ReadSecurityGroupPermissionsAsync(pg.Reference, silentMode)
                If pp IsNot Nothing Then

                    'read in the directory permissions
                    Dim pd As New DirectoryPermissions
                    pd.SyncFromPermissions(pp)

                    ' Producers may edit contacts and users anywhere and view user history, but
                    ' not the directory settings themselves.
                    With pd
                        .CanEditDirectorySettings = False
                        .CanEditContacts = True
                        .CanEditUsers = True
                        .CanEditUsersAnywhere = True
                        .CanViewUserHistory = True
                    End With

                    pd.SyncToPermissions(pp)

                    Dim ppp As New MyriadPermissions
                    ppp.SyncMyriadPermissionsFromPermissions(pp)

                    ' Producers get every general flag except application and database settings,
                    ' which stay reserved for Administrators.
                    With ppp.General
                        .CanEditApplicationSettings = False
                        .CanEditDatabaseSettings = False
                        .CanEditStationAttributes = True
                        .CanAccessRemotely = True
                        .CanChangeStation = True
                        .CanEditLiveReadScripts = True
                        .CanEditScheduleClocks = True
                        .CanSetMediaItemScheduling = True
                        .CanUseMyriadAnywhereLive = True
                        .MyriadAnywhereLiveRole = GeneralPermissions.MyriadAnywhereLiveRoleEnum.Producer
                        .CanUseMyriadSchedule = True
                        .CanUsePlayoutRemote = True
                    End With

                    ' This block sets no WriteRanges, so any ranges stored for Producers are
                    ' written back unchanged.
                    With ppp.MediaItems
                        .CanEditLocalJumps = True
                        .CanEditPersonalJumps = True
                        .CanEditSharedJumps = True
                        .CanImportRemotely = True
                        .CanExportLocally = True
                        .CanExportPersonalMediaRemotely = True
                        .CanExportRemotely = True
                        .CanImportMediaPacks = True
                        .CanPublishItems = True
                    End With

                    With ppp.Favourites
                        .CanEditPersonal = True
                        .CanEditShared = True
                    End With

                    With ppp.Log
                        .CanEditLog = True
                        .CanMassEditLog = True
                        .CanEditOnAirHourAnywhere = True
                        .CanLockUnlockItems = True
                        .CanMassEditLogRemotely = True
                        .CanRecordVoiceLinks = True
                        .RestrictStationAccess = False
                    End With

                    ' Producers may approve stories, but CanEditSettings for news stays False;
                    ' that is the only news flag separating them from Administrators.
                    With ppp.News
                        .CanUseMyriadNews = True
                        .CanEditStories = True
                        .CanApproveStories = True
                        .CanEditSettings = False
                    End With

                    ' No flag is set in this block, so CanRunPlayLogReports for Producers keeps
                    ' the value read from the database.
                    With ppp.Reports
                    End With

                    With ppp.StationConnections
                        .CanStartStopEncoders = True
                        .CanUpdateNowPlayingInformation = True
                    End With

                    ppp.SyncMyriadPermissionsToPermissions(pp)

                    Await cleanDB.WriteSecurityGroupPermissionsAsync(pg.Reference, pp, silentMode)

                End If
            End If

            ' The Administrators block sets every shown directory and Myriad flag to True.
            pg = sgl.Where(Function(g As SecurityGroup) g.Description.Equals("Administrators", StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault

            If pg IsNot Nothing Then
                Dim pp As PermissionsList = Await cleanDB.ReadSecurityGroupPermissionsAsync(pg.Reference, silentMode)
                If pp IsNot Nothing Then

                    'read in the directory permissions
                    Dim pd As New DirectoryPermissions
                    pd.SyncFromPermissions(pp)

                    With pd
                        .CanEditDirectorySettings = True
                        .CanEditContacts = True
                        .CanEditUsers = True
                        .CanEditUsersAnywhere = True
                        .CanViewUserHistory = True
                    End With

                    pd.SyncToPermissions(pp)

                    Dim ppp As New MyriadPermissions
                    ppp.SyncMyriadPermissionsFromPermissions(pp)

                    With ppp.General
                        .CanEditApplicationSettings = True
                        .CanEditDatabaseSettings = True
                        .CanEditStationAttributes = True
                        .CanAccessRemotely = True
                        .CanChangeStation = True
                        .CanEditLiveReadScripts = True
                        .CanEditScheduleClocks = True
                        .CanSetMediaItemScheduling = True
                        .CanUseMyriadAnywhereLive = True
                        ' Administrators receive the Producer role, the same value given to the
                        ' Producers group.
                        .MyriadAnywhereLiveRole = GeneralPermissions.MyriadAnywhereLiveRoleEnum.Producer
                        .CanUseMyriadSchedule = True
                        .CanUsePlayoutRemote = True
                    End With

                    With ppp.MediaItems
                        .CanEditLocalJumps = True
                        .CanEditPersonalJumps = True
                        .CanEditSharedJumps = True
                        .CanImportRemotely = True
                        .CanExportLocally = True
                        .CanExportPersonalMediaRemotely = True
                        .CanExportRemotely = True
                        .CanImportMediaPacks = True
                        .CanPublishItems = True
                    End With

                    With ppp.Favourites
                        .CanEditPersonal = True
                        .CanEditShared = True
                    End With

                    With ppp.Log
                        .CanEditLog = True
                        .CanMassEditLog = True
                        .CanEditOnAirHourAnywhere = True
                        .CanLockUnlockItems = True
                        .CanMassEditLogRemotely = True
                        .CanRecordVoiceLinks = True
                        .RestrictStationAccess = False
                    End With

                    With ppp.News
                        .CanUseMyriadNews = True
                        .CanEditStories = True
                        .CanApproveStories = True
                        .CanEditSettings = True
                    End With

                    ' Administrators are the only group here given CanRunPlayLogReports; it is
                    ' forced False for New Users and Presenters.
                    With ppp.Reports
                        .CanRunPlayLogReports = True
                    End With

                    With ppp.StationConnections
                        .CanStartStopEncoders = True
                        .CanUpdateNowPlayingInformation = True
                    End With

                    ppp.SyncMyriadPermissionsToPermissions(pp)

                    Await cleanDB.WriteSecurityGroupPermissionsAsync(pg.Reference, pp, silentMode)

                End If
            End If

            ' Reaching here returns True whether zero or all four groups were found and written.
            Return True

        Catch ex As Exception
            ' This outer handler covers the group 1 read, the group list read and every group
            ' write. Unlike the inner handler, it reports the error and then returns True.
            ReportError("checking the default security group information in the Directory Database", ex, silentMode)
            Return True
        End Try


    End Function

End Class
