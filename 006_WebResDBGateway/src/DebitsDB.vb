Imports WebRes.BO.BusinessObjects
Imports System.Data.Common
Imports WebRes.DB.Database

Public Class DebitsDB
    Inherits BaseDB
#Region " public functions "

    ''' <summary>
    ''' Gets the sum of phone/cable charges between the given dates
    ''' </summary>
    ''' <param name="startDate">first charge date</param>
    ''' <param name="endDate">last charge date</param>
    ''' <remarks></remarks>
    Public Shared Function GetOpsPhoneElecCharges(ByVal startDate as String, ByVal endDate As Single) As Single
        Dim amount As Single = 0
        Dim dQuery As String = "SELECT SUM(SubTotal) as Amount From DebitsTbl Left Join ReservTbl on DebitsTbl.Resnum = ReservTbl.Resnum " &
        "Where Category = 'Phone/Cable Charges' AND datevalue(ChargeDate) >= #" & startDate & "# AND datevalue(ChargeDate) <= #" & endDate & "# AND not(saledate is null)"

        Dim da as new DataAccess
        Using dr as DBDataReader = da.GetReader(dQuery)
            While dr.Read
                amount = GetDbSingle(dr, "Amount")
            End While
        End Using

        Return amount
    End Function
    
    ''' <summary>
    ''' Updates the Debit Obj in the DB
    ''' </summary>
    ''' <param name="debit"></param>
    ''' <remarks></remarks>
    Public Shared Function SaveItem(ByVal debit As Debit) As Boolean
        Dim DB As New DataAccess
        Try
            DB.BeginTransaction()
            DB.ExecuteNonQuery("DebitsTbl", DataAccess.ExecuteType.Update, debit.DBParams, "RowID", TRUE)
            DB.CommitTransaction()
            Return True
        Catch ex As Exception
            DB.RollbackTransaction()
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Adds the debit obj in the DB
    ''' </summary>
    ''' <param name="debit"></param>
    ''' <remarks></remarks>
    Public Shared Function AddItem(ByVal debit As Debit) As Boolean
        Dim DB As New DataAccess
        Try
            Dim dbDB As New DatabaseDB
            DB.BeginTransaction()
            Dim MaxNum As Int32 = dbDB.GetMaxNumber("DebitsTbl", "RowID")
            debit.RowID = MaxNum + 1
            DB.ExecuteNonQuery("DebitsTbl", DataAccess.ExecuteType.Create, debit.DBParams, "RowID")
            DB.CommitTransaction()
            Return True
        Catch ex As Exception
            DB.RollbackTransaction()
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Gets the debit obj from the DB with the given ID
    ''' </summary>
    ''' <param name="ID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetItemByID(ByVal ID as Int32) As Debit
        Dim retVal As Debit = Nothing
        If Not String.IsNullOrEmpty(ID) Then
            Dim DB As New DataAccess
            Using dr As DbDataReader = DB.GetReader("SELECT * FROM DebitsTbl WHERE RowID = " & ID)
                While dr.Read
                    retVal = FillDebitObject(dr)
                End While
            End Using
        End If
        Return retVal
    End Function

    ''' <summary>
    ''' Gets the List of debit objs from the DB for the given Reseration Number
    ''' </summary>
    ''' <param name="ReservationNumber">the reservationNumber to search debits for</param>
    ''' <returns>List of Debit</returns>
    ''' <remarks></remarks>
    Public Shared Function GetItemsByReservation(ByVal ReservationNumber As Int32) As DebitList
        Dim retVal As DebitList = Nothing
        Dim DB As New DataAccess
        Using dr As DbDataReader = DB.GetReader("SELECT * FROM DebitsTbl WHERE ResNum = " & ReservationNumber)
            While dr.Read
                If retVal Is Nothing Then retVal = New DebitList
                retVal.Add(FillDebitObject(dr))
            End While
        End Using
        Return retVal
    End Function

#End Region

#Region " private functions "

    ''' <summary>
    ''' Fills the debit obj with the datarecord from the db
    ''' </summary>
    ''' <param name="DataRecord">the datarecord</param>
    ''' <returns>Debit</returns>
    ''' <remarks></remarks>
    Private Shared Function FillDebitObject(ByVal DataRecord As IDataRecord) As Debit
        Dim retVal As New Debit With {
            .RowID = GetDbInt(DataRecord, "RowID"),
            .ReservationNumber = GetDbInt(DataRecord, "ResNum"),
            .ChargeDate = GetDbDate(DataRecord, "ChargeDate"),
            .ChargeType = GetDbString(DataRecord, "ChargeType"),
            .Category = GetDbString(DataRecord, "Category"),
            .Description = GetDbString(DataRecord, "Description"),
            .ChargeAmount = GetDbSingle(DataRecord, "ChargeAmount"),
            .Quantity = GetDbInt(DataRecord, "Quantity"),
            .SubTotal = GetDbSingle(DataRecord, "SubTotal"),
            .IsTaxable = GetDbBoolean(DataRecord, "IsTaxable"),
            .Tax1 = GetDbSingle(DataRecord, "Tax1"),
            .Tax2 = GetDbSingle(DataRecord, "Tax2"),
            .Tax3 = GetDbSingle(DataRecord, "Tax3"),
            .Total = GetDbSingle(DataRecord, "Total"),
            .ApplyDiscounts = GetDbSingle(DataRecord, "ApplyDiscounts"),
            .NewReading = GetDbInt(DataRecord, "NewReading"),
            .AmountUsed = GetDbInt(DataRecord, "AmountUsed"),
            .BaseCharge = GetDbSingle(DataRecord, "BaseCharge"),
            .Rate = GetDbSingle(DataRecord, "Rate"),
            .SiteNumber = GetDbString(DataRecord, "SiteNum"),
            .Number = GetDbInt(DataRecord, "Num"),
            .Order = GetDbInt(DataRecord, "Order"),
            .Letter = GetDbString(DataRecord, "Letter"),
            .CIndex = GetDbInt(DataRecord, "CIndex"),
            .Daily = GetDbBoolean(DataRecord, "Daily"),
            .DiscountPercentage = GetDbSingle(DataRecord, "DiscountPercentage"),
            .ItemCode = GetDbString(DataRecord, "ItemCode")
        }
        Return retVal
    End Function

#End Region

End Class
