''' <summary>
''' One archived stay, giving the guest ID, check-in and check-out dates, site number and
''' reservation number.
''' </summary>
Public Class GuestHistoryArchive
    Property GuestID As Integer
    Property CheckIn As Date
    Property CheckOut As Date
    Property SiteNumber As String
    Property ReservationNumber As Integer
End Class
