' Forwards rate rule queries to DB.Gateway.RateRulesDB: by rule type, by action text, all rules,
' or one rule by an ID taken as a String. Results pass through unchanged.
Imports WebRes.BO.BusinessObjects
Imports WebRes.Util

Public Class RulesManager
    Public Shared Function GetRateRulesByType(ByVal ruleType As String) As RuleList
        Return DB.Gateway.RateRulesDB.GetItemsByType(ruleType)
    End Function

    Public Shared Function GetRateRulesActionContains(ByVal Action As String) As RuleList
        Return DB.Gateway.RateRulesDB.GetItemsActionContains(Action)
    End Function

    Public Shared Function GetRateRules() As RuleList
        Return DB.Gateway.RateRulesDB.GetItems()
    End Function

    Public Shared Function GetRateRuleByID(ByVal ID As String) As Rule
        Return DB.Gateway.RateRulesDB.GetItemByID(ID)
    End Function
End Class
