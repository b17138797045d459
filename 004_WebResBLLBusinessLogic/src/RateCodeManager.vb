' Retrieves rate codes from RateCodeDB: all of them through a shared call, or one by ID through an
' instance method.
Imports WebRes.DB.Gateway
Imports WebRes.BO.BusinessObjects

Public Class RateCodeManager

#Region " Methods "

    Public Shared Function GetItems() As RateCodeList
        Return RateCodeDB.GetItems
    End Function

    Public Function GetItem(ByVal ID As String) As RateCode
        Return RateCodeDB.GetItem(ID)
    End Function

#End Region

End Class
