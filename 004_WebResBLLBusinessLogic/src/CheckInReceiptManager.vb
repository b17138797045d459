Imports WebRes.BO.BusinessObjects
Imports WebRes.DB.Gateway

Public Class CheckInReceiptManager

    Public Shared Function GetReceipt(ByVal receiptNumber As Integer) As CheckInReceipt
        Return CheckInReceiptDB.GetItemByID(receiptNumber)
    End Function

    ''' <summary>
    ''' The reservation's receipt with the highest receipt number, or Nothing.
    ''' </summary>
    Public Shared Function GetLastReceipt(ByVal reservationNumber As Integer) As CheckInReceipt
        Return CheckInReceiptDB.GetLastItemByReservation(reservationNumber)
    End Function

End Class
