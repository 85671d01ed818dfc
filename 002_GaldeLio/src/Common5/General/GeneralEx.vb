Imports System.IO

Namespace Common5
''' <summary>
''' File helpers for media folders, which may sit on DFS-replicated network shares.
''' </summary>
Public Module GeneralEx

    ''' <summary>
    ''' Deletes a file, read-only or not. Returns True when the file is gone (or never existed).
    ''' On a DFS share the file is first renamed aside, so a replica being synchronised does not
    ''' bring a half-deleted name back.
    ''' </summary>
    Public Function DFSDelete(filename As String) As Boolean
        If String.IsNullOrWhiteSpace(filename) Then Return False
        Try
            If Not File.Exists(filename) Then Return True
            File.SetAttributes(filename, FileAttributes.Normal)
            Dim deletingName = filename & "." & Guid.NewGuid().ToString("N") & ".deleting"
            File.Move(filename, deletingName)
            File.Delete(deletingName)
            Return True
        Catch ex As Exception
            ___BRDebug.ReportError($"deleting the file '{filename}'", ex, True)
            Return False
        End Try
    End Function

    ''' <summary>Marks a file as temporary (kept in cache by the file system) while it is being written.</summary>
    Public Sub SetTemporaryFileAttribute(filename As String)
        ChangeAttributes(filename, Function(a) a Or FileAttributes.Temporary)
    End Sub

    Public Sub ClearTemporaryFileAttribute(filename As String)
        ChangeAttributes(filename, Function(a) a And Not FileAttributes.Temporary)
    End Sub

    Private Sub ChangeAttributes(filename As String, change As Func(Of FileAttributes, FileAttributes))
        Try
            If File.Exists(filename) Then File.SetAttributes(filename, change(File.GetAttributes(filename)))
        Catch ex As Exception
            ___BRDebug.ReportError($"changing the attributes of the file '{filename}'", ex, True)
        End Try
    End Sub

    ''' <summary>True when the file exists and another program holds it open so it cannot be opened exclusively.</summary>
    Public Function IsFileLocked(filename As String) As Boolean
        If Not File.Exists(filename) Then Return False
        Try
            Using File.Open(filename, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
            End Using
            Return False
        Catch ex As IOException
            Return True
        Catch ex As UnauthorizedAccessException
            Return True
        End Try
    End Function

    ''' <summary>The space of a drive, as read by GetDriveSpace.</summary>
    Public Class DriveSpaceResult
        Public Property FreeSpace As Long
        Public Property TotalSpace As Long

        Public Function GetUsedSpace() As Long
            Return TotalSpace - FreeSpace
        End Function
    End Class

    ''' <summary>The space on the drive holding path, or Nothing when it cannot be read.</summary>
    Public Function GetDriveSpace(path As String) As DriveSpaceResult
        Try
            Dim drive = New DriveInfo(IO.Path.GetPathRoot(IO.Path.GetFullPath(path)))
            Return New DriveSpaceResult With {.FreeSpace = drive.AvailableFreeSpace, .TotalSpace = drive.TotalSize}
        Catch ex As Exception
            ___BRDebug.ReportError($"reading the free space of the drive of '{path}'", ex, True)
            Return Nothing
        End Try
    End Function

End Module
End Namespace
