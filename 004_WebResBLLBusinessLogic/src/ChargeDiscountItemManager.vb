Imports WebRes.BO.BusinessObjects
Imports WebRes.DB.Gateway
Imports WebRes.Util.Globals

Public Class ChargeDiscountItemManager

    Public Shared Function GetItem(ByVal itemCode As String, ByVal category As ENUMS.CWCategory) As ChargeDiscountItem
        Return ChargeDiscountItemDB.GetItem(itemCode, category)
    End Function

    ''' <summary>
    ''' The item whose Apply column holds applyTo ("Credit", "ResFee", ...), or Nothing.
    ''' </summary>
    Public Shared Function GetItemByApplyTo(ByVal applyTo As String) As ChargeDiscountItem
        Return ChargeDiscountItemDB.GetItemByApplyTo(applyTo)
    End Function

End Class
