' Declares a reporting manager class that holds no members.
Imports WebRes.BO.BusinessObjects

Public Class ReportManager
End Class
