Imports WebRes.BO.BusinessObjects
Imports WebRes.DB.Gateway

''' <summary>
''' Camping units (rigs) of guests and the link of a unit to a reservation.
''' </summary>
Public Class CampingUnitManager

    ''' <summary>
    ''' A unit without a stored ID takes the ID of the guest's matching stored unit (see FindUnit),
    ''' so a returning guest's rig is updated rather than stored twice. Returns the unit's ID.
    ''' </summary>
    Public Shared Function Save(ByVal campingUnit As CampingUnit) As Integer
        Validate(campingUnit)
        If campingUnit.ID <= 0 Then
            Dim storedUnit As CampingUnit = FindUnit(campingUnit.GuestID, campingUnit)
            If storedUnit IsNot Nothing Then campingUnit.ID = storedUnit.ID
        End If

        If campingUnit.ID > 0 AndAlso DatabaseManager.GetCountIDIsNumber("RigInfoTbl", "RowID", campingUnit.ID) > 0 Then
            CampingUnitDB.SaveItem(campingUnit)
        Else
            CampingUnitDB.AddItem(campingUnit)
        End If
        Return campingUnit.ID
    End Function

    ''' <summary>
    ''' Saves the unit and, when linkToReservation is set, makes it the reservation's unit.
    ''' </summary>
    Public Shared Function Save(ByVal campingUnit As CampingUnit, ByVal reservationNumber As Integer, ByVal linkToReservation As Boolean) As Integer
        Save(campingUnit)
        If linkToReservation Then CampingUnitDB.LinkToReservation(campingUnit.ID, reservationNumber)
        Return campingUnit.ID
    End Function

    ''' <summary>
    ''' The guest's stored unit of the same type and length as the given one, or Nothing.
    ''' </summary>
    Public Shared Function FindUnit(ByVal guestID As Integer, ByVal campingUnit As CampingUnit) As CampingUnit
        If campingUnit Is Nothing Then Return Nothing
        For Each storedUnit As CampingUnit In CampingUnitDB.GetItemsByGuestID(guestID)
            If storedUnit.UnitType = campingUnit.UnitType AndAlso storedUnit.UnitLength = campingUnit.UnitLength Then Return storedUnit
        Next
        Return Nothing
    End Function

    Public Shared Function GetUnitForReservation(ByVal reservationNumber As Integer) As CampingUnit
        Return CampingUnitDB.GetItemByReservation(reservationNumber)
    End Function

    ''' <summary>
    ''' Fills the rig type, length and width of each listed reservation from its linked unit.
    ''' </summary>
    Public Shared Function LoadRigInfoForGuestResList(ByVal reservations As GuestReservationList) As GuestReservationList
        For Each res As GuestReservation In reservations
            Dim unit As CampingUnit = CampingUnitDB.GetItemByReservation(res.ReservationNumber)
            If unit IsNot Nothing Then
                res.RigType = unit.UnitType
                res.RigLength = unit.UnitLength
                res.RigWidth = unit.UnitWidth
            End If
        Next
        Return reservations
    End Function

    Private Shared Sub Validate(ByVal campingUnit As CampingUnit)
        If String.IsNullOrEmpty(campingUnit.UnitType) Then
            Throw New ValidationException(Vocab.Validation.CampingUnit.UnitTypeRequired)
        End If
    End Sub

End Class
