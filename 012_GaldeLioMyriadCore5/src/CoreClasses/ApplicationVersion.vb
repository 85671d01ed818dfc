Namespace CoreClasses

    ''' <summary>
    ''' The version strings a Myriad host reports about itself (GetApplicationVersion).
    ''' </summary>
    Public Class ApplicationVersion
        Public Property AssemblyVersion As String
        Public Property FileVersion As String
        Public Property InformationVersion As String
    End Class

End Namespace
