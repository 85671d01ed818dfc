Imports System.ComponentModel
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Logging
Imports GaldeLio.Common5.Messaging
Imports GaldeLio.Common5.OnAir
Imports GaldeLio.Common5.Storage
Imports GaldeLio.Common5.SystemCore
Imports GaldeLio.HardwareServiceCore5
Imports GaldeLio.Messages5.MediaEngine
Imports GaldeLio.Messages5.MediaEngine.Scheduling
Imports GaldeLio.MyriadDatabaseCore5.Schedule

Namespace Schedule
Partial Public Class Scheduler
  Implements INotifyPropertyChanged

#Region "Song hierarchy loading"

  Friend Async Function GetActiveStationRulesAsync(clock As Clock) As Task(Of Rules.StationRules)
    ' A null clock or a negative reference gives the default rules uncached, while a reference of
    ' zero carries on below.
    If clock Is Nothing OrElse clock.StationRulesReference < 0 Then
      'The clock has no rules
      Return _DefaultStationRules
    End If

    'Rules already resolved for this clock are cached so they are not re-loaded for every clock
    Dim cachedRules As Rules.StationRules = Nothing  'Find rules previously loaded for this clock
    ' Clocks whose reference is zero or negative are never cached, so their rules are resolved
    ' again on every call.
    If clock.ClockReference > 0 AndAlso _PerClockStationRulesCache.TryGetValue(clock.ClockReference, cachedRules) Then
      Return cachedRules
    End If

    'Figure out ar what level we want our rules
    If clock.Settings.OverrideStationRules Then
      'Override default rules:
      Dim rulesReference = clock.StationRulesReference
      ' A zero or negative reference falls back to the default rules' reference; with no default
      ' rules the original reference is read as is.
      If rulesReference <= 0 AndAlso _DefaultStationRules IsNot Nothing Then
        rulesReference = _DefaultStationRules.RulesReference
      End If

      'Get the rules for this clock
      Dim rules As Rules.StationRules = Await _Storage.ReadStationRulesAsync(rulesReference, True)
      If rules Is Nothing Then
        ' A missing rule set is replaced by new station rules, so the customisation below always
        ' has an object to work on.
        rules = _Storage.GetNewStationRules(_StationId, IsSchedulePlusEnabled, False)
      End If

      'Customize them for this clock
      With rules
        ' This renames the object returned by storage; the per-clock cache keeps later calls for
        ' this clock from appending again.
        .RulesName &= String.Format(" (Custom for Clock:'{0}')", clock.ClockName)
        'Note that this next section ONLY works because the UI doesn't let you delete or add any rule sets; otherwise the collections would need to be copied
        With .Settings
          For Each defaultWeighting In clock.Settings.SongCategoryWeightings
            Dim uiCriteria As Rules.PerAttributeCriteria = Nothing
            ' Existing category criteria get the clock's weighting in place, and categories
            ' unknown to the rule set are added.
            If .SongCategoryCriteria.TryGetValue(defaultWeighting.ItemCategory, uiCriteria) Then
              uiCriteria.Weighting = defaultWeighting.Weighting
            Else
              'This is new!
              .SongCategoryCriteria.Add(defaultWeighting.ItemCategory, New Rules.PerAttributeCriteria(defaultWeighting))
            End If
          Next
          For Each defaultWeighting In clock.Settings.LinkCategoryWeightings
            Dim uiCriteria As Rules.PerAttributeCriteria = Nothing
            If .LinkCategoryCriteria.TryGetValue(defaultWeighting.ItemCategory, uiCriteria) Then
              uiCriteria.Weighting = defaultWeighting.Weighting
            Else
              'This is new!
              .LinkCategoryCriteria.Add(defaultWeighting.ItemCategory, New Rules.PerAttributeCriteria(defaultWeighting))
            End If
          Next

        End With

        'Now overwrite the song rules:
        For Each uiRuleSet In rules.SongCategoriesRuleSet.Values
          'There should be exactly one!
          Dim defaultRuleSet As Rules.RuleSet = Nothing
          If clock.SongCategoryRules.TryGetValue(uiRuleSet.AttributeNumber, defaultRuleSet) Then
            If defaultRuleSet.OverrideDefaultRules Then
              For Each defaultRule In defaultRuleSet.Rules
                ' Rules are matched on RuleNumber, so after this at most one rule of each clock
                ' rule's number is kept.
                Dim clonedRules As List(Of Rules.RuleBase) = uiRuleSet.Rules.Where(Function(rule) rule.RuleNumber = defaultRule.RuleNumber).ToList
                ' The clock's own rule instance is added here.
                If clonedRules.Count = 0 Then
                  'This is new, so add it
                  uiRuleSet.Rules.Add(defaultRule)
                Else
                  clonedRules.First.SetSettings(defaultRule.GetSettings)
                  clonedRules.First.IsBreakable = defaultRule.IsBreakable
                  'Delete all the others (earlier this one was assumed to carry all the info needed)
                  For Each del In clonedRules.Skip(1)
                    ' Removing while looping is allowed because clonedRules is a separate list
                    ' built by ToList.
                    uiRuleSet.Rules.Remove(del)
                  Next
                End If  'IF we already have a rule set corresponding to this one?
              Next  'Each rule in the rule set in the clock
              ' Adds and removes can change rule order, so the set is re-sorted.
              uiRuleSet.SortRules()
            End If  'IF we override the default rules?
          End If  'IF there is a rule set for this category
        Next  '(Next song category rule")
        '...and also, the calculation category rules:
        For Each uiRuleSet In rules.LinkCategoriesRuleSet.Values
          'There should be exactly one!
          Dim defaultRuleSet As Rules.RuleSet = Nothing
          If clock.LinkCategoryRules.TryGetValue(uiRuleSet.AttributeNumber, defaultRuleSet) Then
            If defaultRuleSet.OverrideDefaultRules Then
              For Each defaultRule In defaultRuleSet.Rules
                Dim clonedRules As List(Of Rules.RuleBase) = uiRuleSet.Rules.Where(Function(rule) rule.RuleNumber = defaultRule.RuleNumber).ToList
                If clonedRules.Count = 0 Then
                  'This is new, so add it
                  uiRuleSet.Rules.Add(defaultRule)
                Else
                  clonedRules.First.SetSettings(defaultRule.GetSettings)
                  clonedRules.First.IsBreakable = defaultRule.IsBreakable
                  'Delete all the others (earlier this one was assumed to carry all the info needed)
                  For Each del In clonedRules.Skip(1)
                    uiRuleSet.Rules.Remove(del)
                  Next
                End If  'IF we already have a rule set corresponding to this one?
              Next  'Each rule in the rule set in the clock
              uiRuleSet.SortRules()
            End If  'IF we override the default rules?
          End If  'IF there is a rule set for this category
        Next  '(Next link category rule")
      End With

      If clock.ClockReference > 0 Then
        'Cache these rules, as they are unique to this clock and may be reused
        _PerClockStationRulesCache(clock.ClockReference) = rules
      End If
      Return rules

    Else  'NOT override the default rules...
      'Keep track of the per-station rules already loaded from storage; reload only if needed.
      Dim stationRules As Rules.StationRules = Nothing
      If Not _StationRulesCache.TryGetValue(clock.StationRulesReference, stationRules) Then
        'Look up the specified rules, only if this clock has some rules:
        If clock.StationRulesReference > 0 Then
          ' Only positive references are read; zero goes to the default rules.
          stationRules = Await _Storage.ReadStationRulesAsync(clock.StationRulesReference, True)
        End If
        If stationRules IsNot Nothing Then
          _StationRulesCache.Add(stationRules.RulesReference, stationRules)
        Else
          ' Default rules are not put in the station cache, so unread references miss it each
          ' time.
          stationRules = _DefaultStationRules
        End If
      End If
      If clock.ClockReference > 0 Then
        'Cache these rules for the next time we use them so we no longer have other entries pointing to them
        _PerClockStationRulesCache.Add(clock.ClockReference, stationRules)
      End If
      Return stationRules
    End If  'IF we're overriding our default rules?
  End Function

#End Region

End Class
End Namespace
