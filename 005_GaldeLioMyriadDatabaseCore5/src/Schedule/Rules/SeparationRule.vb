' A schedule rule that keeps matching items apart by a time span. The rule number picks both the
' default span in the constructor and the caption text. The span lives in a nested
' SeparationSettings object, which is serialized to JSON for storage and for copying. Changes to
' the span are reported upward as a Summary change through the WithEvents handler.
Imports System.ComponentModel
Imports System.Runtime.Serialization

Namespace Schedule.Rules

  <DataContract>
  Public Class SeparationRule
    Inherits RuleBase

    ''' <summary>
    ''' Backing store for the RuleNumber override.
    ''' </summary>
    Private _RuleNumber As RuleNumberEnum
    Public Overrides ReadOnly Property RuleName As String
      Get
        Return EnumDescription(RuleNumber)
      End Get
    End Property

    ''' <summary>
    ''' The rule number picks the default span, written as TimeSpan(days, hours, minutes, seconds).
    ''' For example, SongArtistSeparation gives 1 hour, while link and adjacent-day rules give zero.
    ''' Numbers not listed keep the 2-hour default from SeparationSettings.
    ''' </summary>
    Public Sub New(separationRuleNumber As RuleNumberEnum)
      MyBase.New()
      Me.RuleNumber = separationRuleNumber
      Select Case separationRuleNumber
        Case RuleNumberEnum.SongSeparation
          Settings.Separation = New TimeSpan(0, 2, 0, 0)
        Case RuleNumberEnum.SongTitleSeparation
          Settings.Separation = New TimeSpan(0, 2, 0, 0)
        Case RuleNumberEnum.SongTitleAdjacentDaySeparation
          Settings.Separation = New TimeSpan(0, 0, 0, 0)
        Case RuleNumberEnum.SongArtistSeparation
          Settings.Separation = New TimeSpan(0, 1, 0, 0)
        Case RuleNumberEnum.SongArtistAdjacentDaySeparation
          Settings.Separation = New TimeSpan(0, 0, 0, 0)
        Case RuleNumberEnum.SongAlbumSeparation
          Settings.Separation = New TimeSpan(0, 2, 0, 0)
        Case RuleNumberEnum.LinkSeparation
          Settings.Separation = New TimeSpan(0, 0, 0, 0)
        Case RuleNumberEnum.SongArtistGroupSeparation
          Settings.Separation = New TimeSpan(0, 1, 0, 0)
        Case RuleNumberEnum.SongArtistGroupAdjacentDaySeparation
          Settings.Separation = New TimeSpan(0, 0, 0, 0)
      End Select
    End Sub

    ''' <summary>
    ''' Uses the given span instead of the per-number default.
    ''' </summary>
    Public Sub New(separationRuleNumber As RuleNumberEnum, separation As TimeSpan)
      MyBase.New()
      Me.RuleNumber = separationRuleNumber
      Settings.Separation = separation
    End Sub

    ''' <summary>
    ''' Leaves RuleNumber at the enum's zero value. Settings reads as 2 hours once it is created.
    ''' </summary>
    Public Sub New()
      MyBase.New()
    End Sub

    Public Overrides Property RuleNumber As RuleNumberEnum
      Get
        Return _RuleNumber
      End Get
      Set(value As RuleNumberEnum)
        _RuleNumber = value
      End Set
    End Property

    ''' <summary>
    ''' TimeSpan.ToString gives "hh:mm:ss", for example "02:00:00" for 2 hours, and adds a "d."
    ''' prefix when the span exceeds a day.
    ''' </summary>
    Public Overrides ReadOnly Property Summary As String
      Get
        Return $"{Settings.Separation.ToString()}"
      End Get
    End Property

    ''' <summary>
    ''' Unlisted rule numbers fall back to the enum description, the same text RuleName returns.
    ''' </summary>
    Public ReadOnly Property SettingCaption As String
      Get
        Select Case Me.RuleNumber
          Case RuleNumberEnum.SongSeparation
            Return "Prevent the same Song scheduling to play within"
          Case RuleNumberEnum.SongTitleSeparation
            Return "Prevent Songs with the same Title scheduling to play within"
          Case RuleNumberEnum.SongTitleAdjacentDaySeparation
            Return "Prevent Song Title from scheduling on previous or next day within"
          Case RuleNumberEnum.SongArtistSeparation
            Return "Prevent Songs by the same Artist scheduling to play within"
          Case RuleNumberEnum.SongArtistAdjacentDaySeparation
            Return "Prevent Songs by Artist from scheduling on previous or next day within"
          Case RuleNumberEnum.SongArtistGroupSeparation
            Return "Prevent Songs by Artists in the same Group scheduling to play within"
          Case RuleNumberEnum.SongArtistGroupAdjacentDaySeparation
            Return "Prevent Songs by Artists in the same Group from scheduling on previous or next day within"

          Case RuleNumberEnum.SongAlbumSeparation
            Return "Prevent Songs from the same Album scheduling to play within"
          Case RuleNumberEnum.LinkSeparation
            Return "Prevent the same Link scheduling to play within"
          Case Else
            Return EnumDescription(RuleNumber)
        End Select
      End Get
    End Property

    ''' <summary>
    ''' Because the field is WithEvents, assigning a new object moves the PropertyChanged handler
    ''' onto it.
    ''' </summary>
    Private WithEvents _Settings As SeparationSettings
    ''' <summary>
    ''' In this class only Settings carries a DataMember attribute.
    ''' </summary>
    <DataMember>
    Public Property Settings As SeparationSettings
      Get
        If _Settings Is Nothing Then _Settings = New SeparationSettings
        Return _Settings
      End Get
      Set(value As SeparationSettings)
        If _Settings Is Nothing OrElse Not _Settings.Equals(value) Then
          _Settings = value
          NotifyPropertyChanged("Settings")
        End If
      End Set
    End Property

    ''' <summary>
    ''' Summary is derived from Separation, so a span change must refresh it. Replacing the whole
    ''' Settings object raises only "Settings".
    ''' </summary>
    Private Sub _Settings_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _Settings.PropertyChanged
      NotifyPropertyChanged("Summary")
    End Sub

    ''' <summary>
    ''' Malformed JSON is swallowed, and the JSON literal null yields Nothing. In both cases the
    ''' current settings are left unchanged.
    ''' </summary>
    Public Overrides Sub SetSettings(value As String)
      Try
        Dim theseSettings As SeparationSettings = Newtonsoft.Json.JsonConvert.DeserializeObject(Of SeparationSettings)(value)
        If theseSettings IsNot Nothing Then Settings = theseSettings
      Catch ex As Exception

      End Try
    End Sub

    Public Overrides Function GetSettings() As String
      Return Newtonsoft.Json.JsonConvert.SerializeObject(Settings)
    End Function

    ''' <summary>
    ''' The constructor first applies the rule number's default span, and then the JSON round trip
    ''' overwrites it. The copy therefore gets its own SeparationSettings object, not a shared one.
    ''' Of the base members, only IsBreakable is carried over.
    ''' </summary>
    Public Overrides Function GetCopy() As RuleBase
      Dim newRule As New SeparationRule(RuleNumber)
      newRule.IsBreakable = MyBase.IsBreakable
      newRule.SetSettings(GetSettings)
      Return newRule
    End Function

    ''' <summary>
    ''' Newtonsoft serializes the public Separation property, which is the only state GetSettings
    ''' stores.
    ''' </summary>
    Public Class SeparationSettings
      Implements INotifyPropertyChanged

      ''' <summary>
      ''' Writing the field directly avoids raising PropertyChanged during construction.
      ''' </summary>
      Public Sub New()
        _Separation = New TimeSpan(0, 2, 0, 0)
      End Sub

      Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
      Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
      End Sub

      Private _Separation As TimeSpan
      Public Property Separation As TimeSpan
        Get
          Return _Separation
        End Get
        Set(value As TimeSpan)
          If Not _Separation.Equals(value) Then
            _Separation = value
            NotifyPropertyChanged("Separation")
          End If
        End Set
      End Property
    End Class
  End Class

End Namespace
