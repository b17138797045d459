' Fetches archived guest history records for one guest ID from GuestHistoryArchiveDB.
Imports WebRes.DB.Gateway
Imports WebRes.BO.BusinessObjects

Public Class GuestHistoryArchiveManager

    Public Shared Function GetItemsByGuest(ByVal GuestID As Integer) As GuestHistoryArchiveList
        Return GuestHistoryArchiveDB.GetItemsByGuestID(GuestID)
    End Function

End Class
