' Holds one media item under edit together with a per-station detail list, and tracks whether
' anything needs saving. ReadAllStationsAndAttributesAsync loads playout stations, builds a
' MediaItemPerStationDetails for each with its settings and attributes, replaces the collection
' and clears the selection. Assigning MediaItem afterwards pushes the item into every existing
' detail, derives the bound item id and caption, and picks a selected station. Edits reported by
' the item's PropertyChanged or by a detail's callback set IsEdited unless IsLoading is true, and
' a true IsEdited clears IsNewItem.
Imports System.ComponentModel
Imports System.Threading.Tasks
Imports System.Collections.ObjectModel
Imports GaldeLio.Common5
Imports System.Data.SqlClient
Imports GaldeLio.Common5.XMLFunctions
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.CommandsModels
Imports GaldeLio.MyriadDatabaseCore5.General
Imports GaldeLio.MyriadDatabaseCore5.Artists
Imports GaldeLio.MyriadDatabaseCore5.Media
Imports GaldeLio.MyriadDatabaseCore5.Comments
Imports GaldeLio.MyriadDatabaseCore5.Advertisers
Imports GaldeLio.MyriadMediaEngineCore5.AttributeTypeInfo

Namespace SmoothEdit
Public Class SmoothEditViewModel
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Every setter below calls this only after its value actually changed, so bindings are not
    ''' refreshed for repeated assignments.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Private _MyriadDatabase As MyriadDatabase
    Public Property MyriadDatabase As MyriadDatabase
        Get
            Return _MyriadDatabase
        End Get
        Set(value As MyriadDatabase)
            ' While the field is still Nothing the assignment and notification always happen, even
            ' when Nothing is assigned again.
            If _MyriadDatabase Is Nothing OrElse Not _MyriadDatabase.Equals(value) Then
                _MyriadDatabase = value
                NotifyPropertyChanged("MyriadDatabase")
            End If
        End Set
    End Property

    Private _StationId As Integer
    Public Property StationId As Integer
        Get
            Return _StationId
        End Get
        Set(value As Integer)
            If Not _StationId.Equals(value) Then
                _StationId = value
                NotifyPropertyChanged("StationId")
            End If
        End Set
    End Property
    Private _AttributesStationId As Integer
    Public Property AttributesStationId As Integer
        Get
            Return _AttributesStationId
        End Get
        Set(value As Integer)
            If Not _AttributesStationId.Equals(value) Then
                _AttributesStationId = value
                NotifyPropertyChanged("AttributesStationId")
            End If
        End Set
    End Property

    Private _IsLoading As Boolean
    Public Property IsLoading As Boolean
        Get
            Return _IsLoading
        End Get
        Set(value As Boolean)
            If Not _IsLoading.Equals(value) Then
                _IsLoading = value
                NotifyPropertyChanged("IsLoading")
            End If
        End Set
    End Property
    Private Function IsNotLoading() As Boolean
        Return Not _IsLoading
    End Function

    Private _IsEdited As Boolean
    Public Property IsEdited As Boolean
        Get
            Return _IsEdited
        End Get
        Set(value As Boolean)
            If Not _IsEdited.Equals(value) Then
                _IsEdited = value
                ' IsEditedChanged is raised before PropertyChanged and before IsNewItem is
                ' cleared, so its handlers still see the old IsNewItem value.
                RaiseEvent IsEditedChanged(Me, _IsEdited)
                NotifyPropertyChanged("IsEdited")
                ' Only the change to True clears IsNewItem; setting IsEdited back to False leaves
                ' IsNewItem unchanged.
                If value Then
                    ' if edited, then cannot be new
                    IsNewItem = False
                End If
            End If
        End Set
    End Property
    Public Event IsEditedChanged(sender As SmoothEditViewModel, isEdited As Boolean)

    Private _IsNewItem As Boolean
    Public Property IsNewItem As Boolean
        Get
            Return _IsNewItem
        End Get
        Set(value As Boolean)
            If Not _IsNewItem.Equals(value) Then
                _IsNewItem = value
                NotifyPropertyChanged("IsNewItem")
            End If
        End Set
    End Property

    ''' <summary>
    ''' WithEvents lets _MediaItem_PropertyChanged follow whichever item is currently assigned here.
    ''' </summary>
    Private WithEvents _MediaItem As MediaItem
    Public Property MediaItem As MediaItem
        Get
            Return _MediaItem
        End Get
        Set(value As MediaItem)
            If _MediaItem Is Nothing OrElse Not _MediaItem.Equals(value) Then
                _MediaItem = value
                NotifyPropertyChanged("MediaItem")
                ' TimeStretchAllowed has no field of its own and is read from the item, so it must
                ' be re-announced whenever the item is replaced.
                NotifyPropertyChanged("TimeStretchAllowed")
                ' Going through the property also refreshes BoundItemCaption, but only when the id
                ' differs from the current one; a Nothing item gives 0.
                BoundItemMediaId = If(_MediaItem Is Nothing, 0, _MediaItem.BoundItemMediaId)

                ___BRDebug.Append("About to update MediaItemPerStationDetails Media Item Objects " & _MediaItem?.ToString() & "", DebugMode.Normal, DebugIndent.None)
                If _MediaItemPerStationDetails IsNot Nothing Then
                    ___BRDebug.Append("Updating MediaItemPerStationDetails Media Item Objects", DebugMode.Normal, DebugIndent.None)
                    ' Only details that already exist receive the item; details created by a later
                    ' station load do not until a different item is assigned.
                    For Each det In _MediaItemPerStationDetails
                        det.MediaItem = _MediaItem
                    Next
                End If
                ___BRDebug.Append("Checking Selected Station " & SelectedStation?.ToString() & "", DebugMode.Normal, DebugIndent.None)
                If SelectedStation Is Nothing Then
                    ___BRDebug.Append("Finding Station to select", DebugMode.Normal, DebugIndent.None)
                    ' Prefers the detail whose station matches AttributesStationId, else the first
                    ' one. Example: details for stations 1 and 3 with AttributesStationId 3
                    ' selects station 3; with 7 it selects station 1. With no collection the
                    ' selection stays Nothing.
                    SelectedStation = If(MediaItemPerStationDetails?.FirstOrDefault(Function(s) s.StationInfoViewModel.Model.StationId = AttributesStationId),
                        MediaItemPerStationDetails?.FirstOrDefault())
                End If
            End If
        End Set
    End Property
    Private Sub _MediaItem_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _MediaItem.PropertyChanged
        ' record this as a change that will be saved later
        Select Case e.PropertyName
            Case "ItemTitle", "Artists", "Intro", "Hook", "Loops", "Extro", "ItemType", "ContentType"
                If Not IsLoading Then
                    IsEdited = True
                End If
            ' ImageLocations changes never mark the item edited; any other property name, listed
            ' or not, does unless loading.
            Case "ImageLocations"
            Case Else
                If Not IsLoading Then
                    IsEdited = True
                End If
        End Select
    End Sub

    Private _BoundItemMediaId As Integer
    Public Property BoundItemMediaId As Integer
        Get
            Return _BoundItemMediaId
        End Get
        Set(value As Integer)
            If Not _BoundItemMediaId.Equals(value) Then
                _BoundItemMediaId = value
                ' Keeps the item's own bound id in step with this view model's copy.
                If _MediaItem IsNot Nothing Then _MediaItem.BoundItemMediaId = value
                ' The null-conditional chain yields a Nothing caption when the database, its
                ' Media, or the read item is missing.
                BoundItemCaption = _MyriadDatabase?.Media?.ReadItem(value)?.Summary
                NotifyPropertyChanged("BoundItemMediaId")
            End If
        End Set
    End Property
    Private _BoundItemCaption As String
    Public Property BoundItemCaption As String
        Get
            Return _BoundItemCaption
        End Get
        Set(value As String)
            If _BoundItemCaption Is Nothing OrElse Not _BoundItemCaption.Equals(value) Then
                _BoundItemCaption = value
                NotifyPropertyChanged("BoundItemCaption")
            End If
        End Set
    End Property

    Public Property TimeStretchAllowed As Boolean
        Get
            ' Any option other than OptionAllowed reads as False, as does a missing item.
            Return _MediaItem IsNot Nothing AndAlso _MediaItem.TimeStretchOption = TimeStretchOptions.OptionAllowed
        End Get
        Set(value As Boolean)
            If _MediaItem IsNot Nothing Then
                ' False writes OptionNotset, not a distinct disallowed option; without an item the
                ' write is ignored.
                _MediaItem.TimeStretchOption = If(value, TimeStretchOptions.OptionAllowed, TimeStretchOptions.OptionNotset)
            End If
        End Set
    End Property

    Public Sub New()

    End Sub
    ''' <summary>
    ''' The database is assigned first so the MediaItem setter can already use it to look up the
    ''' bound item caption.
    ''' </summary>
    Public Sub New(database As MyriadDatabase, item As MediaItem)
        MyriadDatabase = database
        MediaItem = item
    End Sub

    Private _MediaItemPerStationDetails As ObservableCollection(Of MediaItemPerStationDetails)
    Public Property MediaItemPerStationDetails As ObservableCollection(Of MediaItemPerStationDetails)
        Get
            Return _MediaItemPerStationDetails
        End Get
        Set(value As ObservableCollection(Of MediaItemPerStationDetails))
            If _MediaItemPerStationDetails Is Nothing OrElse Not _MediaItemPerStationDetails.Equals(value) Then
                _MediaItemPerStationDetails = value
                NotifyPropertyChanged("MediaItemPerStationDetails")
            End If
        End Set
    End Property

    Dim _SelectedStationId As Integer = 0
    Private _SelectedStation As MediaItemPerStationDetails
    Public Property SelectedStation As MediaItemPerStationDetails
        Get
            Return _SelectedStation
        End Get
        Set(value As MediaItemPerStationDetails)
            ___BRDebug.Append("Settings Selected Station " & value?.ToString() & "", DebugMode.Normal, DebugIndent.None)
            ' Setting the same detail again raises no notification, though the debug line is still
            ' written.
            If _SelectedStation Is Nothing OrElse Not _SelectedStation.Equals(value) Then
                _SelectedStation = value
                NotifyPropertyChanged("SelectedStation")
            End If

        End Set
    End Property

    ''' <summary>
    ''' Handed to each detail as IsEditedChangedFunction; only a true value is forwarded, so a
    ''' detail reporting false never clears IsEdited here.
    ''' </summary>
    Private Sub IsEditedCallback(sender As MediaItemPerStationDetails, edited As Boolean)
        ' If station settings are edited, indicate unsaved changes.
        If edited Then
            IsEdited = True
        End If
    End Sub
    Private _AllStationsAttributes As List(Of StationAttribute)
    Public Sub ReadAllStationsAttributes()
        ' Overwrites the same list filled by ReadAllStationsAndAttributesAsync, but with the
        ' attribute type limited to Category.
        _AllStationsAttributes = _MyriadDatabase.ReadStationAttributes(-1, CType(-1, MediaItemTypes), AttributesTypeEnum.Category)
    End Sub
    Public Async Function ReadAllStationsAndAttributesAsync(silentMode As Boolean) As Task
        ' Unlike ReadAllStationsAttributes, the attribute type is also passed as -1 rather than
        ' Category.
        _AllStationsAttributes = _MyriadDatabase.ReadStationAttributes(-1, CType(-1, MediaItemTypes), CType(-1, AttributesTypeEnum))
        Dim stationInfos As List(Of StationInfo) = _MyriadDatabase.ReadStationInfos(Nothing, Nothing, silentMode)
        ' When no station list comes back, the existing details and selection are left untouched.
        If stationInfos IsNot Nothing Then
            ' Exclude group stations from the list - but group station attributes will be available to the sub stations.
            stationInfos = stationInfos.Where(Function(s) s.StationType = StationInfo.StationTypeEnum.Playout).ToList()
            ' Exclude DEFAULTS
            stationInfos = stationInfos.Where(Function(s) s.StationId = 0 OrElse
                Not s.ParentStationId.HasValue).ToList()
            ' Convert to view model
            ' now add the stationinfo view model class.
            Dim StationInfoViewModels As New List(Of StationInfoViewModel)
            StationInfoViewModels.AddRange(From i In stationInfos Select New StationInfoViewModel() With {
            .Model = i,
            .StationLogoFilename = _MyriadDatabase.GetStationLogoFilename(i.StationId)})
            For Each station In StationInfoViewModels
                ' Each enabler code is awaited in turn, so stations are queried one after another
                ' in list order.
                station.EnablerCodeInfo = Await _MyriadDatabase.ReadStationEnablerCodeAsync(station.Model.StationId, False, False)
            Next

            _StationsWithAttributes = StationInfoViewModels
            Dim stationDetails As New List(Of MediaItemPerStationDetails)
            For Each station In _StationsWithAttributes
                ' the above is changing some data the available stations is available but not the database
                Dim msd As MediaItemPerStationDetails = New MediaItemPerStationDetails() With {
            .IsLoading = True,
            .StationInfoViewModel = station,
            .IsEditedChangedFunction = AddressOf IsEditedCallback
            }
                msd.StationSettings = _MyriadDatabase.GetStationSettings(station.Model.StationId, False)
                ' Matches attributes to the station by exact StationId and orders them by type,
                ' then number.
                msd.AllStationAttributes = (From a In _AllStationsAttributes Where a.StationId = station.Model.StationId Order By a.AttributeType, a.AttributeNumber).ToList()
                msd.IsLoading = False
                stationDetails.Add(msd)
            Next
            ' Clears the old collection in place before swapping, so anything still holding the
            ' previous collection sees it emptied.
            _MediaItemPerStationDetails?.Clear()
            MediaItemPerStationDetails = New ObservableCollection(Of MediaItemPerStationDetails)(stationDetails)

            ' The MediaItem setter only picks a station while none is selected, so clearing here
            ' lets the next assignment of a different item select again.
            SelectedStation = Nothing

        End If
    End Function
    ''' <summary>
    ''' Filtered station view models from the last load, kept alongside the detail objects built
    ''' from them.
    ''' </summary>
    Private _StationsWithAttributes As List(Of StationInfoViewModel)
End Class
End Namespace
