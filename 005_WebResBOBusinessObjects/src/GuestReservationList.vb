''' <summary>
''' A list of GuestReservation objects that also carries a Guest and a Result string alongside them.
''' </summary>
Public Class GuestReservationList
    Inherits List(Of GuestReservation)
    Property Guest As Guest
    Property Result As String
End Class
