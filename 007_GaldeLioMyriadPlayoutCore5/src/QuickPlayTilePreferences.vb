' Stores a tile's integer assignment list, created empty on first read, and notifies listeners
' when a different list is set; it adds no preference metrics.
Imports Newtonsoft.Json
Public Class QuickPlayTilePreferences
    Inherits TilePreferencesBase


#Region "Properties"

    Private _Assignments As List(Of Integer)
    Public Property Assignments As List(Of Integer)
        Get
            If _Assignments Is Nothing Then _Assignments = New List(Of Integer)
            Return _Assignments
        End Get
        Set(value As List(Of Integer))
            ' List Equals compares references, so a new list with identical contents still
            ' notifies.
            If _Assignments Is Nothing OrElse Not _Assignments.Equals(value) Then
                _Assignments = value
                NotifyPropertyChanged("Assignments")
            End If
        End Set
    End Property

#End Region


#Region "Public Overridable Methods"
    Public Overrides Sub GetPreferenceMetrics(props As Dictionary(Of String, String), metrics As Dictionary(Of String, Double))
    End Sub

#End Region

End Class
