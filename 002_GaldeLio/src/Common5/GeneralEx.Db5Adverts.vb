Namespace Common5
Partial Public Module GeneralEx
    ''' <summary>A new unique file name with the extension in the temporary folder (the log mixdown writes there first).</summary>
    Public Function GetTempFilename(extension As String) As String
        Return ___BRGeneral.GetTempFilename(extension)
    End Function
End Module
End Namespace
