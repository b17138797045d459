Imports WebRes.BO.BusinessObjects
Imports WebRes.DB.Gateway

Public Class CheckInReceiptManager

    Public Shared Function GetReceipt(ByVal receiptNumber As Integer) As CheckInReceipt
        Return CheckInReceiptDB.GetItemByID(receiptNumber)
    End Function

    ''' <summary>
    ''' The reservation's receipt with the highest receipt number; a new, unsaved one for the
    ''' reservation when none is stored (a check-in through the guest app stores none).
    ''' </summary>
    Public Shared Function GetLastReceipt(ByVal reservationNumber As Integer) As CheckInReceipt
        Return If(CheckInReceiptDB.GetLastItemByReservation(reservationNumber), New CheckInReceipt With {.ReservationNumber = reservationNumber})
    End Function

End Class
