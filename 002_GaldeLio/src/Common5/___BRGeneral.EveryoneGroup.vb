Imports System.Security.Principal

Namespace Common5
Partial Public Module ___BRGeneral
    ''' <summary>
    ''' The local name of the Everyone group (well-known SID S-1-1-0), which differs by Windows
    ''' language, as netsh and icacls commands need it.
    ''' </summary>
    Public Function GetEveryoneSecurityGroupName() As String
        Return New SecurityIdentifier(WellKnownSidType.WorldSid, Nothing).Translate(GetType(NTAccount)).Value
    End Function
End Module
End Namespace
