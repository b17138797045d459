' Passes split payments straight to the SplitPayDB gateway to save one or list a reservation's,
' adding no checks.
Imports WebRes.BO.BusinessObjects
Imports WebRes.DB.Gateway

Public Class SplitPayManager

    Public Shared Function SaveSplitPay(ByVal splitPay As SplitPay) As Boolean
        ' The gateway's result is returned unchanged.
        Return SplitPayDB.AddItem(splitPay)
    End Function

    Public Shared Function GetItemsByReservation(ByVal ReservationNumber As Integer) As SplitPayList
        Return SplitPayDB.GetItemsByReservation(ReservationNumber)
    End Function

End Class
