Imports System.IO

Namespace Common5
Partial Public Module ___BRGeneral
    ''' <summary>A new unique file name with the extension in the given folder (used by the audio recorder).</summary>
    Public Function GetTempFilename(folder As String, extension As String) As String
        Return Path.Combine(folder, Path.GetFileName(GetTempFilename(extension)))
    End Function
End Module
End Namespace
