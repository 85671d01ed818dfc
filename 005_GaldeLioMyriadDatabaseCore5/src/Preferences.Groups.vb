Imports System.ComponentModel
''' <summary>
''' Settings that apply to the whole program.
''' </summary>
Public Class GeneralPreferences
    Inherits PreferencesBase

    Public Overrides Sub GetPreferenceMetrics(props As Dictionary(Of String, String), metrics As Dictionary(Of String, Double))
        ' Nothing of this group is measured.
    End Sub

End Class

''' <summary>
''' Media item browsing: the items last browsed, chosen as home and last created, recent searches, and what double-clicking and exporting do.
''' </summary>
Public Class MediaItemPreferences
    Inherits PreferencesBase

    Private _LastBrowsedMediaId As Integer = 0
    ''' <summary>The item the media browser last showed.</summary>
    Public Property LastBrowsedMediaId As Integer
        Get
            Return _LastBrowsedMediaId
        End Get
        Set(value As Integer)
            If Not Equals(_LastBrowsedMediaId, value) Then
                _LastBrowsedMediaId = value
                NotifyPropertyChanged(NameOf(LastBrowsedMediaId))
            End If
        End Set
    End Property

    Private _HomeItemMediaId As Integer = 0
    ''' <summary>The item the media wall goes to for Home.</summary>
    Public Property HomeItemMediaId As Integer
        Get
            Return _HomeItemMediaId
        End Get
        Set(value As Integer)
            If Not Equals(_HomeItemMediaId, value) Then
                _HomeItemMediaId = value
                NotifyPropertyChanged(NameOf(HomeItemMediaId))
            End If
        End Set
    End Property

    Private _MostRecentNewMediaItemId As Integer = 0
    ''' <summary>The item last created.</summary>
    Public Property MostRecentNewMediaItemId As Integer
        Get
            Return _MostRecentNewMediaItemId
        End Get
        Set(value As Integer)
            If Not Equals(_MostRecentNewMediaItemId, value) Then
                _MostRecentNewMediaItemId = value
                NotifyPropertyChanged(NameOf(MostRecentNewMediaItemId))
            End If
        End Set
    End Property

    Private _PreviewItemsOnDoubleClick As Boolean = False
    ''' <summary>True to preview an item when it is double-clicked, rather than edit it.</summary>
    Public Property PreviewItemsOnDoubleClick As Boolean
        Get
            Return _PreviewItemsOnDoubleClick
        End Get
        Set(value As Boolean)
            If Not Equals(_PreviewItemsOnDoubleClick, value) Then
                _PreviewItemsOnDoubleClick = value
                NotifyPropertyChanged(NameOf(PreviewItemsOnDoubleClick))
            End If
        End Set
    End Property

    Private _PromptShowInExplorerAfterExport As Boolean = True
    ''' <summary>True to offer to show an exported file in Explorer.</summary>
    Public Property PromptShowInExplorerAfterExport As Boolean
        Get
            Return _PromptShowInExplorerAfterExport
        End Get
        Set(value As Boolean)
            If Not Equals(_PromptShowInExplorerAfterExport, value) Then
                _PromptShowInExplorerAfterExport = value
                NotifyPropertyChanged(NameOf(PromptShowInExplorerAfterExport))
            End If
        End Set
    End Property

    Private _RecentSearchTexts As New List(Of String)
    ''' <summary>The texts last searched for, newest first (at most MAX_RECENT_SEARCH_TEXTS).</summary>
    Public Property RecentSearchTexts As List(Of String)
        Get
            Return _RecentSearchTexts
        End Get
        Set(value As List(Of String))
            _RecentSearchTexts = If(value, New List(Of String))
            NotifyPropertyChanged(NameOf(RecentSearchTexts))
        End Set
    End Property

    Public Const MAX_RECENT_SEARCH_TEXTS As Integer = 20

    ''' <summary>Puts a search text first among the recent ones (once only), dropping the oldest past the limit.</summary>
    Public Sub AddRecentSearchText(searchText As String)
        If String.IsNullOrWhiteSpace(searchText) Then Return
        _RecentSearchTexts.RemoveAll(Function(t) String.Equals(t, searchText, StringComparison.CurrentCultureIgnoreCase))
        _RecentSearchTexts.Insert(0, searchText)
        If _RecentSearchTexts.Count > MAX_RECENT_SEARCH_TEXTS Then _RecentSearchTexts.RemoveRange(MAX_RECENT_SEARCH_TEXTS, _RecentSearchTexts.Count - MAX_RECENT_SEARCH_TEXTS)
        NotifyPropertyChanged(NameOf(RecentSearchTexts))
    End Sub

    Public Overrides Sub GetPreferenceMetrics(props As Dictionary(Of String, String), metrics As Dictionary(Of String, Double))
        metrics.Add("lastBrowsedMediaId", LastBrowsedMediaId)
        metrics.Add("homeItemMediaId", HomeItemMediaId)
        metrics.Add("mostRecentNewMediaItemId", MostRecentNewMediaItemId)
        metrics.Add("previewItemsOnDoubleClick", CDbl(PreviewItemsOnDoubleClick))
        metrics.Add("promptShowInExplorerAfterExport", CDbl(PromptShowInExplorerAfterExport))
    End Sub

End Class

''' <summary>
''' Settings of the media library.
''' </summary>
Public Class MediaLibraryPreferences
    Inherits PreferencesBase

    Public Overrides Sub GetPreferenceMetrics(props As Dictionary(Of String, String), metrics As Dictionary(Of String, Double))
        ' Nothing of this group is measured.
    End Sub

