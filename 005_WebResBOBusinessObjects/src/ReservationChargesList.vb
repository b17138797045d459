''' <summary>
''' A list of ReservationCharges with no behavior beyond List(Of ReservationCharges).
''' </summary>
Public Class ReservationChargesList
    Inherits List(Of ReservationCharges)
    Public Sub New()

    End Sub
End Class
