' Returns the single rental space setup record read by the gateway.
Imports WebRes.BO.BusinessObjects

Public Class RentalSpaceSetupManager
    Public Shared Function GetRentalSpaceSetup() As RentalSpaceSetup
        Return DB.Gateway.RentalSpaceSetupDB.GetItem()
    End Function
End Class
