' Stores a split payment by adding it through the gateway and returning the gateway's Boolean.
Imports WebRes.Util
Imports WebRes.BO.BusinessObjects

Public Class SplitPayManger
    Public Shared Function SaveSplitPay(ByVal splitPay As BO.BusinessObjects.SplitPay) As Boolean
        Return DB.Gateway.SplitPayDB.AddItem(splitPay)
    End Function
End Class
