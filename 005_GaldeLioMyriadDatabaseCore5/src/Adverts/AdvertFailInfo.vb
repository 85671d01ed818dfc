' Holds an optional failed rule number and up to two related integer identifiers.
Imports GaldeLio.MyriadDatabaseCore5.Schedule.Rules.RuleBase
Namespace Adverts
Friend Class AdvertFailInfo
    Public FailReason As RuleNumberEnum?
    Public RelatedId1 As Integer?
    Public RelatedId2 As Integer?

    Public Sub New()
    End Sub

End Class
End Namespace
