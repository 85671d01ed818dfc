Namespace Live

    ''' <summary>
    ''' A live read script file: Header is shown to the presenter, Reference is the file's name in the
    ''' scripts folder.
    ''' </summary>
    Public Class LiveReadScriptInfo
        Public Property Header As String
        Public Property Reference As String

        Public Overrides Function ToString() As String
            Return Header
        End Function
    End Class

End Namespace