End Class

''' <summary>
''' The pad's file dialogs: where lists were last loaded and saved and transport files exported.
''' </summary>
Public Class PadPreferences
    Inherits PreferencesBase

    Private _LastListPath As String = ""
    ''' <summary>The folder lists were last loaded from or saved to.</summary>
    Public Property LastListPath As String
        Get
            Return _LastListPath
        End Get
        Set(value As String)
            If Not Equals(_LastListPath, value) Then
                _LastListPath = value
                NotifyPropertyChanged(NameOf(LastListPath))
            End If
        End Set
    End Property

    Private _LastLoadListFilterIndex As Integer = 1
    ''' <summary>The file type last chosen when loading a list.</summary>
    Public Property LastLoadListFilterIndex As Integer
        Get
            Return _LastLoadListFilterIndex
        End Get
        Set(value As Integer)
            If Not Equals(_LastLoadListFilterIndex, value) Then
                _LastLoadListFilterIndex = value
                NotifyPropertyChanged(NameOf(LastLoadListFilterIndex))
            End If
        End Set
    End Property

    Private _LastSaveListFilterIndex As Integer = 1
    ''' <summary>The file type last chosen when saving a list.</summary>
    Public Property LastSaveListFilterIndex As Integer
        Get
            Return _LastSaveListFilterIndex
        End Get
        Set(value As Integer)
            If Not Equals(_LastSaveListFilterIndex, value) Then
                _LastSaveListFilterIndex = value
                NotifyPropertyChanged(NameOf(LastSaveListFilterIndex))
            End If
        End Set
    End Property

    Private _LastExportToTransportFilesFolder As String = ""
    ''' <summary>The folder transport files were last exported to.</summary>
    Public Property LastExportToTransportFilesFolder As String
        Get
            Return _LastExportToTransportFilesFolder
        End Get
        Set(value As String)
            If Not Equals(_LastExportToTransportFilesFolder, value) Then
                _LastExportToTransportFilesFolder = value
                NotifyPropertyChanged(NameOf(LastExportToTransportFilesFolder))
            End If
        End Set
    End Property

    Public Overrides Sub GetPreferenceMetrics(props As Dictionary(Of String, String), metrics As Dictionary(Of String, Double))
        metrics.Add("lastLoadListFilterIndex", LastLoadListFilterIndex)
        metrics.Add("lastSaveListFilterIndex", LastSaveListFilterIndex)
    End Sub

End Class

''' <summary>
''' Settings of the favourites.
''' </summary>
Public Class FavouritesPreferences
    Inherits PreferencesBase

    ''' <summary>How a favourite plays: its whole list, one segment, or a single item.</summary>
    Public Enum PlayModeEnum
        PlayAll
        PlaySegment
        SingleItem
    End Enum

    Public Overrides Sub GetPreferenceMetrics(props As Dictionary(Of String, String), metrics As Dictionary(Of String, Double))
        ' Nothing of this group is measured.
    End Sub

End Class

''' <summary>
''' Log items: where logs were last imported from, and the colours the dashboard shows items in.
''' </summary>
Public Class LogItemPreferences
    Inherits PreferencesBase

    Private _LastImportPath As String = ""
    ''' <summary>The folder a log was last imported from.</summary>
    Public Property LastImportPath As String
        Get
            Return _LastImportPath
        End Get
        Set(value As String)
            If Not Equals(_LastImportPath, value) Then
                _LastImportPath = value
                NotifyPropertyChanged(NameOf(LastImportPath))
            End If
        End Set
    End Property

    Private _LastImportFilterIndex As Integer = 1
    ''' <summary>The file type last chosen when importing a log.</summary>
    Public Property LastImportFilterIndex As Integer
        Get
            Return _LastImportFilterIndex
        End Get
        Set(value As Integer)
            If Not Equals(_LastImportFilterIndex, value) Then
                _LastImportFilterIndex = value
                NotifyPropertyChanged(NameOf(LastImportFilterIndex))
            End If
        End Set
    End Property

    Private _DashboardShowItemTypeColors As Boolean = True
    ''' <summary>True to colour dashboard items by item type.</summary>
    Public Property DashboardShowItemTypeColors As Boolean
        Get
            Return _DashboardShowItemTypeColors
        End Get
        Set(value As Boolean)
            If Not Equals(_DashboardShowItemTypeColors, value) Then
                _DashboardShowItemTypeColors = value
                NotifyPropertyChanged(NameOf(DashboardShowItemTypeColors))
            End If
        End Set
    End Property

    Private _DashboardShowCustomColors As Boolean = True
    ''' <summary>True to use an item's own colours on the dashboard.</summary>
    Public Property DashboardShowCustomColors As Boolean
        Get
            Return _DashboardShowCustomColors
        End Get
        Set(value As Boolean)
            If Not Equals(_DashboardShowCustomColors, value) Then
                _DashboardShowCustomColors = value
                NotifyPropertyChanged(NameOf(DashboardShowCustomColors))
            End If
        End Set
    End Property

    Private _DashboardShowCategoryColors As Boolean = False
    ''' <summary>True to colour dashboard items by category.</summary>
    Public Property DashboardShowCategoryColors As Boolean
        Get
            Return _DashboardShowCategoryColors
        End Get
        Set(value As Boolean)
            If Not Equals(_DashboardShowCategoryColors, value) Then
                _DashboardShowCategoryColors = value
                NotifyPropertyChanged(NameOf(DashboardShowCategoryColors))
            End If
        End Set
    End Property

    Public Overrides Sub GetPreferenceMetrics(props As Dictionary(Of String, String), metrics As Dictionary(Of String, Double))
        metrics.Add("lastImportFilterIndex", LastImportFilterIndex)
        metrics.Add("dashboardShowItemTypeColors", CDbl(DashboardShowItemTypeColors))
        metrics.Add("dashboardShowCustomColors", CDbl(DashboardShowCustomColors))
        metrics.Add("dashboardShowCategoryColors", CDbl(DashboardShowCategoryColors))
    End Sub

End Class

''' <summary>
''' Settings of the schedule editor.
''' </summary>
Public Class ScheduleEditPreferences
    Inherits PreferencesBase

    Public Overrides Sub GetPreferenceMetrics(props As Dictionary(Of String, String), metrics As Dictionary(Of String, Double))
        ' Nothing of this group is measured.
    End Sub

