Imports GaldeLio.MyriadDatabaseCore5.Schedule.Rules.RuleBase

Namespace Adverts
''' <summary>
''' The rule numbers AdvertScheduler gives the adverts it turns away (stored in
''' ScheduledRejectedItems.RuleNumber); advert rules count from 100000, below the link (300000)
''' and song (700000) rules.
''' </summary>
Friend Module AdvertRuleNumbers
    ''' <summary>The hour asks for the advert but has no unscheduled break.</summary>
    Friend Const AdvertNoBreakInHour As RuleNumberEnum = CType(100001, RuleNumberEnum)
    ''' <summary>The break already holds the advert, and its lines do not allow it twice.</summary>
    Friend Const AdvertCollision As RuleNumberEnum = CType(100002, RuleNumberEnum)
    ''' <summary>The break holds an advert of the same advertiser, and the lines do not allow it.</summary>
    Friend Const AdvertContactCollision As RuleNumberEnum = CType(100003, RuleNumberEnum)
    ''' <summary>The break would hold more items than the station allows.</summary>
    Friend Const AdvertMaxItemsInBreak As RuleNumberEnum = CType(100004, RuleNumberEnum)
    ''' <summary>The break would run longer than the station allows.</summary>
    Friend Const AdvertMaxBreakDuration As RuleNumberEnum = CType(100005, RuleNumberEnum)
End Module
End Namespace
