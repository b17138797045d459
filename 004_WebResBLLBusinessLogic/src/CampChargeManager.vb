Imports WebRes.BO.BusinessObjects
Imports WebRes.DB.Gateway

''' <summary>
''' The charge lines of a stay (CampChargesTbl): made from the cost rows that CostManager.GetCosts
''' prices, stored, read back and totalled per reservation.
''' </summary>
Public Class CampChargeManager

    ''' <summary>
    ''' Never Nothing: a reservation without charges gives an empty list.
    ''' </summary>
    Public Shared Function GetChargesByReservation(ByVal reservationNumber As Integer) As CampChargeList
        Return CampChargeDB.GetItemsByReservation(reservationNumber)
    End Function

    ''' <summary>
    ''' One charge line per cost row, in the same order and billed to the row's billing reservation.
    ''' The rows follow each other through the stay, so a line's ChargeDate is checkIn plus the
    ''' nights of the rows before it ("Weekly" rows count their weeks, other rows their nights). Tax
    ''' rows (no date range, day count 0) are dated checkIn and carry their tax's ID (Tax1..Tax3)
    ''' as RateCode instead of its name.
    ''' </summary>
    Public Shared Function GetCampCharges(ByVal costList As CostObjectList, ByVal checkIn As Date) As CampChargeList
        Dim charges As New CampChargeList
        Dim taxes As TaxList = CostManager.GetTaxes(checkIn)
        Dim nights As Integer = 0

        For Each cost As CostObject In costList
            Dim dayCount As Integer = CInt(Val(cost.DayCount))
            Dim charge As New CampCharge
            charge.ReservationNumber = cost.BillingReservationNumber
            charge.ChargeDate = checkIn.Date.AddDays(nights)
            charge.RateCode = cost.LastCode
            charge.Rate = cost.SiteCost
            charge.Subtotal = cost.DayCost
            charge.ExtraAdults = cost.ExtraAdults
            charge.ExtraAdultCharge = cost.ExtraAdultCost
            charge.ExtraChildren = cost.ExtraChildren
            charge.ExtraChildCharge = cost.ExtraChildrenCost
            charge.Pets = cost.PetCharges
            charge.DateRange = cost.DateRange
            charge.SiteNum = cost.SiteNumber
            charge.StayLength = dayCount
            charge.DisplayLineID = charges.Count + 1

            If String.IsNullOrEmpty(cost.DateRange) AndAlso dayCount = 0 Then
                charge.ChargeDate = checkIn.Date
                For Each t As Tax In taxes
                    If t.Name = cost.LastCode Then
                        charge.RateCode = t.ID
                        Exit For
                    End If
                Next
            ElseIf cost.LastCode.StartsWith("Weekly") AndAlso Not cost.LastCode.StartsWith("Weekly Pro-Rate") Then
                nights += dayCount * 7
            Else
                nights += dayCount
            End If
            charges.Add(charge)
        Next

        Return charges
    End Function

    ''' <summary>
    ''' Every line is checked before any is stored; the lines are stored all or none.
    ''' </summary>
    Public Shared Function Save(ByVal charges As CampChargeList) As Boolean
        For Each charge As CampCharge In charges
            Validate(charge)
        Next
        CampChargeDB.AddItems(charges)
        Return True
    End Function

    Public Shared Sub Delete(ByVal reservationNumber As Integer)
        CampChargeDB.DeleteItems(reservationNumber)
    End Sub

    ''' <summary>
    ''' Charges plus debits less payments, rounded to cents.
    ''' </summary>
    Public Shared Function GetReservationBalance(ByVal reservationNumber As Integer) As Single
        Return CampChargeDB.GetReservationBalance(reservationNumber)
    End Function

    Private Shared Sub Validate(ByVal charge As CampCharge)
        If charge.ReservationNumber <= 0 Then
            Throw New ValidationException(Vocab.Validation.CampCharge.ReservationNumberRequired)
        End If
        If String.IsNullOrEmpty(charge.SiteNum) Then
            Throw New ValidationException(Vocab.Validation.CampCharge.SiteNumberRequired)
        End If
    End Sub

End Class
