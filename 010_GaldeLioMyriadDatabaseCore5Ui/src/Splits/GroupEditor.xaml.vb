' Holds the data for editing split groups: a fixed layout of 20 ranges of 20 groups each, covering
' group ids 1 to 400. The list-based constructor reuses any supplied range information matched by
' RangeNumber and creates a default titled one for the rest. Every group set in a range points at
' that range's single SplitGroupRange object. The per-range Groups collections and the flat
' AllGroupSets hold the same set objects. Property setters raise PropertyChanged only when a
' different instance is assigned. The parameterless constructor leaves all collections as Nothing.
Imports System.Collections.ObjectModel
Imports GaldeLio.MyriadDatabaseCore5.Ui.UtilitiesDatabase
Imports GaldeLio.MyriadCore5.Splits
Imports GaldeLio.MyriadDatabaseCore5.NotifyPropClass

Namespace Splits
Public Class EditSplitGroupsViewModel
    Implements Global.System.ComponentModel.INotifyPropertyChanged
    Public Shadows Event PropertyChanged As Global.System.ComponentModel.PropertyChangedEventHandler Implements Global.System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New Global.System.ComponentModel.PropertyChangedEventArgs(propName))
    End Sub

    Private _SplitStations As List(Of StationInfoViewModel)
    ''' <summary>
    ''' All stations that can be split may be selected from this list.
    ''' </summary>
    Public Property SplitStations As List(Of StationInfoViewModel)
        Get
            Return _SplitStations
        End Get
        Set(value As List(Of StationInfoViewModel))
            ' List and ObservableCollection do not override Equals, so this compares references. A
            ' new list with identical contents still raises a notification. While the field is
            ' Nothing, any assignment, even Nothing, raises one.
            If _SplitStations Is Nothing OrElse Not _SplitStations.Equals(value) Then
                _SplitStations = value
                NotifyPropertyChanged("SplitStations")
            End If
        End Set
    End Property

    Private _AllGroupRanges As ObservableCollection(Of SplitGroupRangeViewModel)
    ''' <summary>
    ''' Ranges of groups. Group 1 to 20, group 21 to 40, etc..
    ''' </summary>
    Public Property AllGroupRanges As ObservableCollection(Of SplitGroupRangeViewModel)
        Get
            Return _AllGroupRanges
        End Get
        Set(value As ObservableCollection(Of SplitGroupRangeViewModel))
            If _AllGroupRanges Is Nothing OrElse Not _AllGroupRanges.Equals(value) Then
                _AllGroupRanges = value
                NotifyPropertyChanged("AllGroupRanges")
            End If
        End Set
    End Property

    Private _AllGroupSets As ObservableCollection(Of SplitGroupSet)
    ''' <summary>
    ''' Group sets for Group 1 to 400.
    ''' </summary>
    Public Property AllGroupSets As ObservableCollection(Of SplitGroupSet)
        Get
            Return _AllGroupSets
        End Get
        Set(value As ObservableCollection(Of SplitGroupSet))
            If _AllGroupSets Is Nothing OrElse Not _AllGroupSets.Equals(value) Then
                _AllGroupSets = value
                NotifyPropertyChanged("AllGroupSets")
            End If
        End Set
    End Property

    Public Function GetRangeForGroupId(groupId As Integer) As SplitGroupRangeViewModel
        ' Returns the first range whose start and end ids satisfy IsInRange for the id, or Nothing
        ' when none does.
        Return _AllGroupRanges.FirstOrDefault(Function(r) IsInRange(groupId, r.StartGroupId, r.EndGroupId))
    End Function

    ''' <summary>
    ''' Constructor
    ''' </summary>
    Public Sub New()
        'Nothing just yet.
    End Sub

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="ranges">Group ranges to add</param>
    Public Sub New(ranges As List(Of SplitGroupRange))
        'Create group ranges for all groups 1 to 400.
        Dim groupRangeModels As List(Of SplitGroupRangeViewModel) = New List(Of SplitGroupRangeViewModel)
        Dim allSets As List(Of SplitGroupSet) = New List(Of SplitGroupSet)
        For i As Integer = 1 To 20
            Dim groupRange As SplitGroupRangeViewModel = New SplitGroupRangeViewModel
            With groupRange
                ' Each range spans 20 consecutive ids, e.g. i = 3 gives StartGroupId 41 and
                ' EndGroupId 60.
                .StartGroupId = ((i - 1) * 20) + 1
                .EndGroupId = i * 20
                ' Supplied entries are matched by RangeNumber. With duplicates the first wins, and
                ' entries numbered outside 1 to 20 are never used.
                .RangeInformation = (From r In ranges Where r.RangeNumber = i).FirstOrDefault
                ' A missing range gets a generated title, e.g. i = 3 produces "Groups 41 to 60".
                If .RangeInformation Is Nothing Then .RangeInformation = New SplitGroupRange With {
                        .RangeNumber = i,
                        .RangeTitle = "Groups " & groupRange.StartGroupId.ToString & " to " & groupRange.EndGroupId.ToString
                    }

                'Create all groups in a set.
                Dim groupSets As List(Of SplitGroupSet) = New List(Of SplitGroupSet)
                For n As Integer = 1 To 20
                    Dim newGroupSet As SplitGroupSet = New SplitGroupSet With {
                            .GroupId = ((i - 1) * 20) + n,
                            .SharedGroupRange = groupRange.RangeInformation
                        }
                    groupSets.Add(newGroupSet)
                Next

                ' The same set objects go into both the flat list and the range's Groups, so edits
                ' to a set show in both. Adding or removing sets in one collection does not change
                ' the other.
                allSets.AddRange(groupSets)
                .Groups = New ObservableCollection(Of SplitGroupSet)(groupSets)
            End With
            groupRangeModels.Add(groupRange)
        Next
        ' Assigned through the properties rather than the fields, so bound views receive
        ' PropertyChanged for both collections.
        AllGroupRanges = New ObservableCollection(Of SplitGroupRangeViewModel)(groupRangeModels)
        AllGroupSets = New ObservableCollection(Of SplitGroupSet)(allSets)
    End Sub
End Class
End Namespace
