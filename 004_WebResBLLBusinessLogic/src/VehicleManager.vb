' Reads, saves, links and deletes vehicles through DB.Gateway.VehicleDB. SaveVehicle chooses
' update or insert by looking up the vehicle's ID in VehInfoTbl, and SaveVehicles applies it to a
' whole list. DeleteVehicle first checks for reservation links.
Imports WebRes.BO.BusinessObjects
Imports WebRes.Util
Imports System.Data.SqlClient

Public Class VehicleManager
    'Get Functions---------------------------------------------------------------------------------
    Public Shared Function GetVehicle(ByVal VehicleID As Integer) As Vehicle
        Return DB.Gateway.VehicleDB.GetItem(VehicleID)
    End Function

    Public Shared Function GetAllVehicles() As VehicleList
        Return DB.Gateway.VehicleDB.GetAllItems()
    End Function

    Public Shared Function GetVehiclesByGuestID(ByVal GuestID As Integer) As VehicleList
        Return DB.Gateway.VehicleDB.GetItemsByGuestID(GuestID)
    End Function

    Public Shared Function GetVehiclesByReservation(ByVal ReservationNumber As Integer) As VehicleList
        Return DB.Gateway.VehicleDB.GetItemsByReservation(ReservationNumber)
    End Function

    Public Shared Function SaveVehicle(ByVal vehicle As Vehicle) As Integer
        Dim originalID As Integer = 0

        ' ID -1 marks a new vehicle and skips the lookup, leaving originalID at 0, which cannot
        ' equal -1, so the vehicle is added.
        If vehicle.ID <> -1 Then originalID = DatabaseManager.GetNumberIDIsNumber("VehInfoTbl", "RowID", vehicle.ID, "RowID")

        ' An update needs a stored RowID equal to the vehicle's ID; any other lookup result leads
        ' to an insert.
        If originalID <> -1 AndAlso originalID = vehicle.ID Then
            DB.Gateway.VehicleDB.Save(vehicle)
        Else
            DB.Gateway.VehicleDB.Add(vehicle)
        End If

        ' Returns vehicle.ID as it stands after the gateway call.
        Return vehicle.ID
    End Function

    Public Shared Function SaveVehicles(ByVal vehicles As VehicleList) As Boolean
        For Each vehicle As Vehicle In vehicles
            SaveVehicle(vehicle)
        Next

        ' Individual results are not checked, so True comes back for any list enumerated without
        ' an exception.
        Return True
    End Function

    Public Shared Sub LinkVehicle(ByVal vehicle As Vehicle)
        ' Vehicles without a positive reservation number are not linked.
        If vehicle.ReservationNumber <= 0 Then Exit Sub
        DB.Gateway.VehicleDB.LinkVehicle(vehicle)
    End Sub

    Public Shared Sub UnLinkVehicle(ByVal vehicleID As Integer)
        DB.Gateway.VehicleDB.UnLinkVehicle(vehicleID)
    End Sub

    Public Shared Sub AddVehicle(ByVal vehicle As Vehicle)
        ' VehicleDB.Add links the vehicle to its reservation itself.
        DB.Gateway.VehicleDB.Add(vehicle)
    End Sub

    Public Shared Sub DeleteVehicle(ByVal vehicleID As Integer)
        ' A vehicle with one or more reservation links is refused with an exception instead of
        ' being deleted.
        If Not VehicleInUse(vehicleID) Then
            DB.Gateway.VehicleDB.Delete(vehicleID)
        Else
            Throw New Exception("Vehicle is assigned to a reservation and cannot be deleted")
        End If

    End Sub

    Private Shared Function VehicleInUse(ByVal vehicleID As Integer) As Boolean
        Dim vehicleLinks As List(Of BO.BusinessObjects.VehicleLink) = DB.Gateway.VehicleDB.GetVehicleLink(vehicleID)
        If vehicleLinks.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Shared Function ValidateVehicle(ByVal vehicle As Vehicle) As Boolean
        ' Accepts every vehicle.
        Return True
    End Function

End Class
