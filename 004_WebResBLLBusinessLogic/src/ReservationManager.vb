' Coordinates reading and writing reservations, with simple queries going straight to
' DB.Gateway.ReservationDB. SaveReservation validates first, numbers new reservations through
' GetNextReservationNumber, and picks update or insert through ReservationExists. A complete save
' then goes on to GuestManager, CampingUnitManager and VehicleManager. Validation failures leave
' as ValidationException rather than as a False result.
Imports WebRes.BO.BusinessObjects
Imports WebRes.DB
Imports WebRes.Util

Imports System.Data.SqlClient

Public Class ReservationManager
    Public Shared Function GetReservations(ByVal WhereClause As String) As BO.BusinessObjects.ReservationList
        ' A null WhereClause is replaced by an empty string before it reaches the gateway.
        If String.IsNullOrEmpty(WhereClause) Then WhereClause = ""
        Return DB.Gateway.ReservationDB.GetItems(WhereClause)
    End Function

    Public Shared Function GetReservationsByGuestID(ByVal guestID As Integer) As ReservationList
        Return DB.Gateway.ReservationDB.GetItemsByGuest(guestID)
    End Function

    Public Shared Function DeleteReservation(ByVal reservationNumber As Integer) As Boolean
        Return DB.Gateway.ReservationDB.DeleteItem(reservationNumber)
    End Function

    Public Shared Function GetReservationsBySite(ByVal siteNumber As String, ByVal siteType As String, ByVal startDate As Date, ByVal endDate As Date?) As ReservationList
        ' An inverted date range returns Nothing instead of an empty list. A null endDate skips
        ' this check and is passed to the gateway unchanged.
        If endDate IsNot Nothing AndAlso startDate > endDate Then
            Return Nothing
        End If
        Return DB.Gateway.ReservationDB.GetItemsBySite(siteNumber, siteType, startDate, endDate)
    End Function

    Public Shared Function SaveReservation(ByVal reservation As BO.BusinessObjects.Reservation, ByVal complete As Boolean) As Boolean
        ' Validation failures surface as ValidationException thrown from this call.
        Dim valid As Boolean = ValidateReservation(reservation, complete)
        If Not valid Then Return False

        ' -1 marks an unsaved reservation: it receives the next free number, and its
        ' GroupReservationNumber is set to that same value.
        If reservation.ReservationNumber = -1 Then
            reservation.ReservationNumber = GetNextReservationNumber()
            reservation.GroupReservationNumber = reservation.ReservationNumber
        End If

        Dim success As Boolean

        ' Existence is checked only in ReservTbl, so a number with no ReservTbl row goes down the
        ' insert path.
        If ReservationExists(reservation.ReservationNumber) Then
            success = DB.Gateway.ReservationDB.SaveItem(reservation)
        Else
            success = DB.Gateway.ReservationDB.AddItem(reservation)
        End If

        ' In a complete save, each follow-up save overwrites success, so the returned value
        ' reflects the last save attempted. Rig info is saved only when a guest is present, and a
        ' nonzero CampingUnitManager.Save result converts to True.
        If complete And success Then

            If reservation.Guest IsNot Nothing Then
                success = (GuestManager.Save(reservation.Guest) <> 0)
                If reservation.RigInfo IsNot Nothing Then success = CBool(CampingUnitManager.Save(reservation.RigInfo))
            End If
            If reservation.Vehicles IsNot Nothing Then success = VehicleManager.SaveVehicles(reservation.Vehicles)

        End If

        Return success
    End Function

    ''' <summary>
    ''' Migration path with no validation and no existence check, so it always inserts. The guest is
    ''' saved only when the insert succeeded, and a guest save returning 0 yields False.
    ''' </summary>
    Public Shared Function SaveReservationForMigration(ByVal reservation As BO.BusinessObjects.Reservation) As Boolean
        Dim success As Boolean

        success = DB.Gateway.ReservationDB.AddItem(reservation)
        If success Then success = (GuestManager.SaveForMigration(reservation.Guest) <> 0)

        Return success

    End Function

    Public Shared Function GetGroupReservationNumber(ByVal reservationNumber As Integer) As Integer
        GetGroupReservationNumber = DatabaseManager.GetNumberIDIsNumber("ReservTbl", "resNum", reservationNumber, "GroupResNum")
    End Function

    Public Shared Function GetReservation(ByVal reservationNumber As Integer) As Reservation
        ' Convenience overload that includes notes.
        Return GetReservation(reservationNumber, True)
    End Function

    Public Shared Function GetReservation(ByVal reservationNumber As Integer, ByVal includeNotes As Boolean) As Reservation
        Return DB.Gateway.ReservationDB.GetItem(reservationNumber, includeNotes)
    End Function

    Public Shared Function GetCheckedInReservationsByGuest(ByVal guest As Guest) As ReservationList
        Return GetCheckedInReservationsByGuest(guest, True)
    End Function

    Public Shared Function GetReservationsByCheckInDate(ByVal checkInDate As String) As ReservationList
        Return DB.Gateway.ReservationDB.GetItemsByCheckInDate(checkInDate)
    End Function

    Public Shared Function GetCheckedInReservationsByGuest(ByVal guest As Guest, ByVal includeNotes As Boolean) As ReservationList

        ' guest must not be Nothing, since its GuestID is read before the gateway call.
        Return DB.Gateway.ReservationDB.GetItemsByGuest(guest.GuestID, includeNotes)

    End Function

    ''' <summary>
    ''' Takes the highest ResNum across ReservTbl, CancelTbl and CreditsTbl and adds one, so the new
    ''' number is above every number in all three tables. Example: maxima of 120, 135 and 130 give
    ''' 136. If CreditsTbl held 140, the result would be 141.
    ''' </summary>
    Public Shared Function GetNextReservationNumber() As Integer
        Dim database As New DB.Gateway.DatabaseDB
        Dim reservationTableReservationNumber As Integer = database.GetMaxNumber("ReservTbl", "ResNum")
        Dim cancellationTableReservationNumber As Integer = database.GetMaxNumber("CancelTbl", "ResNum")
        Dim creditTableReservationNumber As Integer = database.GetMaxNumber("CreditsTbl", "ResNum")
        Dim currentMax As Integer

        If reservationTableReservationNumber >= cancellationTableReservationNumber Then currentMax = reservationTableReservationNumber + 1 Else currentMax = cancellationTableReservationNumber + 1
        If creditTableReservationNumber >= currentMax Then currentMax = creditTableReservationNumber + 1

        Return currentMax
    End Function

    ''' <summary>
    ''' Check-out must be strictly after check-in, so a stay with equal dates is rejected. At least
    ''' one adult is required, and a guest is required only for a complete save. Each failure
    ''' throws, so the method only ever returns True.
    ''' </summary>
    Public Shared Function ValidateReservation(ByVal reservation As BO.BusinessObjects.Reservation, ByVal complete As Boolean) As Boolean

        If reservation.CheckOutDate <= reservation.CheckInDate Then Throw New ValidationException(BLL.BusinessLogic.Vocab.Validation.Reservation.CheckOutDateAfterCheckInDate)

        If reservation.Adults <= 0 Then Throw New ValidationException(BLL.BusinessLogic.Vocab.Validation.Reservation.AdultsNotZero)

        If complete Then
            If reservation.Guest Is Nothing Then Throw New ValidationException(BLL.BusinessLogic.Vocab.Validation.Reservation.GuestRequired)
        End If

        Return True

    End Function

    Private Shared Function ReservationExists(ByVal reservationNumber As Integer) As Boolean

        Return (DatabaseManager.GetCountIDIsNumber("ReservTbl", "ResNum", reservationNumber) > 0)

    End Function

End Class
