Imports System.Runtime.InteropServices
Imports System.Text

Namespace Common5
Partial Public Module ___BRGeneral

    ''' <summary>
    ''' The path with its mapped network drive replaced by the share the drive maps
    ''' (\\server\share\...), so that other computers can find the file. A path that is not on a
    ''' mapped drive comes back as given, as does one whose share cannot be found (reported unless
    ''' silentMode).
    ''' </summary>
    Public Function ConvertFilePathToUncPathEx(path As String, silentMode As Boolean) As String
        If String.IsNullOrWhiteSpace(path) OrElse path.Length < 2 OrElse path(1) <> ":"c Then Return path
        Dim driveName As String = path.Substring(0, 2)
        Try
            If New IO.DriveInfo(driveName).DriveType <> IO.DriveType.Network Then Return path
            Dim share As New StringBuilder(1024)
            Dim length As Integer = share.Capacity
            Dim result As Integer = WNetGetConnection(driveName, share, length)
            If result <> 0 Then
                ___BRDebug.ReportError($"finding the network share of the drive {driveName} (error {result})", Nothing, silentMode)
                Return path
            End If
            Return share.ToString.TrimEnd("\"c) & path.Substring(2)
        Catch ex As Exception
            ___BRDebug.ReportError($"finding the network share of '{path}'", ex, silentMode)
            Return path
        End Try
    End Function

    ''' <summary>A WPF colour as a Windows Forms (GDI+) colour, alpha included.</summary>
    Public Function GetWinformsColor(color As System.Windows.Media.Color) As System.Drawing.Color
        Return System.Drawing.Color.FromArgb(color.A, color.R, color.G, color.B)
    End Function

    <DllImport("mpr.dll", CharSet:=CharSet.Unicode)>
    Private Function WNetGetConnection(localName As String, remoteName As StringBuilder, ByRef length As Integer) As Integer
    End Function

End Module
End Namespace