End Class

''' <summary>
''' Settings of social media posting.
''' </summary>
Public Class SocialMediaPreferences
    Inherits PreferencesBase

    Private _EditorPostToFacebook As Boolean?
    ''' <summary>Whether the post editor last sent to Facebook (Nothing until it has been used).</summary>
    Public Property EditorPostToFacebook As Boolean?
        Get
            Return _EditorPostToFacebook
        End Get
        Set(value As Boolean?)
            If Not Equals(_EditorPostToFacebook, value) Then
                _EditorPostToFacebook = value
                NotifyPropertyChanged(NameOf(EditorPostToFacebook))
            End If
        End Set
    End Property

    Private _EditorPostToTwitter As Boolean?
    ''' <summary>Whether the post editor last sent to Twitter (Nothing until it has been used).</summary>
    Public Property EditorPostToTwitter As Boolean?
        Get
            Return _EditorPostToTwitter
        End Get
        Set(value As Boolean?)
            If Not Equals(_EditorPostToTwitter, value) Then
                _EditorPostToTwitter = value
                NotifyPropertyChanged(NameOf(EditorPostToTwitter))
            End If
        End Set
    End Property

    Private _EditorInAppNotification As Boolean?
    ''' <summary>Whether the post editor last sent to an in-app notification (Nothing until it has been used).</summary>
    Public Property EditorInAppNotification As Boolean?
        Get
            Return _EditorInAppNotification
        End Get
        Set(value As Boolean?)
            If Not Equals(_EditorInAppNotification, value) Then
                _EditorInAppNotification = value
                NotifyPropertyChanged(NameOf(EditorInAppNotification))
            End If
        End Set
    End Property

    Public Overrides Sub GetPreferenceMetrics(props As Dictionary(Of String, String), metrics As Dictionary(Of String, Double))
        ' Nothing of this group is measured.
    End Sub

