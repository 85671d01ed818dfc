' A WPF dialog for choosing one of a station's clocks from the database, with one clock marked as
' recommended. The caller builds it with a database and station id, then calls LoadClocks, which
' queries the Clocks table, fills AvailableClocks and preselects a clock. Property setters raise
' PropertyChanged only when the value changes, so bound controls refresh. OK, or a double-click on
' a list entry, checks that a clock is chosen when ExistingClock mode is active, then closes the
' dialog with a true result.
Imports System.Windows
Imports System.Windows.Controls

Namespace Schedule
Public Class SelectClockWindow
  Implements ComponentModel.INotifyPropertyChanged

  Private _WindowWatcher As New Common5.Metrics.WindowWatcher(Me)

  Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged
  Protected Friend Sub NotifyPropertyChanged(propName As String)
    RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(propName))
  End Sub

#Region "Public Properties"
  Private _MyriadDatabase As MyriadDatabase
  Public Property MyriadDatabase As MyriadDatabase
    Get
      Return _MyriadDatabase
    End Get
    Set(ByVal value As MyriadDatabase)
      ' If the backing field is Nothing, the value is always stored and PropertyChanged is raised,
      ' even when the new value is also Nothing.
      If _MyriadDatabase Is Nothing OrElse Not _MyriadDatabase.Equals(value) Then
        _MyriadDatabase = value
        NotifyPropertyChanged("MyriadDatabase")
      End If
    End Set
  End Property

  ''' <summary>
  ''' Set only by the constructor; it filters the clock query so that only this station's clocks are
  ''' listed.
  ''' </summary>
  Private _StationId As Integer = 0

  Private _AvailableClocks As List(Of ClockItem)
  Public Property AvailableClocks As List(Of ClockItem)
    Get
      Return _AvailableClocks
    End Get
    Set(ByVal value As List(Of ClockItem))
      If _AvailableClocks Is Nothing OrElse Not _AvailableClocks.Equals(value) Then
        _AvailableClocks = value
        NotifyPropertyChanged("AvailableClocks")
      End If
    End Set
  End Property

  Public Enum ClockSelectionTypeEnum
    Manual = 0
    ExistingClock = 1
  End Enum

  ''' <summary>
  ''' ExistingClock is the default, so OK demands a selected clock unless the mode is switched to
  ''' Manual.
  ''' </summary>
  Private _ClockSelectionType As ClockSelectionTypeEnum = ClockSelectionTypeEnum.ExistingClock
  Public Property ClockSelectionType As ClockSelectionTypeEnum
    Get
      Return _ClockSelectionType
    End Get
    Set(ByVal value As ClockSelectionTypeEnum)
      If Not _ClockSelectionType.Equals(value) Then
        _ClockSelectionType = value
        NotifyPropertyChanged("ClockSelectionType")
      End If
    End Set
  End Property

  Public Class ClockItem
    Public Property ClockReference As Integer
    Public Property ClockName As String
    Public Property Recommended As String
  End Class

  Private _SelectedClock As ClockItem
  Public Property SelectedClock As ClockItem
    Get
      Return _SelectedClock
    End Get
    Set(ByVal value As ClockItem)
      If _SelectedClock Is Nothing OrElse Not _SelectedClock.Equals(value) Then
        _SelectedClock = value
        NotifyPropertyChanged("SelectedClock")
      End If
    End Set
  End Property

  Private _DestinationHourDateTimeUtc As Date?
  Public Property DestinationHourDateTimeUtc As Date?
    Get
      Return _DestinationHourDateTimeUtc
    End Get
    Set(ByVal value As Date?)
      ' DestinationDateTimeLocalCaption is derived from this value, so a change must notify both
      ' names for both bindings to refresh.
      If Not _DestinationHourDateTimeUtc.HasValue OrElse Not _DestinationHourDateTimeUtc.Equals(value) Then
        _DestinationHourDateTimeUtc = value
        NotifyPropertyChanged("DestinationHourDateTimeUtc")
        NotifyPropertyChanged("DestinationDateTimeLocalCaption")
      End If
    End Set
  End Property

  Public ReadOnly Property DestinationDateTimeLocalCaption As String
    Get
      If Not _DestinationHourDateTimeUtc.HasValue Then
        Return Nothing
      End If
      ' Converts the UTC value to local time and formats it with the "f" pattern, full date plus
      ' short time, in the current culture.
      Return _DestinationHourDateTimeUtc.Value.ToLocalTime.ToString("f")
    End Get
  End Property

  Public ReadOnly Property HasDestinationHourDateTimeUtc As Boolean
    Get
      Return _DestinationHourDateTimeUtc.HasValue
    End Get
  End Property

  ''' <summary>
  ''' Any failure while reading is reported in a message box, and AvailableClocks and SelectedClock
  ''' keep their previous values.
  ''' </summary>
  Public Sub LoadClocks(ByVal recommendedClockReference As Integer)

    Using Connection As SqlClient.SqlConnection = _MyriadDatabase.GetNewDbConnection(False)
      Using SqlCommand As New SqlClient.SqlCommand("SELECT ClockReference,ClockName FROM Clocks WHERE StationId=@StationId ORDER BY ClockName", Connection)
        SqlCommand.Parameters.AddWithValue("@StationId", _StationId)

        Dim ListOfClocks As New List(Of ClockItem)
        Dim RecommendedClock As ClockItem = Nothing

        Try
          Using SqlReader As SqlClient.SqlDataReader = DatabaseFn.ExecuteReaderRetry(SqlCommand, 5, 250)

            Do While SqlReader.Read
              ' Null or missing columns fall back to 0 and an empty name, so a bad row never stops
              ' the loop.
              Dim Clock As New ClockItem With {
                .ClockReference = DatabaseFn.SafeItem(Of Integer)(SqlReader, "ClockReference", 0),
                .ClockName = DatabaseFn.SafeItem(SqlReader, "ClockName", "")
               }

              ' For example, with recommendedClockReference 7 and clocks 3 and 7, clock 7 is
              ' labelled and then preselected. If several clocks share that reference, the last
              ' one read wins.
              If Clock.ClockReference.Equals(recommendedClockReference) Then
                Clock.Recommended = "(Recommended)"
                RecommendedClock = Clock
              End If

              ListOfClocks.Add(Clock)
            Loop

          End Using

          Me.AvailableClocks = ListOfClocks
          ' Without a recommended match, the first clock in name order is chosen. An empty list
          ' leaves SelectedClock as Nothing.
          Me.SelectedClock = If(RecommendedClock, ListOfClocks.FirstOrDefault)

        Catch ex As Exception
          MessageBox.Show("Unable to load the clocks: " & ex.Message, ___BRGeneral.GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End Try

      End Using
    End Using

  End Sub

#End Region

  Public Sub New(ByVal database As MyriadDatabase, ByVal stationId As Integer)

    InitializeComponent()

    _StationId = stationId
    Me.MyriadDatabase = database

  End Sub

  Private Sub Me_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
    ' WPF formats bound values as en-US unless Language is set, so this makes dates and numbers
    ' follow the thread's culture.
    Language = System.Windows.Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)
  End Sub

  Private Sub CancelButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles CancelButton.Click
    _WindowWatcher.UserClickedCancel()
  End Sub

  Private Sub OkButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles OkButton.Click

    ' The watcher records the OK click before validation, so a click that the check below rejects
    ' is still counted.
    _WindowWatcher.UserClickedOk()

    If Me.ClockSelectionType = ClockSelectionTypeEnum.ExistingClock AndAlso
      Me.SelectedClock Is Nothing Then
      MessageBox.Show("You must select an existing Clock to use", ___BRGeneral.GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
      Exit Sub
    End If

    OkButton.IsEnabled = False
    OkButton.IsEnabled = True
    ' Setting DialogResult closes a window shown with ShowDialog and returns True to the caller.
    Me.DialogResult = True

  End Sub

  Private Sub ExistingClocksListView_MouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles ExistingClocksListView.MouseDoubleClick
    Dim TheListView As ListView = TryCast(sender, ListView)
    If TheListView IsNot Nothing AndAlso TheListView.SelectedItem IsNot Nothing Then
      ' Reuses the OK logic, including its validation. The handler ignores its arguments, so
      ' passing Nothing is harmless.
      OkButton_Click(Nothing, Nothing)
    End If
  End Sub

End Class
End Namespace
