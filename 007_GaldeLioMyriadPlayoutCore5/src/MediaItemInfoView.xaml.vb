Imports GaldeLio.MyriadDatabaseCore5

''' <summary>A media item's details above its scheduling history and warnings (WarningsView).</summary>
Public Class MediaItemInfoView

    ''' <summary>Shows the item (its MediaItemInfoViewModel is the view's data) and has its history and warnings read.</summary>
    Public Async Function DisplayItemAsync(database As MyriadDatabase, stationId As Integer, item As MediaItemViewModel, ignoreLogReference As Integer) As Task(Of Boolean)
        Dim information As New MediaItemInfoViewModel(item, ignoreLogReference)
        DataContext = information
        Return Await WarningsView.ReadAsync(database, stationId, information)
    End Function

End Class
