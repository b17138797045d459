Imports System.Data.Common
Imports WebRes.BO.BusinessObjects
Imports WebRes.DB.Database

''' <summary>
''' Gateway for CampChargesTbl: the priced lines of a reservation's stay (rent runs and their
''' taxes), keyed on ResNum.
''' </summary>
Public Class CampChargeDB
    Inherits BaseDB

    ''' <summary>
    ''' The reservation's charge lines in stored order; an empty list, not Nothing, when none.
    ''' </summary>
    Public Shared Function GetItemsByReservation(ByVal reservationNumber As Integer) As CampChargeList
        Dim retList As New CampChargeList
        Dim dataAccess As New DataAccess
        Using dbReader As DbDataReader = dataAccess.GetReader("CampChargesTbl", "ResNum", reservationNumber)
            While dbReader.Read
                retList.Add(FillCampChargeObject(dbReader))
            End While
        End Using
        Return retList
    End Function

    ''' <summary>
    ''' Adds every line in one transaction, so either all are stored or none.
    ''' </summary>
    Public Shared Sub AddItems(ByVal campCharges As CampChargeList)
        Dim dataAccess As New DataAccess
        Try
            dataAccess.BeginTransaction()
            For Each charge As CampCharge In campCharges
                dataAccess.ExecuteNonQuery("CampChargesTbl", DataAccess.ExecuteType.Create, charge.DBParams, "")
            Next
            dataAccess.CommitTransaction()
        Catch ex As Exception
            dataAccess.RollbackTransaction()
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Removes all the reservation's charge lines.
    ''' </summary>
    Public Shared Sub DeleteItems(ByVal reservationNumber As Integer)
        Dim dataAccess As New DataAccess
        Dim params As New DBParamList
        params.Add(New ColumnNameValuePair("ResNum", reservationNumber))
        Try
            dataAccess.BeginTransaction()
            dataAccess.ExecuteNonQuery("CampChargesTbl", DataAccess.ExecuteType.Delete, params, "ResNum")
            dataAccess.CommitTransaction()
        Catch ex As Exception
            dataAccess.RollbackTransaction()
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' What the guest still owes: the charge lines (taxes included) plus the debits' totals, less
    ''' the applied payments. For example 100.00 + 8.00 tax + 5.00 debit - 50.00 paid = 63.00.
    ''' </summary>
    Public Shared Function GetReservationBalance(ByVal reservationNumber As Integer) As Single
        Dim balance As Single = GetItemsByReservation(reservationNumber).Total
        Dim debits As DebitList = DebitsDB.GetItemsByReservation(reservationNumber)
        If debits IsNot Nothing Then balance += debits.Total
        Dim credits As CreditList = CreditDB.GetItems(reservationNumber)
        If credits IsNot Nothing Then balance -= credits.Total
        Return Format(balance, "#0.00")
    End Function

    Private Shared Function FillCampChargeObject(ByVal DataRecord As IDataRecord) As CampCharge
        Dim retObject As New CampCharge
        retObject.ReservationNumber = GetDbInt(DataRecord, "ResNum")
        retObject.ChargeDate = GetDbDate(DataRecord, "ChargeDate")
        retObject.RateCode = GetDbString(DataRecord, "RateCode")
        retObject.Rate = GetDbSingle(DataRecord, "Rate")
        retObject.Subtotal = GetDbSingle(DataRecord, "SubTotal")
        retObject.ExtraAdults = GetDbInt(DataRecord, "ExtraAdults")
        retObject.ExtraAdultCharge = GetDbSingle(DataRecord, "ExtraAdultCharge")
        retObject.ExtraChildren = GetDbInt(DataRecord, "ExtraChildren")
        retObject.ExtraChildCharge = GetDbSingle(DataRecord, "ExtraChildCharge")
        retObject.Pets = GetDbSingle(DataRecord, "Pets")
        retObject.DateRange = GetDbString(DataRecord, "DateRange")
        retObject.SiteNum = GetDbString(DataRecord, "SiteNum")
        retObject.StayLength = GetDbInt(DataRecord, "StayLength")
        retObject.DisplayLineID = GetDbInt(DataRecord, "DisplayLineID")
        Return retObject
    End Function

End Class
