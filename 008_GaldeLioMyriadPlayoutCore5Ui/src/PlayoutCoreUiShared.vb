''' <summary>
''' When the mode is Off, this only sets ___BRDebug's mode; any other mode initialises ___BRDebug
''' with the file part and logs one start message.
''' </summary>
Public Class PlayoutCoreUiShared

    Public Shared Sub SetDebugMode(customFilePart As String, debugMode As DebugMode)
        If debugMode = DebugMode.Off Then
            ___BRDebug.DebugMode = DebugMode.Off
            Exit Sub
        End If

        ___BRDebug.InitDebug(customFilePart, Nothing, debugMode)
        ___BRDebug.Append("Myriad Playout Core UI Shared Debug Initialised", DebugMode.Normal, DebugIndent.None)
    End Sub

End Class
