''' <summary>
''' The playout library's general helpers, for the files that reach them through the ___BRGeneral
''' alias.
''' </summary>
Public Module General

    ''' <summary>The title the playout's message boxes carry: the running program's title.</summary>
    Public Function GetApplicationTitle() As String
        Return Common5.___BRGeneral.GetApplicationTitle()
    End Function

End Module
