Namespace Common5
    Partial Public Class DatabaseDescription

        ''' <summary>
        ''' The name a server that lists several databases opens this one by: its database name
        ''' </summary>
        Public ReadOnly Property ShortName As String
            Get
                Return DBName
            End Get
        End Property

    End Class
End Namespace
