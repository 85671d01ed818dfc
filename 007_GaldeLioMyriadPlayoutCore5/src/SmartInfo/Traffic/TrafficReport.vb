' Holds a set of traffic incidents for binding and serialization, both as one sorted list and,
' after GroupIncidents is called, as lists per type. The grouping is a snapshot: setting Incidents
' does not rebuild GroupedIncidents, so GroupIncidents has to be called again after the list
' changes.
Imports System.ComponentModel
Imports System.Runtime.Serialization

Namespace SmartInfo.Traffic
<DataContract()> _
Public Class TrafficReport
    Implements INotifyPropertyChanged

    '''<summary>Implement property change notification mechanism.</summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>Provide a method to raise the event.</summary>
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

#Region "Properties"

    Private _Incidents As List(Of TrafficIncident)
    <DataMember()> _
    Public Property Incidents() As List(Of TrafficIncident)
        Get
            ' Reading never returns Nothing: an absent list, including one just set to Nothing, is
            ' replaced by an empty one.
            If _Incidents Is Nothing Then
                _Incidents = New List(Of TrafficIncident)
            End If
            Return _Incidents
        End Get
        Set(value As List(Of TrafficIncident))
            If _Incidents Is Nothing OrElse Not _Incidents.Equals(value) Then
                If value IsNot Nothing Then
                    ' The stored list is a new sorted copy, ordered by Type value and then highest
                    ' priority first, so later changes to the caller's list are not seen.
                    value = (From i In value Order By i.Type, i.Priority Descending).ToList
                End If
                _Incidents = value
                NotifyPropertyChanged("Incidents")
            End If
        End Set
    End Property

    Public Sub GroupIncidents(availableIncidentTypes As List(Of TrafficIncident.TypeEnum))
        ' This happens only before any read of Incidents, or after Incidents was set to Nothing.
        If _Incidents Is Nothing Then
            GroupedIncidents = Nothing
            Return
        End If

        Dim newGroupedIncidents As New Dictionary(Of TrafficIncident.TypeEnum, List(Of TrafficIncident))

        ' Only the requested types become keys, each with its own list even when empty. Incidents
        ' of other types are dropped, and a repeated type makes Add throw.
        For Each incidentType In availableIncidentTypes
            newGroupedIncidents.Add(incidentType, (From i In _Incidents Where i.Type = incidentType Order By i.Priority Descending).ToList)
        Next

        ' Assigning the whole dictionary at once raises a single change notification instead of
        ' one per type.
        GroupedIncidents = newGroupedIncidents
    End Sub

    Private _GroupedIncidents As Dictionary(Of TrafficIncident.TypeEnum, List(Of TrafficIncident))
    <DataMember()> _
    Public Property GroupedIncidents() As Dictionary(Of TrafficIncident.TypeEnum, List(Of TrafficIncident))
        Get
            Return _GroupedIncidents
        End Get
        Set(value As Dictionary(Of TrafficIncident.TypeEnum, List(Of TrafficIncident)))
            If _GroupedIncidents Is Nothing OrElse Not _GroupedIncidents.Equals(value) Then
                _GroupedIncidents = value
                NotifyPropertyChanged("GroupedIncidents")
            End If
        End Set
    End Property

    Private _LastUpdatedUtc As Date
    <DataMember()> _
    Public Property LastUpdatedUtc() As Date
        Get
            Return _LastUpdatedUtc
        End Get
        Set(value As Date)
            If Not _LastUpdatedUtc.Equals(value) Then
                _LastUpdatedUtc = value
                NotifyPropertyChanged("LastUpdatedUtc")
            End If
        End Set
    End Property

#End Region

End Class
End Namespace
