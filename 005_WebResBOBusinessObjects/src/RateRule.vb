''' <summary>
''' Plain data holder for one rate rule with no logic; conditions are kept as a single string, while
''' actions use a typed list.
''' </summary>
Public Class RateRule

    Public Property ID As String
    Public Property Name As String
    Public Property RuleType As String
    Public Property Enabled As Boolean
    Public Property RatePeriod As BusinessObjects.RatePeriod
    Public Property RuleConditions As String
    Public Property RuleActions As BusinessObjects.RuleActionList

End Class
