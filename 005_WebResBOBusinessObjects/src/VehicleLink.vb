''' <summary>
''' Pairs a reservation number with a vehicle ID and nothing more.
''' </summary>
Public Class VehicleLink
    Public Property ReservationNumber As Integer
    Public Property VehicleID As Integer
End Class
