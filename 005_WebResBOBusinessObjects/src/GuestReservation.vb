''' <summary>
''' Carries one reservation's dates, party size, site, amounts, status, rig details, last payment
''' and guest names. Both constructors set ReservationNumber to -1 and Status and the three name
''' strings to empty. The second then overwrites Status with its argument, so passing Nothing leaves
''' Status as Nothing.
''' </summary>
Public Class GuestReservation
    Sub New()
        ReservationNumber = -1
        Status = ""
        LastName = ""
        FirstName = ""
        GroupName = ""
    End Sub
    Sub New(status As String)
        ReservationNumber = -1
        Me.Status = ""
        LastName = ""
        FirstName = ""
        GroupName = ""
        Me.Status = status
    End Sub

    Property ReservationNumber As Integer
    Property CheckIn As String
    Property CheckOut As String
    Property Adults As Integer
    Property Children As Integer
    Property SpaceType As String
    Property SpaceNumber As String
    Property AmountPaid As Single
    Property AmountOwed As Single
    Property Status As String

    Property RigType As String
    Property RigLength As Integer
    Property RigWidth As Integer
    Property NumPets As Integer
    Property LastPayment As Credit

    Property LastName As String
    Property FirstName As String
    Property GroupName As String
End Class
