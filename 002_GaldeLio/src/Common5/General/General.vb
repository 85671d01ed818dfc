Imports System.Security.Principal

Namespace Common5
''' <summary>Facts about the running process.</summary>
Public Module General

    ''' <summary>True when the process runs with administrator rights (needed to change machine-wide settings).</summary>
    Public Function IsElevated() As Boolean
        Try
            Using identity = WindowsIdentity.GetCurrent()
                Return New WindowsPrincipal(identity).IsInRole(WindowsBuiltInRole.Administrator)
            End Using
        Catch ex As Exception When TypeOf ex Is Security.SecurityException OrElse TypeOf ex Is PlatformNotSupportedException
            Return False
        End Try
    End Function

End Module
End Namespace
