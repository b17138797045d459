' Stores a WebResLog entry through WebResLogDB.AddItem and returns that call's Boolean result.
Imports WebRes.BO.BusinessObjects
Imports WebRes.DB.Gateway

Public Class WebResLogManager

    Public Shared Function SaveItem(ByVal webResLog As WebResLog) As Boolean
        Return WebResLogDB.AddItem(webResLog)
    End Function

End Class
