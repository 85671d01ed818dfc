Imports System.Runtime.CompilerServices

Namespace Extensions

    ''' <summary>Typed look-ups of the application's resources.</summary>
    Public Module ApplicationExtensions

        ''' <summary>
        ''' The resource under the key as a T; like Application.FindResource it throws when there is
        ''' none, and the cast throws when it is another kind.
        ''' </summary>
        <Extension>
        Public Function FindResource(Of T)(application As Application, resourceKey As Object) As T
            Return DirectCast(application.FindResource(resourceKey), T)
        End Function

    End Module

End Namespace
