Imports WebRes.BO.BusinessObjects
Imports WebRes.Util

Public Class RulesManager
    Public Shared Function GetRateRulesByType(ByVal ruleType As String) As RuleList
        Return DB.Gateway.RulesDB.GetItemsByType(ruleType)
    End Function

    Public Shared Function GetRateRulesActionContains(ByVal Action As String) As RuleList
        Return DB.Gateway.RulesDB.GetItemsActionContains(Action)
    End Function

    Public Shared Function GetRateRules() As RuleList
        Return DB.Gateway.RulesDB.GetItems()
    End Function

    Public Shared Function GetRateRuleByID(ByVal ID As String) As Rule
        Return DB.Gateway.RulesDB.GetItemByID(ID)
    End Function
End Class
