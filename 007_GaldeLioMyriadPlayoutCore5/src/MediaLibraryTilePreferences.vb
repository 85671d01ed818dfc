' Holds the per-tile preferences for the media library view: search display flags, advanced mode,
' bypassing date/hour restrictions, and the width of the filters column. Each setter raises
' NotifyPropertyChanged from the base class only when the value really changes, so bound views are
' not refreshed for no reason. GetPreferenceMetrics reports the boolean settings as numbers for
' metrics. The filters width is exposed twice: as a GridLength for layout binding, which is not
' serialized, and as a Double that is the serialized form.
Imports System.Runtime.Serialization
Imports System.Windows
Public Class MediaLibraryTilePreferences
    Inherits TilePreferencesBase

    ''' <summary>
    ''' CDbl on a VB Boolean gives -1 for True and 0 for False, so an enabled flag is reported as
    ''' -1. Add throws if the passed dictionary already holds one of these keys, so each call needs
    ''' a dictionary without them.
    ''' </summary>
    Public Overrides Sub GetPreferenceMetrics(props As Dictionary(Of String, String), metrics As Dictionary(Of String, Double))
        metrics.Add(NameOf(AdvancedMode), CDbl(AdvancedMode))
        metrics.Add(NameOf(BypassDateHourRestrictions), CDbl(BypassDateHourRestrictions))
        metrics.Add("autoShowSmartInfo", CDbl(AutoShowSmartInfo))
        metrics.Add("searchResultsShowGroupBy", CDbl(SearchResultsShowGroupBy))
        metrics.Add(NameOf(SearchResultsShowExternalReference), CDbl(SearchResultsShowExternalReference))
    End Sub

    Public Property AutoShowSmartInfo() As Boolean
        Get
            Return _AutoShowSmartInfo
        End Get
        Set(value As Boolean)
            ' Comparing before assigning suppresses the notification when the same value is set
            ' again.
            If Not _AutoShowSmartInfo.Equals(value) Then
                _AutoShowSmartInfo = value
                NotifyPropertyChanged("AutoShowSmartInfo")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Defaults to True, while the other flags start False.
    ''' </summary>
    Private _AutoShowSmartInfo As Boolean = True

    Public Property SearchResultsLayout() As String
        Get
            Return _SearchResultsLayout
        End Get
        Set(value As String)
            ' Equals cannot be called on Nothing, so while the field is Nothing any assignment
            ' raises a notification, even assigning Nothing again.
            If _SearchResultsLayout Is Nothing OrElse Not _SearchResultsLayout.Equals(value) Then
                _SearchResultsLayout = value
                NotifyPropertyChanged("SearchResultsLayout")
            End If
        End Set
    End Property
    Private _SearchResultsLayout As String

    Public Property SearchResultsShowGroupBy As Boolean
        Get
            Return _SearchResultsShowGroupBy
        End Get
        Set(value As Boolean)
            If Not _SearchResultsShowGroupBy.Equals(value) Then
                _SearchResultsShowGroupBy = value
                NotifyPropertyChanged("SearchResultsShowGroupBy")
            End If
        End Set
    End Property
    Private _SearchResultsShowGroupBy As Boolean

    Public Property SearchResultsShowExternalReference As Boolean
        Get
            Return _SearchResultsShowExternalReference
        End Get
        Set(value As Boolean)
            If Not _SearchResultsShowExternalReference.Equals(value) Then
                _SearchResultsShowExternalReference = value
                NotifyPropertyChanged("SearchResultsShowExternalReference")
            End If
        End Set
    End Property
    Private _SearchResultsShowExternalReference As Boolean

    Public Property AdvancedMode As Boolean
        Get
            Return _AdvancedMode
        End Get
        Set(value As Boolean)
            If Not _AdvancedMode.Equals(value) Then
                _AdvancedMode = value
                NotifyPropertyChanged("AdvancedMode")
            End If
        End Set
    End Property
    Private _AdvancedMode As Boolean


    Public Property BypassDateHourRestrictions As Boolean
        Get
            Return _BypassDateHourRestrictions
        End Get
        Set(value As Boolean)
            If Not _BypassDateHourRestrictions.Equals(value) Then
                _BypassDateHourRestrictions = value
                NotifyPropertyChanged("BypassDateHourRestrictions")
            End If
        End Set
    End Property
    Private _BypassDateHourRestrictions As Boolean

    ''' <summary>
    ''' Left out of serialization; FiltersWidth carries the value instead.
    ''' </summary>
    <IgnoreDataMember>
    Public Property FiltersColumnGridWidth As GridLength
        Get
            Return _FiltersColumnGridWidth
        End Get
        Set(value As GridLength)
            If Not _FiltersColumnGridWidth.Equals(value) Then
                _FiltersColumnGridWidth = value
                NotifyPropertyChanged("FiltersColumnGridWidth")
                ' FiltersWidth is read from this same field, so its listeners must be told as
                ' well.
                NotifyPropertyChanged("FiltersWidth")
            End If
        End Set
    End Property
    ''' <summary>
    ''' GridLength(Double) is a pixel width, so the column starts at 180 pixels.
    ''' </summary>
    Private _FiltersColumnGridWidth As GridLength = New GridLength(180)

    <DataMember>
    Public Property FiltersWidth As Double
        Get
            ' Only the number is kept, so a star or auto width comes back as a pixel width after a
            ' round trip, e.g. GridLength(2, Star) is stored as 2 and restored as 2 pixels.
            Return _FiltersColumnGridWidth.Value
        End Get
        Set(value As Double)
            ' Goes through the GridLength setter so both change notifications fire.
            FiltersColumnGridWidth = New GridLength(value)
        End Set
    End Property

End Class
