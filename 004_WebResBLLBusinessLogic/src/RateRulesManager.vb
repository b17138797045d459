' Shared functions fetch rate rules, either all, one by ID, or lists filtered by type or action,
' passing each argument unchanged to RateRulesDB and returning its result directly.
Imports WebRes.BO.BusinessObjects
Imports WebRes.DB.Gateway

Public Class RateRulesManager

    Shared Function GetRateRulesByType(ruleType As String) As RuleList
        Return RateRulesDB.GetItemsByType(ruleType)
    End Function
    Shared Function GetRateRulesActionContains(Action As String) As RuleList
        Return RateRulesDB.GetItemsActionContains(Action)
    End Function
    Shared Function GetRateRules() As RuleList

        Return RateRulesDB.GetItems
    End Function

    Shared Function GetRateRuleByID(ID As String) As Rule
        Return RateRulesDB.GetItemByID(ID)
    End Function



End Class
