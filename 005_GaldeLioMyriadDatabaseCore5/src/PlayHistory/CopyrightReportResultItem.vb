Imports GaldeLio.MyriadMediaEngineCore5.PlayHistory

Namespace PlayHistory

    Public Class CopyrightReportResultItem

#Region " Public Properties "

        ''' <summary>
        ''' Starts as an empty list, so values can be added without creating one first.
        ''' </summary>
        Public Property [Values] As New List(Of String)
        Public Property PlayLog As PlayLogItemViewModel

#End Region

    End Class

End Namespace
