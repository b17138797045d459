''' <summary>
''' Tells whether a guest is checked in, with the check-in and check-out dates kept as text.
''' </summary>
Public Class GuestStatus
    Property CheckedIn As Boolean
    Property CheckInDate As String
    Property CheckOutDate As String
End Class
