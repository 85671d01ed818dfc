''' <summary>
''' WPF application class whose Info property builds assembly metadata from the executing assembly
''' each time it is read.
''' </summary>
Friend Class Application
    Inherits System.Windows.Application

    Friend ReadOnly Property Info As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        <DebuggerHidden>
        Get
            Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property

End Class