End Class

''' <summary>
''' Window layout: font size, and sizes and positions kept by name (Value).
''' </summary>
Public Class LayoutPreferences
    Inherits PreferencesBase

    Private _ShowLargeFonts As Boolean = False
    ''' <summary>True to show larger text.</summary>
    Public Property ShowLargeFonts As Boolean
        Get
            Return _ShowLargeFonts
        End Get
        Set(value As Boolean)
            If Not Equals(_ShowLargeFonts, value) Then
                _ShowLargeFonts = value
                NotifyPropertyChanged(NameOf(ShowLargeFonts))
            End If
        End Set
    End Property

    ''' <summary>A size or position kept under name, or defaultValue when none is kept.</summary>
    Public Property Value(name As String, defaultValue As Double) As Double
        Get
            Return CustomPreference(name, defaultValue)
        End Get
        Set(newValue As Double)
            CustomPreference(name, defaultValue) = newValue
        End Set
    End Property

    Public Overrides Sub GetPreferenceMetrics(props As Dictionary(Of String, String), metrics As Dictionary(Of String, Double))
        metrics.Add("showLargeFonts", CDbl(ShowLargeFonts))
    End Sub

End Class

''' <summary>
''' Players: whether a previewed item starts playing at once.
''' </summary>
Public Class PlayerPreferences
    Inherits PreferencesBase

    Private _AutoStartPreviewedItems As Boolean = True
    ''' <summary>True to start playing an item as soon as it is previewed.</summary>
    Public Property AutoStartPreviewedItems As Boolean
        Get
            Return _AutoStartPreviewedItems
        End Get
        Set(value As Boolean)
            If Not Equals(_AutoStartPreviewedItems, value) Then
                _AutoStartPreviewedItems = value
                NotifyPropertyChanged(NameOf(AutoStartPreviewedItems))
            End If
        End Set
    End Property

    Public Overrides Sub GetPreferenceMetrics(props As Dictionary(Of String, String), metrics As Dictionary(Of String, Double))
        metrics.Add("autoStartPreviewedItems", CDbl(AutoStartPreviewedItems))
    End Sub

End Class
