Imports System.IO

Namespace Common5
''' <summary>
''' Settings profiles: each named profile keeps its files in its own Profiles\[name] folder, either
''' for this user on this computer (local) or for every user (shared, under the common
''' application data). Multiple profiles are switched on by the MultiProfilesEnabled value of the
''' HKLM key SOFTWARE\GaldeLio\Profiles.
''' </summary>
Public Module Profiles

    Friend Const PROFILES_FOLDER As String = "Profiles"
    Private Const PROFILES_REGKEY As String = "SOFTWARE\GaldeLio\Profiles"

    Public Function IsMultiProfilesEnabled() As Boolean
        Return BRRegistry.ReadDWord(BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE, PROFILES_REGKEY, "MultiProfilesEnabled", 0) <> 0
    End Function

    ''' <summary>The number of profile folders in the given locations.</summary>
    Public Function GetNumberProfiles(locations As ProfileDescription.LocationTypeFlags) As Integer
        Dim count = 0
        If (locations And ProfileDescription.LocationTypeFlags.Local) <> 0 Then
            count += CountFolders(Path.Combine(___BRGeneral.GetLocalFilesDirectory(""), PROFILES_FOLDER))
        End If
        If (locations And ProfileDescription.LocationTypeFlags.Shared) <> 0 Then
            count += CountFolders(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "GaldeLio", PROFILES_FOLDER))
        End If
        Return count
    End Function

    Private Function CountFolders(folder As String) As Integer
        Return If(Directory.Exists(folder), Directory.GetDirectories(folder).Length, 0)
    End Function

End Module

''' <summary>Describes where settings profiles are kept.</summary>
Public Class ProfileDescription
    <Flags>
    Public Enum LocationTypeFlags As Integer
        Local = 1
        [Shared] = 2
        All = Local Or [Shared]
    End Enum
End Class
End Namespace
