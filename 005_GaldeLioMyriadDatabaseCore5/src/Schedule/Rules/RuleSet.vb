Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports GaldeLio.MyriadMediaEngineCore5

Namespace Schedule.Rules

    ''' <summary>
    ''' The rules for one item type and attribute (category) number, stored in ScheduleRules under
    ''' StationId, ItemType, SetType, SetReference and AttributeNumber. A set that does not override
    ''' the default rules is stored as no rows at all.
    ''' </summary>
    Public Class RuleSet
        Implements INotifyPropertyChanged

        Public Enum SetTypeEnum
            <Description("Standard")> Standard = 0
            <Description("Station")> StationRules = 1
            <Description("Clock category")> ClockCategory = 2
            <Description("Category default")> CategoryDefault = 3
            <Description("Legacy category default")> LegacyCategoryDefault = 4
            <Description("Legacy station default")> LegacyStationDefault = 5
            <Description("Clock item")> ClockItemRules = 6
            <Description("Cart")> Cart = 7
            <Description("Media wall")> MediaWall = 8
        End Enum

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

        Public Sub New()
        End Sub

        Public Sub New(itemType As MyriadItemTypes, setType As SetTypeEnum, setReference As Integer, attributeNumber As Integer)
            Me.ItemType = itemType
            Me.SetType = setType
            Me.SetReference = setReference
            Me.AttributeNumber = attributeNumber
        End Sub

        Public Property ItemType As MyriadItemTypes
        Public Property SetType As SetTypeEnum
        Public Property SetReference As Integer
        Public Property AttributeNumber As Integer

        Private _OverrideDefaultRules As Boolean
        ''' <summary>True when these rules replace the default rules rather than inheriting them.</summary>
        Public Property OverrideDefaultRules As Boolean
            Get
                Return _OverrideDefaultRules
            End Get
            Set(value As Boolean)
                If Not _OverrideDefaultRules.Equals(value) Then
                    _OverrideDefaultRules = value
                    NotifyPropertyChanged("OverrideDefaultRules")
                End If
            End Set
        End Property

        Public ReadOnly Property Rules As New ObservableCollection(Of RuleBase)

        ''' <summary>The first rule with this number, or Nothing.</summary>
        Public Function GetRule(ruleNumber As RuleBase.RuleNumberEnum) As RuleBase
            Return Rules.FirstOrDefault(Function(r) r IsNot Nothing AndAlso r.RuleNumber = ruleNumber)
        End Function

        ''' <summary>
        ''' Adds, with its default settings, every rule the item type offers that the set lacks. Rules
        ''' that need schedule-plus features are added only when they are enabled. Songs take the
        ''' rules offered for hybrid songs.
        ''' </summary>
        Public Sub EnsureHasAllRules(schedulePlusFeaturesEnabled As Boolean)
            Dim offeredFor As MyriadItemTypes = If(ItemType = MyriadItemTypes.Song, MyriadItemTypes.DT_HybridSong, ItemType)
            For Each available In AvailableRules.GetAvailableRules(offeredFor, schedulePlusFeaturesEnabled).Where(Function(a) a.IsEnabled)
                If GetRule(available.RuleNumber) Is Nothing Then
                    Dim newRule = AvailableRules.GetNewRule(available)
                    If newRule IsNot Nothing Then Rules.Add(newRule)
                End If
            Next
            SortRules()
        End Sub

        ''' <summary>Replaces the rules by the default rules of the item type.</summary>
        Public Sub SetToDefaults(itemType As MyriadItemTypes, Optional schedulePlusFeaturesEnabled As Boolean = False)
            Me.ItemType = itemType
            Rules.Clear()
            EnsureHasAllRules(schedulePlusFeaturesEnabled)
        End Sub

        ''' <summary>Orders the rules by rule number, the order in which they are offered.</summary>
        Public Sub SortRules()
            Dim sorted = Rules.OrderBy(Function(r) r.RuleNumber).ToList
            For index = 0 To sorted.Count - 1
                Dim current = Rules.IndexOf(sorted(index))
                If current <> index Then Rules.Move(current, index)
            Next
        End Sub

        ''' <summary>A copy with copies of every rule, so editing one set never changes the other.</summary>
        Public Function GetCopy() As RuleSet
            Dim copy As New RuleSet(ItemType, SetType, SetReference, AttributeNumber) With {.OverrideDefaultRules = OverrideDefaultRules}
            For Each rule In Rules
                copy.Rules.Add(rule.GetCopy)
            Next
            Return copy
        End Function

    End Class

End Namespace
