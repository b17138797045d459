' Reads and writes vehicle records in VehInfoTbl and their reservation links in VehicleLinkTbl,
' turning each result row into a Vehicle through FillVehicleObject. Lookups by row, guest,
' reservation or all rows each open a DataAccess reader and collect the mapped rows. Reservation
' lookups go through VehicleLinkTbl joined on VehicleID. Each write runs inside a
' BeginTransaction/CommitTransaction bracket on its own DataAccess, and calls RollbackTransaction
' and rethrows on any exception. Add assigns the next RowID itself and writes the link row in the
' same bracket, while LinkVehicle, UnLinkVehicle and Delete manage link rows, so one vehicle can
' be attached to several reservations.
Imports System.Data.Common
Imports WebRes.BO.BusinessObjects
Imports WebRes.DB.Database
Imports WebRes.Util.Globals
Public Class VehicleDB
    Inherits BaseDB

    ''' <summary>
    ''' Returns Nothing for a null, empty or non-numeric ID or when no row matches. For example,
    ''' "12" queries RowID 12, while "12a" fails TryParse and returns at once.
    ''' </summary>
    Public Shared Function GetItem(ID As String) As Vehicle
        Dim retItem As Vehicle = Nothing
        Dim dataAccess As New DataAccess
        If String.IsNullOrEmpty(ID) = False Then
            Dim rowID As Integer
            If Not Integer.TryParse(ID, rowID) Then Return retItem
            Using dbReader = dataAccess.GetReader("SELECT * FROM VehInfoTbl WHERE RowID = " & rowID)
                If dbReader.HasRows Then
                    retItem = New Vehicle
                End If
                ' Each row read replaces retItem, so if several rows matched, the last one read is
                ' the one returned.
                While dbReader.Read
                    retItem = FillVehicleObject(dbReader)
                End While
            End Using
        End If
        Return retItem
    End Function

    ''' <summary>
    ''' Maps every VehInfoTbl row, so an empty table gives an empty list rather than Nothing.
    ''' </summary>
    Public Shared Function GetAllItems() As VehicleList
        Dim retList As New VehicleList
        Dim dataAccess As New DataAccess

        Using dbReader = dataAccess.GetReader("SELECT * FROM VehInfoTbl")
            While dbReader.Read
                retList.Add(FillVehicleObject(dbReader))
            End While
        End Using
        Return retList
    End Function
    ''' <summary>
    ''' Returns only vehicles whose GuestID column equals the given number, in reader order; no
    ''' match gives an empty list.
    ''' </summary>
    Public Shared Function GetItemsByGuestID(GuestID As Int32) As VehicleList
        Dim retList As New VehicleList
        Dim dataAccess As New DataAccess
        If String.IsNullOrEmpty(GuestID) = False Then
            Using dbReader = dataAccess.GetReader("SELECT * FROM VehInfoTbl WHERE GuestID = " & GuestID)
                While dbReader.Read
                    retList.Add(FillVehicleObject(dbReader))
                End While
            End Using
        End If
        Return retList
    End Function

    ''' <summary>
    ''' Lists the raw link rows for one vehicle, one VehicleLink per reservation it is attached to,
    ''' without loading the vehicle itself.
    ''' </summary>
    Public Shared Function GetVehicleLink(vehicleID As Integer) As List(Of VehicleLink)
        Dim retList As New List(Of VehicleLink)
        Dim dataAccess As New DataAccess

        Using dbReader = dataAccess.GetReader("SELECT * FROM VehicleLinkTbl WHERE VehicleID = " & vehicleID)
            While dbReader.Read
                Dim vehLink = New VehicleLink
                vehLink.ReservationNumber = GetDbInt(dbReader, "ResNumber")
                vehLink.VehicleID = GetDbInt(dbReader, "VehicleID")
                retList.Add(vehLink)
            End While
        End Using
        Return retList
    End Function

    Public Shared Function GetItemsByReservation(ReservationNumber As Int32) As VehicleList
        Dim retList As New VehicleList
        Dim dataAccess As New DataAccess
        If String.IsNullOrEmpty(ReservationNumber) = False Then
            ' Joins link rows to vehicles on VehicleID = RowID, so a vehicle attached to the
            ' reservation through VehicleLinkTbl is returned even when its own ResNum column holds
            ' another value.
            Using dbReader = dataAccess.GetReader("SELECT VehInfoTbl.* FROM VehInfoTbl INNER JOIN VehicleLinkTbl ON VehicleLinkTbl.VehicleID = VehInfoTbl.RowID WHERE VehicleLinkTbl.Resnumber = " & ReservationNumber)
                While dbReader.Read
                    retList.Add(FillVehicleObject(dbReader))
                End While
            End Using
        End If
        Return retList
    End Function

    ''' <summary>
    ''' This is the shared row mapper for every vehicle query here. Column names differ from
    ''' property names, e.g. ResNum feeds ReservationNumber and Make feeds MakeModel, so renaming a
    ''' column means changing it here.
    ''' </summary>
    Private Shared Function FillVehicleObject(DataRecord As System.Data.IDataRecord) As Vehicle
        Dim retObject As New Vehicle
        retObject.ID = GetDbInt(DataRecord, "RowID")
        retObject.ReservationNumber = GetDbInt(DataRecord, "ResNum")
        retObject.Year = GetDbInt(DataRecord, "Year")
        retObject.MakeModel = GetDbString(DataRecord, "Make")
        retObject.Color = GetDbString(DataRecord, "Color")
        retObject.License = GetDbString(DataRecord, "LicPlate")
        retObject.State = GetDbString(DataRecord, "State")
        retObject.GuestID = GetDbInt(DataRecord, "GuestID")
        retObject.ShowInProfile = GetDbBoolean(DataRecord, "ShowInProfile")

        Return retObject
    End Function

    ''' <summary>
    ''' Updates the existing row matched on RowID from vehicle.DBParams and leaves the link table
    ''' untouched.
    ''' </summary>
    Public Shared Sub Save(vehicle As Vehicle)
        Dim dataAccess As New DataAccess
        Try
            dataAccess.BeginTransaction()
            dataAccess.ExecuteNonQuery("VehInfoTbl", DataAccess.ExecuteType.Update, vehicle.DBParams, "RowID", True)
            dataAccess.CommitTransaction()
        Catch ex As Exception
            dataAccess.RollbackTransaction()
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' The new RowID is one above the current maximum, e.g. a highest RowID of 41 makes this
    ''' vehicle 42. The ID is set on the passed object before DBParams is read, so the insert and
    ''' the link row both carry it and the caller sees it afterwards.
    ''' </summary>
    Public Shared Sub Add(ByRef vehicle As Vehicle)
        Dim dataAccess As New DataAccess
        Try
            Dim dbD As New DatabaseDB
            dataAccess.BeginTransaction()
            Dim MaxNumber = dbD.GetMaxNumber("VehInfoTbl", "RowID")
            vehicle.ID = MaxNumber + 1
            dataAccess.ExecuteNonQuery("VehInfoTbl", DataAccess.ExecuteType.Create, vehicle.DBParams, "RowID")
            ' Links the new vehicle to vehicle.ReservationNumber. This insert and the VehInfoTbl
            ' insert share one bracket, so a failure in either reaches the same
            ' RollbackTransaction call.
            dataAccess.ExecuteNonQuery("INSERT INTO VehicleLinkTbl (ResNumber, VehicleID) VALUES(" & _
                                       vehicle.ReservationNumber & "," & vehicle.ID & ")")
            dataAccess.CommitTransaction()
        Catch ex As Exception
            dataAccess.RollbackTransaction()
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Attaches an existing vehicle to vehicle.ReservationNumber by adding a link row; only
    ''' ReservationNumber and ID are read from the object.
    ''' </summary>
    Public Shared Sub LinkVehicle(vehicle As Vehicle)
        Dim dataAccess As New DataAccess
        Try
            dataAccess.BeginTransaction()
            dataAccess.ExecuteNonQuery("INSERT INTO VehicleLinkTbl (ResNumber, VehicleID) VALUES(" & _
                                       vehicle.ReservationNumber & "," & vehicle.ID & ")")
            dataAccess.CommitTransaction()
        Catch ex As Exception
            dataAccess.RollbackTransaction()
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Removes the vehicle's links to every reservation but keeps its VehInfoTbl row, so it still
    ''' shows in GetAllItems and GetItemsByGuestID.
    ''' </summary>
    Public Shared Sub UnLinkVehicle(vehicleID As Integer)
        Dim dataAccess As New DataAccess
        Try
            dataAccess.BeginTransaction()
            dataAccess.ExecuteNonQuery("DELETE FROM VehicleLinkTbl WHERE VehicleID = " & vehicleID)
            dataAccess.CommitTransaction()
        Catch ex As Exception
            dataAccess.RollbackTransaction()
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the vehicle row and then all of its link rows inside one bracket. An exception from
    ''' either statement reaches RollbackTransaction and is rethrown.
    ''' </summary>
    Public Shared Sub Delete(vehicleID As Integer)
        Dim dataAccess As New DataAccess
        Try
            dataAccess.BeginTransaction()
            dataAccess.ExecuteNonQuery("DELETE FROM VehInfoTbl WHERE RowID = " & vehicleID)
            dataAccess.ExecuteNonQuery("DELETE FROM VehicleLinkTbl WHERE VehicleID = " & vehicleID)
            dataAccess.CommitTransaction()
        Catch ex As Exception
            dataAccess.RollbackTransaction()
            Throw ex
        End Try
    End Sub

End Class
