Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.DbCoreShared

Public Class FavouritesTilePreferences : Inherits TilePreferencesBase
  '' Image preferences
  Private _ShowImages As Boolean = True
  Public Property ShowImages() As Boolean
    Get
      Return _ShowImages
    End Get
    Set(value As Boolean)
      If _ShowImages <> value Then
        _ShowImages = value
        NotifyPropertyChanged("ShowImages")
      End If
    End Set
  End Property

  '''' <summary>
  '''' Indicates if we are to display coloured bars containing the item start times
  '''' </summary>
  Private _ShowItemTypeColors As Boolean = True
  Public Property ShowItemTypeColors() As Boolean
    Get
      Return _ShowItemTypeColors
    End Get
    Set(value As Boolean)
      If Not _ShowItemTypeColors.Equals(value) Then
        _ShowItemTypeColors = value
        NotifyPropertyChanged("ShowItemTypeColors")
      End If
    End Set
  End Property

  '''' <summary>
  '''' Indicates if we are to display coloured category underline in the item start times 
  '''' </summary>
  Private _ShowCategoryColors As Boolean = True
  Public Property ShowCategoryColors() As Boolean
    Get
      Return _ShowCategoryColors
    End Get
    Set(value As Boolean)
      If Not _ShowCategoryColors.Equals(value) Then
        _ShowCategoryColors = value
        NotifyPropertyChanged("ShowCategoryColors")
      End If
    End Set
  End Property

  '''' <summary>
  '''' What type of progress bar to display 
  '''' </summary>
  Private _ProgressBarType As ProgressBarTypeEnum = ProgressBarTypeEnum.None
  Public Property ProgressBarType() As ProgressBarTypeEnum
    Get
      Return _ProgressBarType
    End Get
    Set(value As ProgressBarTypeEnum)
      If Not _ProgressBarType.Equals(value) Then
        _ProgressBarType = value
        NotifyPropertyChanged("ProgressBarType")
      End If
    End Set
  End Property

  '''' <summary>
  '''' Number of tile columns to display 
  '''' </summary>
  Private _NumberColumns As Integer = 4
  ''' <summary>
  ''' There is no range check, so zero or negative counts are stored. With the defaults the grid
  ''' shows 4 x 5 = 20 tiles.
  ''' </summary>
  Public Property NumberColumns() As Integer
    Get
      Return _NumberColumns
    End Get
    Set(value As Integer)
      If value <> _NumberColumns Then
        _NumberColumns = value
        NotifyPropertyChanged("NumberColumns")
      End If
    End Set
  End Property

  '''' <summary>
  '''' Number of tile rows to display 
  '''' </summary>
  Private _NumberRows As Integer = 5
  Public Property NumberRows() As Integer
    Get
      Return _NumberRows
    End Get
    Set(value As Integer)
      If value <> _NumberRows Then
        _NumberRows = value
        NotifyPropertyChanged("NumberRows")
      End If
    End Set
  End Property

  '''' <summary>
  '''' Is Set List Expanded or collapsed
  '''' </summary>
  Private _SetListIsExpanded As Boolean = True
  Public Property SetListIsExpanded() As Boolean
    Get
      Return _SetListIsExpanded
    End Get
    Set(value As Boolean)
      If Not _SetListIsExpanded.Equals(value) Then
        _SetListIsExpanded = value
        NotifyPropertyChanged("SetListIsExpanded")
      End If
    End Set
  End Property

  ''' <summary>
  ''' Add throws if the key is already present, so these four keys must not be in metrics yet. The
  ''' indexer assignments below overwrite any existing value instead.
  ''' </summary>
  Public Overrides Sub GetPreferenceMetrics(props As Dictionary(Of String, String), metrics As Dictionary(Of String, Double))
    metrics.Add("numberColumns", NumberColumns)
    metrics.Add("numberRows", NumberRows)
    ' VB converts True to -1 and False to 0 when it widens Boolean to Double, so a shown flag is
    ' recorded as -1.
    metrics.Add("showCategoryColors", ShowCategoryColors)
    metrics.Add("showItemTypeColors", ShowItemTypeColors)
    metrics("showImages") = ShowImages
    metrics("setListIsExpanded") = SetListIsExpanded
    ' This records the enum member name, e.g. "None" for the default.
    props("progressBarType") = ProgressBarType.ToString
  End Sub
End Class
