''' <summary>
''' What the playout's pad keeps on its list entries: their selection, and their station details.
''' </summary>
Partial Public Class MediaItemViewModel

    Private _IsSelected As Boolean
    ''' <summary>The entry is selected in the list that shows it.</summary>
    Public Property IsSelected As Boolean
        Get
            Return _IsSelected
        End Get
        Set(value As Boolean)
            If _IsSelected <> value Then
                _IsSelected = value
                NotifyPropertyChanged(NameOf(IsSelected))
            End If
        End Set
    End Property

    ''' <summary>Fills this view with the station's attributes for its media item.</summary>
    Public Function SetMediaItemViewModelFromDatabase(databaseBase As MyriadDatabaseBase, stationId As Integer, attributeStationId As Integer) As Boolean
        Return DbCoreShared.SetMediaItemViewModelFromDatabase(Me, databaseBase, stationId, attributeStationId)
    End Function

End Class
