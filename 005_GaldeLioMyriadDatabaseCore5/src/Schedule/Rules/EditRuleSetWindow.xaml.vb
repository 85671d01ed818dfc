' Code-behind for a WPF dialog that edits a rule set's separation rules. Assigning RuleSet sets
' the inherit/override radio buttons from OverrideDefaultRules and copies the set's title, artist,
' link and adjacent-day separation rules into bindable properties. Each of those property getters
' creates a default SeparationRule when its field is empty, so bindings always have an object to
' bind to. Adjacent-day rules that are missing from the set are added to it, so edits made through
' those properties reach the set. OK writes the radio choice back and sets DialogResult; the
' constructor must have run before RuleSet is assigned, because the setter uses the radio buttons.
Imports System.ComponentModel
Imports System.Windows
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadDatabaseCore5.Schedule.Rules.RuleBase

Namespace Schedule.Rules

  Partial Public Class EditRuleSetWindow
      Implements INotifyPropertyChanged

    ''' <summary>
    ''' Property names are passed as string literals, so renaming a property means updating its
    ''' literal too.
    ''' </summary>
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
      RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' Receives this window and is told when OK or Cancel is clicked.
    ''' </summary>
    Private ReadOnly _WindowWatcher = New Common5.Metrics.WindowWatcher(Me)
    ''' <summary>
    ''' Stored only by the public constructor.
    ''' </summary>
    Private _MyriadDatabaseBasic As MyriadDatabaseBase
    Private _Stationid As Integer

    Public Enum RuleTypeEnum
      StationDefaults
      CategoryDefaults
      ClockCategory
    End Enum

    ''' <summary>
    ''' A window built with the private constructor keeps StationDefaults.
    ''' </summary>
    Private _RuleType As RuleTypeEnum = RuleTypeEnum.StationDefaults
    Public Property RuleType As RuleTypeEnum
      Get
        Return _RuleType
      End Get
      Set(value As RuleTypeEnum)
        If Not _RuleType.Equals(value) Then
          _RuleType = value

          NotifyPropertyChanged("RuleType")
        End If
      End Set
    End Property

    Private _RuleSet As RuleSet
    Public Property RuleSet As RuleSet
      Get
        Return _RuleSet
      End Get
      Set(value As RuleSet)
        ' The test lets the setter run while the field is still Nothing, even for a Nothing value,
        ' so the first assignment always raises a notification.
        If _RuleSet Is Nothing OrElse Not _RuleSet.Equals(value) Then
          _RuleSet = value
          If _RuleSet IsNot Nothing Then
            ' These two radio buttons carry the override flag until OK copies it back.
            If _RuleSet.OverrideDefaultRules Then
              OverrideRulesRadioButton.IsChecked = True
            Else
              InheritRulesRadioButton.IsChecked = True
            End If
            ' Rules come back as RuleBase and are converted to SeparationRule on assignment. An
            ' exception, such as a rule of another type, skips the rest of this block but not the
            ' adjacent-day block below. A missing rule sets the property to Nothing, and its
            ' getter then supplies a fresh default that is not in Rules.
            Try
              SongTitleSeparation = _RuleSet.Rules.Where(Function(r) r.RuleNumber = RuleNumberEnum.SongTitleSeparation).FirstOrDefault
              SongArtistSeparation = _RuleSet.Rules.Where(Function(r) r.RuleNumber = RuleNumberEnum.SongArtistSeparation).FirstOrDefault
              LinkSeparation = _RuleSet.Rules.Where(Function(r) r.RuleNumber = RuleNumberEnum.LinkSeparation).FirstOrDefault
            Catch ex As Exception

            End Try
            ' When the set has no adjacent-day rule, reading the property returns its current or
            ' newly created default with zero separation. That same instance is added to Rules, so
            ' later edits through the binding change the set.
            Try
              Dim rule As RuleBase = _RuleSet.Rules.Where(Function(r) r.RuleNumber = RuleNumberEnum.SongTitleAdjacentDaySeparation).FirstOrDefault
              If rule IsNot Nothing Then
                SongTitleAdjacentDaySeparation = rule
              Else
                _RuleSet.Rules.Add(SongTitleAdjacentDaySeparation)
              End If
              rule = _RuleSet.Rules.Where(Function(r) r.RuleNumber = RuleNumberEnum.SongArtistAdjacentDaySeparation).FirstOrDefault
              If rule IsNot Nothing Then
                SongArtistAdjacentDaySeparation = rule
              Else
                _RuleSet.Rules.Add(SongArtistAdjacentDaySeparation)
              End If
            Catch ex As Exception

            End Try

          End If
          NotifyPropertyChanged("RuleSet")
        End If
      End Set
    End Property

    Private _SchedulePlusFeaturesEnabled As Boolean
    Public Property SchedulePlusFeaturesEnabled As Boolean
      Get
        Return _SchedulePlusFeaturesEnabled
      End Get
      Set(value As Boolean)
        If Not _SchedulePlusFeaturesEnabled.Equals(value) Then
          _SchedulePlusFeaturesEnabled = value

          NotifyPropertyChanged("SchedulePlusFeaturesEnabled")
        End If
      End Set
    End Property

    Private _AdvancedRulesEditorMode As Boolean
    Public Property AdvancedRulesEditorMode As Boolean
      Get
        Return _AdvancedRulesEditorMode
      End Get
      Set(value As Boolean)
        If Not _AdvancedRulesEditorMode.Equals(value) Then
          _AdvancedRulesEditorMode = value

          NotifyPropertyChanged("AdvancedRulesEditorMode")
        End If
      End Set
    End Property

    ''' <summary>
    ''' Lazy default: the getter never returns Nothing. A fresh title rule gets the 2-hour span set
    ''' by SeparationRule's constructor.
    ''' </summary>
    Private _SongTitleSeparation As SeparationRule
    Public Property SongTitleSeparation As SeparationRule
      Get
        If _SongTitleSeparation Is Nothing Then _SongTitleSeparation = New SeparationRule(RuleNumberEnum.SongTitleSeparation)
        Return _SongTitleSeparation
      End Get
      Set(value As SeparationRule)
        ' The same Nothing-or-different test as RuleSet. Equality is decided by
        ' SeparationRule.Equals.
        If _SongTitleSeparation Is Nothing OrElse Not _SongTitleSeparation.Equals(value) Then
          _SongTitleSeparation = value

          NotifyPropertyChanged("SongTitleSeparation")
        End If
      End Set
    End Property
    Private _SongArtistSeparation As SeparationRule
    Public Property SongArtistSeparation As SeparationRule
      Get
        If _SongArtistSeparation Is Nothing Then _SongArtistSeparation = New SeparationRule(RuleNumberEnum.SongArtistSeparation)
        Return _SongArtistSeparation
      End Get
      Set(value As SeparationRule)
        If _SongArtistSeparation Is Nothing OrElse Not _SongArtistSeparation.Equals(value) Then
          _SongArtistSeparation = value

          NotifyPropertyChanged("SongArtistSeparation")
        End If
      End Set
    End Property
    Private _LinkSeparation As SeparationRule
    Public Property LinkSeparation As SeparationRule
      Get
        If _LinkSeparation Is Nothing Then _LinkSeparation = New SeparationRule(RuleNumberEnum.LinkSeparation)
        Return _LinkSeparation
      End Get
      Set(value As SeparationRule)
        If _LinkSeparation Is Nothing OrElse Not _LinkSeparation.Equals(value) Then
          _LinkSeparation = value

          NotifyPropertyChanged("LinkSeparation")
        End If
      End Set
    End Property

    Private _SongTitleAdjacentDaySeparation As SeparationRule
    Public Property SongTitleAdjacentDaySeparation As SeparationRule
      Get
        If _SongTitleAdjacentDaySeparation Is Nothing Then _SongTitleAdjacentDaySeparation = New SeparationRule(RuleNumberEnum.SongTitleAdjacentDaySeparation)
        Return _SongTitleAdjacentDaySeparation
      End Get
      Set(value As SeparationRule)
        If _SongTitleAdjacentDaySeparation Is Nothing OrElse Not _SongTitleAdjacentDaySeparation.Equals(value) Then
          _SongTitleAdjacentDaySeparation = value

          NotifyPropertyChanged("SongTitleAdjacentDaySeparation")
        End If
      End Set
    End Property

    Private _SongArtistAdjacentDaySeparation As SeparationRule
    Public Property SongArtistAdjacentDaySeparation As SeparationRule
      Get
        If _SongArtistAdjacentDaySeparation Is Nothing Then _SongArtistAdjacentDaySeparation = New SeparationRule(RuleNumberEnum.SongArtistAdjacentDaySeparation)
        Return _SongArtistAdjacentDaySeparation
      End Get
      Set(value As SeparationRule)
        If _SongArtistAdjacentDaySeparation Is Nothing OrElse Not _SongArtistAdjacentDaySeparation.Equals(value) Then
          _SongArtistAdjacentDaySeparation = value

          NotifyPropertyChanged("SongArtistAdjacentDaySeparation")
        End If
      End Set
    End Property



    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
      ' Only the override flag is written here. Rule edits already live in the rule objects shared
      ' with RuleSet.Rules.
      If _RuleSet IsNot Nothing Then _RuleSet.OverrideDefaultRules = OverrideRulesRadioButton.IsChecked.Value
      _WindowWatcher.UserClickedOk()
      ' Setting DialogResult closes a window opened with ShowDialog, which then returns True.
      DialogResult = True
    End Sub
    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
      ' This handler leaves DialogResult unset.
      _WindowWatcher.UserClickedCancel()
    End Sub

    Private _ItemType As MyriadItemTypes
    Public Property ItemType As MyriadItemTypes
      Get
        Return _ItemType
      End Get
      Set(value As MyriadItemTypes)
        If Not _ItemType.Equals(value) Then
          _ItemType = value

          NotifyPropertyChanged("ItemType")
        End If
      End Set
    End Property


    ''' <summary>
    ''' Runs only InitializeComponent. Outside callers must use the public constructor.
    ''' </summary>
    Private Sub New()
      InitializeComponent()
    End Sub

    ''' <summary>
    ''' InitializeComponent runs first because the RuleSet setter touches the radio buttons. RuleSet
    ''' is not a parameter, so callers assign it after construction. ItemType and RuleType go
    ''' through their properties and raise change notifications.
    ''' </summary>
    Public Sub New(database As MyriadDatabaseBase, stationId As Integer, itemType As MyriadItemTypes, ruleType As RuleTypeEnum)
      InitializeComponent()
      _MyriadDatabaseBasic = database
      _Stationid = stationId
      Me.ItemType = itemType
      Me.RuleType = ruleType
    End Sub

  End Class

End Namespace
