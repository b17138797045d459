' Returns the stored email list straight from EmailDB.
Imports WebRes.BO.BusinessObjects
Imports WebRes.DB.Gateway

Public Class EmailManager

    Public Shared Function GetEmails() As EmailList
        Return EmailDB.GetItems
    End Function

End Class
