Imports System.Data.Common
Imports WebRes.BO.BusinessObjects
Imports WebRes.DB.Database

''' <summary>
''' Camping units (rigs) live in RigInfoTbl and are tied to reservations through RigLinkTbl
''' (ResNumber, RigID). A guest's units stay in RigInfoTbl for later stays.
''' </summary>
Public Class CampingUnitDB
    Inherits BaseDB

    ''' <summary>
    ''' The unit linked to the reservation, or Nothing when none is linked.
    ''' </summary>
    Public Shared Function GetItemByReservation(ByVal reservationNumber As Integer) As CampingUnit
        Dim retItem As CampingUnit = Nothing
        Dim dataAccess As New DataAccess
        Using dbReader As DbDataReader = dataAccess.GetReader("RigInfoTbl INNER JOIN RigLinkTbl ON RigLinkTbl.RigID = RigInfoTbl.RowID", "ResNumber", reservationNumber)
            While dbReader.Read
                retItem = FillCampingUnitObject(dbReader)
            End While
        End Using
        Return retItem
    End Function

    ''' <summary>
    ''' The guest's stored units; an empty list when there are none.
    ''' </summary>
    Public Shared Function GetItemsByGuestID(ByVal guestID As Integer) As CampingUnitList
        Dim retList As New CampingUnitList
        Dim dataAccess As New DataAccess
        Using dbReader As DbDataReader = dataAccess.GetReader("RigInfoTbl", "GuestID", guestID)
            While dbReader.Read
                retList.Add(FillCampingUnitObject(dbReader))
            End While
        End Using
        Return retList
    End Function

    Public Shared Sub SaveItem(ByVal campingUnit As CampingUnit)
        Dim dataAccess As New DataAccess
        Try
            dataAccess.BeginTransaction()
            dataAccess.ExecuteNonQuery("RigInfoTbl", DataAccess.ExecuteType.Update, campingUnit.DBParams, "RowID", True)
            dataAccess.CommitTransaction()
        Catch ex As Exception
            dataAccess.RollbackTransaction()
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' The new RowID is the current maximum plus one and is set on the caller's object.
    ''' </summary>
    Public Shared Sub AddItem(ByVal campingUnit As CampingUnit)
        Dim dataAccess As New DataAccess
        Try
            Dim dbD As New DatabaseDB
            dataAccess.BeginTransaction()
            campingUnit.ID = dbD.GetMaxNumber("RigInfoTbl", "RowID") + 1
            dataAccess.ExecuteNonQuery("RigInfoTbl", DataAccess.ExecuteType.Create, campingUnit.DBParams, "RowID")
            dataAccess.CommitTransaction()
        Catch ex As Exception
            dataAccess.RollbackTransaction()
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' A reservation has one unit: its old link, if any, is replaced by the link to this unit.
    ''' </summary>
    Public Shared Sub LinkToReservation(ByVal campingUnitID As Integer, ByVal reservationNumber As Integer)
        Dim dataAccess As New DataAccess
        Dim oldLink As New DBParamList
        oldLink.Add(New ColumnNameValuePair("ResNumber", reservationNumber))
        Dim params As New DBParamList
        params.Add(New ColumnNameValuePair("ResNumber", reservationNumber))
        params.Add(New ColumnNameValuePair("RigID", campingUnitID))
        Try
            dataAccess.BeginTransaction()
            dataAccess.ExecuteNonQuery("RigLinkTbl", DataAccess.ExecuteType.Delete, oldLink, "ResNumber")
            dataAccess.ExecuteNonQuery("RigLinkTbl", DataAccess.ExecuteType.Create, params, "")
            dataAccess.CommitTransaction()
        Catch ex As Exception
            dataAccess.RollbackTransaction()
            Throw ex
        End Try
    End Sub

    Private Shared Function FillCampingUnitObject(ByVal DataRecord As IDataRecord) As CampingUnit
        Dim retObject As New CampingUnit
        retObject.ID = GetDbInt(DataRecord, "RowID")
        retObject.GuestID = GetDbInt(DataRecord, "GuestID")
        retObject.UnitType = GetDbString(DataRecord, "UnitType")
        retObject.UnitLength = GetDbInt(DataRecord, "UnitLength")
        retObject.UnitWidth = GetDbInt(DataRecord, "UnitWidth")
        retObject.UnitYear = GetDbInt(DataRecord, "UnitYear")
        retObject.PlateInfo = GetDbString(DataRecord, "PlateInfo")
        retObject.SlideOutFront = GetDbBoolean(DataRecord, "SOF")
        retObject.SlideOutRear = GetDbBoolean(DataRecord, "SOR")
        retObject.SlideOutDrivers = GetDbBoolean(DataRecord, "SODS")
        retObject.SlideOutPassenger = GetDbBoolean(DataRecord, "SOPS")
        retObject.Amps = GetDbInt(DataRecord, "Amps")
        retObject.SecondAC = GetDbInt(DataRecord, "2ndAC")
        retObject.NumberOfSlideouts = GetDbInt(DataRecord, "NumSlides")
        Return retObject
    End Function

End Class
