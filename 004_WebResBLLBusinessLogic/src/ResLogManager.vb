' Reads and stores reservation log entries by forwarding each call to DB.Gateway.ResLogDB.
' saveItem always calls AddItem, never an update, and returns the gateway's Boolean as it is.
Imports WebRes.BO.BusinessObjects

Public Class ResLogManager
    Public Shared Function GetItem(ByVal ID As Integer) As ResLog
        Return DB.Gateway.ResLogDB.GetItem(ID)
    End Function

    Public Shared Function GetItems() As ResLogList
        Return DB.Gateway.ResLogDB.GetItems()
    End Function

    Public Shared Function GetItemsByReservation(ByVal ReservationNumber As Integer) As ResLogList
        Return DB.Gateway.ResLogDB.GetItemsByRes(ReservationNumber)
    End Function

    Public Shared Function saveItem(ByVal ResLog As ResLog) As Boolean
        Return DB.Gateway.ResLogDB.AddItem(ResLog)
    End Function
End Class
