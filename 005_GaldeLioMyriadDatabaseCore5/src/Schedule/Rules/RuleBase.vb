Imports GaldeLio.Common5
Imports System.ComponentModel
Imports System.Runtime.Serialization

Namespace Schedule.Rules

    ''' <summary>
    ''' A scheduling rule held in a <see cref="RuleSet"/>. Each kind of rule keeps its own settings,
    ''' stored as the JSON text of the ScheduleRules.Settings column.
    ''' </summary>
    <DataContract>
    Public MustInherit Class RuleBase
        Implements INotifyPropertyChanged

        ''' <summary>
        ''' Rule numbers are stored in ScheduleRules.RuleNumber. Link rules start at 300000 and song
        ''' rules at 700000; for the attribute rules the hundreds give the attribute type
        ''' ((number Mod 10000) \ 100, Tag = 99), 12 marks a min/max rule and 20 a follow rule.
        ''' </summary>
        Public Enum RuleNumberEnum
            <Description("No rules")> NoRules = 0

            <Description("Link separation")> LinkSeparation = 300001
            <Description("Link category min/max")> LinkCategoryMinMaxSep = 300112
            <Description("Link type min/max")> LinkTypeMinMaxSep = 300212
            <Description("Link type follow")> LinkTypeFollow = 300220
            <Description("Link gender min/max")> LinkGenderMinMaxSep = 300312
            <Description("Link gender follow")> LinkGenderFollow = 300320
            <Description("Link era min/max")> LinkEraMinMaxSep = 300412
            <Description("Link era follow")> LinkEraFollow = 300420
            <Description("Link tag maximum")> LinkTagMax = 309912

            <Description("Song separation")> SongSeparation = 700001
            <Description("Song title separation")> SongTitleSeparation = 700002
            <Description("Song title separation on adjacent days")> SongTitleAdjacentDaySeparation = 700003
            <Description("Artist separation")> SongArtistSeparation = 700004
            <Description("Artist separation on adjacent days")> SongArtistAdjacentDaySeparation = 700005
            <Description("Artist group separation")> SongArtistGroupSeparation = 700006
            <Description("Artist group separation on adjacent days")> SongArtistGroupAdjacentDaySeparation = 700007
            <Description("Album separation")> SongAlbumSeparation = 700008
            <Description("Song category min/max")> SongCategoryMinMaxSep = 700112
            <Description("Song type min/max")> SongTypeMinMaxSep = 700212
            <Description("Song type follow")> SongTypeFollow = 700220
            <Description("Song gender min/max")> SongGenderMinMaxSep = 700312
            <Description("Song gender follow")> SongGenderFollow = 700320
            <Description("Song era min/max")> SongEraMinMaxSep = 700412
            <Description("Song era follow")> SongEraFollow = 700420
            <Description("Song tag maximum")> SongTagMax = 709912
        End Enum

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

        Public MustOverride Property RuleNumber As RuleNumberEnum
        Public MustOverride ReadOnly Property RuleName As String
        Public MustOverride ReadOnly Property Summary As String

        ''' <summary>Loads the rule's own settings from their JSON text.</summary>
        Public MustOverride Sub SetSettings(value As String)
        ''' <summary>The rule's own settings as JSON text.</summary>
        Public MustOverride Function GetSettings() As String
        Public MustOverride Function GetCopy() As RuleBase

        Private _IsBreakable As Boolean
        ''' <summary>
        ''' A breakable rule may be given up, one rule at a time, when no item passes every rule; an
        ''' unbreakable one rejects the item outright.
        ''' </summary>
        <DataMember>
        Public Property IsBreakable As Boolean
            Get
                Return _IsBreakable
            End Get
            Set(value As Boolean)
                If Not _IsBreakable.Equals(value) Then
                    _IsBreakable = value
                    NotifyPropertyChanged("IsBreakable")
                End If
            End Set
        End Property

        Public Overrides Function ToString() As String
            Return $"{RuleName}{If(String.IsNullOrEmpty(Summary), "", $" ({Summary})")}{If(IsBreakable, " [breakable]", "")}"
        End Function

    End Class

End Namespace
