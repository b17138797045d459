Imports WebRes.BO.BusinessObjects
Imports WebRes.DB.Gateway

Public Class AccountingManager

    ''' <summary>
    ''' The accounting category that payments for a category (a site type, "Camping", "Tax1" to
    ''' "Tax3", "Misc. Additional") are posted to.
    ''' </summary>
    Public Shared Function GetItemByCWCategory(ByVal cwCategory As String) As Accounting
        Return AccountingDB.GetItemByCWCategory(cwCategory)
    End Function

End Class
