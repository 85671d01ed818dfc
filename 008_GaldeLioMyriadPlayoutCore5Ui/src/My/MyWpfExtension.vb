Namespace My
    ''' <summary>
    ''' My.Application for this library: the WPF application that hosts it.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Module MyWpfExtension
        Friend ReadOnly Property Application As Global.System.Windows.Application
            Get
                Return Global.System.Windows.Application.Current
            End Get
        End Property
    End Module
End Namespace
