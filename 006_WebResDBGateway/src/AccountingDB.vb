Imports System.Data.Common
Imports WebRes.BO.BusinessObjects
Imports WebRes.DB.Database

''' <summary>
''' Gateway for AccountingTbl: which accounting category each of the program's charge categories
''' (a rental space type, "Camping", "Tax1" to "Tax3", "Misc. Additional") posts to.
''' </summary>
Public Class AccountingDB
    Inherits BaseDB

    ''' <summary>
    ''' A category with no row gets an Accounting with an empty AccountingCategory, never Nothing,
    ''' because the split payment rows are written with whatever category is found.
    ''' </summary>
    Public Shared Function GetItemByCWCategory(ByVal cwCategory As String) As Accounting
        Dim retItem As New Accounting
        Dim dataAccess As New DataAccess
        Using dbReader As DbDataReader = dataAccess.GetReader("AccountingTbl", "CWCategory", cwCategory)
            If dbReader.Read Then retItem.AccountingCategory = GetDbString(dbReader, "AccountingCategory")
        End Using
        Return retItem
    End Function

End Class
