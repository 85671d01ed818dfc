' Holds the display preferences of a media grid tile: grid size, jump-button count and set, colour
' and image toggles, the last-used media ids and the search-result layout. Each setter compares
' the new value with its field. Only when they differ does it store the value and call the
' inherited NotifyPropertyChanged with the property name, so listeners hear once per real edit.
' GetPreferenceMetrics flattens the preferences into two dictionaries that the caller supplies:
' numbers and flags go into metrics, and enum values go into props as text.
Imports GaldeLio.MyriadDatabaseCore5.DbCoreShared
Public Class MediaGridTilePreferences
    Inherits TilePreferencesBase
    ''' <summary>
    ''' This field has no initializer, so the grid starts with the ViewStyle type's default value,
    ''' while the pad tile starts at Tile.
    ''' </summary>
    Private _ViewStyle As ViewStyle
    ''' <summary>
    ''' A fresh instance reports these defaults until a setter changes them: a 3-column by 4-row
    ''' grid, 10 jump buttons, the Personal jump set and every display toggle on.
    ''' </summary>
    Private _NumberVisibleJumpButtons As Integer = 10
    Private _SelectedJumpSetType As MediaItemJumpSetTypeEnum = MediaItemJumpSetTypeEnum.Personal
    Private _ShowImages As Boolean = True
    Private _ShowItemTypeColors As Boolean = True
    Private _ShowCategoryColors As Boolean = True
    Private _ShowLastRecording As Boolean = True
    Private _ShowPreviewOnJump As Boolean = True
    Private _AutoShowSmartInfo As Boolean = True
    Private _NumberColumns As Integer = 3
    Private _NumberRows As Integer = 4
    ''' <summary>
    ''' Both media ids start at 1 and exist only as properties, because GetPreferenceMetrics does
    ''' not report them.
    ''' </summary>
    Private _LastBaseMediaId As Integer = 1
    Private _LastSelectedMediaId As Integer = 1

    ''' <summary>
    ''' These start as Nothing and False; the layout string is also left out of
    ''' GetPreferenceMetrics.
    ''' </summary>
    Private _SearchResultsLayout As String
    Private _SearchResultsShowGroupBy As Boolean
    ''' <summary>
    ''' Every metric goes in through Add, so metrics must not already hold any of these keys or
    ''' Dictionary.Add throws ArgumentException. The two props entries use the Item setter and
    ''' overwrite earlier values. CDbl turns True into -1 and False into 0, so a default instance
    ''' reports -1 for six flags and 0 for searchResultsShowGroupBy. Integers widen to Double
    ''' unchanged, for example numberColumns 3.0.
    ''' </summary>
    Public Overrides Sub GetPreferenceMetrics(props As Dictionary(Of String, String), metrics As Dictionary(Of String, Double))
        metrics.Add("numberColumns", Me.NumberColumns)
        metrics.Add("numberRows", Me.NumberRows)
        ' The enum is written by its ToString name, for example Personal for the default, rather
        ' than by its number.
        props.Item("selectedJumpSetType") = Me.SelectedJumpSetType.ToString()
        metrics.Add("numberVisibleJumpButtons", Me.NumberVisibleJumpButtons)
        metrics.Add("showCategoryColors", CDbl(Me.ShowCategoryColors))
        metrics.Add("showItemTypeColors", CDbl(Me.ShowItemTypeColors))
        metrics.Add("showImages", CDbl(Me.ShowImages))
        metrics.Add("autoShowSmartInfo", CDbl(Me.AutoShowSmartInfo))
        metrics.Add("showPreviewOnJump", CDbl(Me.ShowPreviewOnJump))
        metrics.Add("showLastRecording", CDbl(Me.ShowLastRecording))
        metrics.Add("searchResultsShowGroupBy", CDbl(Me.SearchResultsShowGroupBy))
        props.Item("viewStyle") = Me.ViewStyle.ToString()
    End Sub
    Public Property ViewStyle As ViewStyle
        Get
            Return _ViewStyle
        End Get
        Set(value As ViewStyle)
            ' Every setter below follows the same guard: assigning the value already held stores
            ' nothing and raises no notification.
            If Not _ViewStyle.Equals(value) Then
                _ViewStyle = value
                Me.NotifyPropertyChanged("ViewStyle")
            End If
        End Set
    End Property
    Public Property NumberVisibleJumpButtons As Integer
        Get
            Return _NumberVisibleJumpButtons
        End Get
        Set(value As Integer)
            If Not _NumberVisibleJumpButtons.Equals(value) Then
                _NumberVisibleJumpButtons = value
                Me.NotifyPropertyChanged("NumberVisibleJumpButtons")
            End If
        End Set
    End Property
    Public Property SelectedJumpSetType As MediaItemJumpSetTypeEnum
        Get
            Return _SelectedJumpSetType
        End Get
        Set(value As MediaItemJumpSetTypeEnum)
            If Not _SelectedJumpSetType.Equals(value) Then
                _SelectedJumpSetType = value
                Me.NotifyPropertyChanged("SelectedJumpSetType")
            End If
        End Set
    End Property
    Public Property ShowImages As Boolean
        Get
            Return _ShowImages
        End Get
        Set(value As Boolean)
            ' This uses <> where the other setters call Equals; for Boolean both give the same
            ' result.
            If _ShowImages <> value Then
                _ShowImages = value
                Me.NotifyPropertyChanged("ShowImages")
            End If
        End Set
    End Property
    Public Property ShowItemTypeColors As Boolean
        Get
            Return _ShowItemTypeColors
        End Get
        Set(value As Boolean)
            If Not _ShowItemTypeColors.Equals(value) Then
                _ShowItemTypeColors = value
                Me.NotifyPropertyChanged("ShowItemTypeColors")
            End If
        End Set
    End Property
    Public Property ShowCategoryColors As Boolean
        Get
            Return _ShowCategoryColors
        End Get
        Set(value As Boolean)
            If Not _ShowCategoryColors.Equals(value) Then
                _ShowCategoryColors = value
                Me.NotifyPropertyChanged("ShowCategoryColors")
            End If
        End Set
    End Property
    Public Property ShowLastRecording As Boolean
        Get
            Return _ShowLastRecording
        End Get
        Set(value As Boolean)
            If Not _ShowLastRecording.Equals(value) Then
                _ShowLastRecording = value
                Me.NotifyPropertyChanged("ShowLastRecording")
            End If
        End Set
    End Property
    Public Property ShowPreviewOnJump As Boolean
        Get
            Return _ShowPreviewOnJump
        End Get
        Set(value As Boolean)
            If _ShowPreviewOnJump <> value Then
                _ShowPreviewOnJump = value
                Me.NotifyPropertyChanged("ShowPreviewOnJump")
            End If
        End Set
    End Property
    Public Property AutoShowSmartInfo As Boolean
        Get
            Return _AutoShowSmartInfo
        End Get
        Set(value As Boolean)
            If Not _AutoShowSmartInfo.Equals(value) Then
                _AutoShowSmartInfo = value
                Me.NotifyPropertyChanged("AutoShowSmartInfo")
            End If
        End Set
    End Property
    ''' <summary>
    ''' There is no range check, so zero or negative column and row counts are stored and reported
    ''' exactly as given.
    ''' </summary>
    Public Property NumberColumns As Integer
        Get
            Return _NumberColumns
        End Get
        Set(value As Integer)
            If Not _NumberColumns.Equals(value) Then
                _NumberColumns = value
                Me.NotifyPropertyChanged("NumberColumns")
            End If
        End Set
    End Property
    Public Property NumberRows As Integer
        Get
            Return _NumberRows
        End Get
        Set(value As Integer)
            If Not _NumberRows.Equals(value) Then
                _NumberRows = value
                Me.NotifyPropertyChanged("NumberRows")
            End If
        End Set
    End Property
    Public Property LastBaseMediaId As Integer
        Get
            Return _LastBaseMediaId
        End Get
        Set(value As Integer)
            If Not _LastBaseMediaId.Equals(value) Then
                _LastBaseMediaId = value
                Me.NotifyPropertyChanged("LastBaseMediaId")
            End If
        End Set
    End Property
    Public Property LastSelectedMediaId As Integer
        Get
            Return _LastSelectedMediaId
        End Get
        Set(value As Integer)
            If Not _LastSelectedMediaId.Equals(value) Then
                _LastSelectedMediaId = value
                Me.NotifyPropertyChanged("LastSelectedMediaId")
            End If
        End Set
    End Property
    Public Property SearchResultsLayout As String
        Get
            Return _SearchResultsLayout
        End Get
        Set(value As String)
            ' While the stored layout is Nothing, every assignment stores and notifies, even one
            ' of Nothing. After that, String.Equals compares ordinally and case-sensitively, so
            ' "Grid" to "grid" counts as a change.
            If _SearchResultsLayout Is Nothing OrElse Not _SearchResultsLayout.Equals(value) Then
                _SearchResultsLayout = value
                Me.NotifyPropertyChanged("SearchResultsLayout")
            End If
        End Set
    End Property
    Public Property SearchResultsShowGroupBy As Boolean
        Get
            Return _SearchResultsShowGroupBy
        End Get
        Set(value As Boolean)
            If Not _SearchResultsShowGroupBy.Equals(value) Then
                _SearchResultsShowGroupBy = value
                Me.NotifyPropertyChanged("SearchResultsShowGroupBy")
            End If
        End Set
    End Property
End Class
