Imports System.IO
Imports System.Security.Cryptography
Imports System.Windows
Imports System.Windows.Threading
Imports GaldeLio.Common5
Imports GaldeLio.Directory5
Imports GaldeLio.MyriadMediaEngineCore5

Partial Public Class DbCoreShared

    Public Shared Async Function CheckDirectoryAppSecurityAreas(db As DirectoryDatabase, silentMode As Boolean) As Task(Of ExitCodesEnum)

        EnterMethod2(DebugMode.Normal)

        Dim aDb As DirectoryDatabase

        'get a local connection to the Directory Database
        aDb = db

        Dim AreaInfos As List(Of SecurityLogging.ApplicationAreaInfo) = SecurityLogging.GetAllApplicationAreas

        Dim AppRegistered As Boolean = False

        'once for each Application Area
        For Each ai As SecurityLogging.ApplicationAreaInfo In AreaInfos

            Try

                Dim CurrentVersion As Single

                'get the current registered version for this Application Area from the Directory Database
                CurrentVersion = Await aDb.QueryRegisteredApplicationAreaVersionAsync(ai.AppAreaId, silentMode)
                If CurrentVersion = 0 Then
                    'the Application Area id is not registered in the Directory, so it must be registered now

                    AppRegistered = True

                    Try

                        ' The version literal 5.00098F appears three times and must match in all
                        ' of them. Areas stored with a lower version are treated as outdated on
                        ' every start.
                        Await aDb.RegisterApplicationAreaAsync(ai.AppAreaId, EnumDescription(ai.AppAreaId), 5.00098F, silentMode)

                    Catch ex As Exception
                        ReportError($"registering the Application Area '{EnumDescription(ai.AppAreaId)}' with the Directory", ex, False)

                        ExitMethod2(DebugMode.Normal, $"failed to register the Application Area '{EnumDescription(ai.AppAreaId)}'")

                        Return ExitCodesEnum.OtherFailure

                    End Try

                End If

                ' AppRegistered is never reset inside the loop, so once any area is registered or
                ' outdated, every later area also has its events registered again.
                If AppRegistered OrElse (CurrentVersion > 0 And CurrentVersion < 5.00098F) Then
                    'a new version of the Application Area is being registered, so the Application Area registrations
                    'have to be updated

                    AppRegistered = True

                    'register the application events of the Application Area with the Directory
                    Try

                        Await aDb.RegisterApplicationEventInfosAsync(ai.AppAreaId, ai.EventsEnum, silentMode)

                    Catch ex As Exception
                        ' An event registration failure stops the whole check with OtherFailure. For an
                        ' outdated area this is before its version is raised, so its events are tried
                        ' again on the next start; a new area was already registered above.
                        ReportError($"registering the application events for '{EnumDescription(ai.AppAreaId)}' with the Directory", ex, False)

                        ExitMethod2(DebugMode.Normal, $"failed to register application events for '{EnumDescription(ai.AppAreaId)}'")

                        Return ExitCodesEnum.OtherFailure

                    End Try

                End If

                ' Events are registered before the version is raised. A failed update is only
                ' reported, so the area is retried on the next start.
                If CurrentVersion > 0 And CurrentVersion < 5.00098F Then

                    'the Application Area has been previously registered with the Database but ....
                    'the version has changed so update the registration details

                    Try

                        Await aDb.RegisterApplicationAreaAsync(ai.AppAreaId, EnumDescription(ai.AppAreaId), 5.00098F, silentMode)
                        AppRegistered = True

                    Catch ex As Exception
                        ReportError($"updating the registration for the Application Area '{EnumDescription(ai.AppAreaId)}' with the Directory", ex, False)

                    End Try

                End If

            Catch ex As Exception
                ' A failed query stops the whole check with NotOK. Areas already registered in
                ' earlier passes stay registered.
                ReportError($"querying the registered Application Area '{EnumDescription(ai.AppAreaId)}' with the Directory", ex, False)

                ExitMethod2(DebugMode.Normal, $"failed to Query the registered Application Area '{EnumDescription(ai.AppAreaId)}'")

                Return ExitCodesEnum.OtherFailure

            End Try

        Next

        If AppRegistered Then

            'a new Application Area version has been registered so the Application Permissions (and related Application Rights and links to
            'the Studio Profiles must be updated)
            Try

                Await aDb.RegisterApplicationPermissionInfosAsync(MyriadPermissions.GetAllPermissionIDs, silentMode)

                ' The result of the basic security check is ignored. Only an exception reaches the
                ' handler below.
                If Not Await CheckBasicDirectorySecurityAsync(db, silentMode) Then
                    'not throwing exception
                End If

            Catch ex As Exception
                ' A permission registration failure does not change the result, which is still OK.
                ReportError("updating the registration for the Application Permissions with the Directory", ex, False)

            End Try

        End If

        aDb = Nothing

        ExitMethod2(DebugMode.Normal)

        Return ExitCodesEnum.OK

    End Function

End Class
