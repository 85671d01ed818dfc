''' <summary>
''' The user signed in to this program.
''' </summary>
Partial Public Class MyriadUser

    ''' <summary>The user signed in to this program (the host sets it at sign-in), or Nothing.</summary>
    Public Shared Property CurrentUser As MyriadUser

End Class
