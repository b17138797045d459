' Reads and creates rows of CheckInReceiptTbl, mapping each row to a CheckInReceipt through
' FillCheckInReceiptObject. Each method works on its own DataAccess instance. Receipts are looked
' up by reservation number, by the highest receipt number for a reservation, or by receipt number.
' Integer keys are embedded in the SQL with CStr, so they need no quoting. AddItem wraps its
' create in a transaction, which is rolled back before the exception is rethrown.
Imports System.Data
Imports System.Data.Common
Imports WebRes.BO.BusinessObjects
Imports WebRes.Util.Globals
Imports WebRes.DB.Database

#Region " CheckInReceiptDB "

Public Class CheckInReceiptDB
    Inherits BaseDB

    Public Shared Function GetItemsByReservation(ByVal reservationNumber As Integer) As CheckInReceiptList
        Dim checkInReceiptList As New CheckInReceiptList()
        Dim _db As New DataAccess
        ' Collects every receipt for the reservation; a reservation with no receipts gives an
        ' empty list rather than Nothing.
        Using DBReader As DbDataReader = _db.GetReader("SELECT * FROM CheckInReceiptTbl WHERE ResNum = " & CStr(reservationNumber))
            While DBReader.Read
                checkInReceiptList.Add(FillCheckInReceiptObject(DBReader))
            End While
        End Using
        Return checkInReceiptList
    End Function

    Public Shared Function GetLastItemByReservation(ByVal reservationNumber As Integer) As CheckInReceipt
        Dim checkInReceipt As CheckInReceipt = Nothing
        Dim _db As New DataAccess
        ' The subquery picks the largest ReceiptNum for the reservation, so receipts 3, 7 and 9
        ' for reservation 42 give 9. With no receipts, MAX yields NULL, no row matches and Nothing
        ' is returned.
        Using DBReader As DbDataReader = _db.GetReader("SELECT * FROM CheckInReceiptTbl WHERE ResNum = " & CStr(reservationNumber) & " AND ReceiptNum = (SELECT MAX(ReceiptNum) FROM CheckInReceiptTbl WHERE ResNum = " & CStr(reservationNumber) & ")")
            While DBReader.Read
                checkInReceipt = FillCheckInReceiptObject(DBReader)
            End While
        End Using
        Return checkInReceipt
    End Function

    Public Shared Function GetItemByID(ByVal receiptNumber As Integer) As CheckInReceipt
        Dim checkInReceipt As CheckInReceipt = Nothing
        Dim _db As New DataAccess
        ' A negative receipt number skips the query entirely, so an ID of -1 returns Nothing
        ' without reading the database.
        If receiptNumber >= 0 Then
            Using DBReader As DbDataReader = _db.GetReader("SELECT * FROM CheckInReceiptTbl WHERE ReceiptNum = " & CStr(receiptNumber))
                While DBReader.Read
                    checkInReceipt = FillCheckInReceiptObject(DBReader)
                End While
            End Using
        End If
        Return checkInReceipt
    End Function

    ''' <summary>
    ''' Returns no value on success; failures surface after the rollback, so callers can detect
    ''' failure only by the exception.
    ''' </summary>
    Public Shared Sub AddItem(ByVal checkInReceipt As CheckInReceipt)
        Dim _db As New DataAccess
        Try
            _db.BeginTransaction()
            ' ReceiptNum and True are passed along with the receipt's DBParams; how they shape the
            ' create is decided inside DataAccess.ExecuteNonQuery.
            _db.ExecuteNonQuery("CheckInReceiptTbl", DataAccess.ExecuteType.Create, checkInReceipt.DBParams, "ReceiptNum", True)
            _db.CommitTransaction()
        Catch ex As Exception
            _db.RollbackTransaction()
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Maps a row to a CheckInReceipt by column name. Amount columns such as Tax, Tendered and
    ''' TotalPaid are read as Single, ResNum and ReceiptNum as Integer, and DateTIme as a date.
    ''' </summary>
    Private Shared Function FillCheckInReceiptObject(ByVal DataRecord As IDataRecord) As CheckInReceipt

        Dim checkInReceipt As New CheckInReceipt With {.ReservationNumber = GetDbInt(DataRecord, "ResNum"), _
                                                    .DateTime = GetDbDate(DataRecord, "DateTIme"), _
                                                    .Employee = GetDbString(DataRecord, "Employee"), _
                                                    .VehYearMake = GetDbString(DataRecord, "VehYearMake"), _
                                                    .VehicleColor = GetDbString(DataRecord, "VehicleColor"), _
                                                    .LicPlateNum = GetDbString(DataRecord, "LicPlateNum"), _
                                                    .VehState = GetDbString(DataRecord, "VehState"), _
                                                    .CamperType = GetDbString(DataRecord, "CamperType"), _
                                                    .CamperLength2 = GetDbString(DataRecord, "CamperLength2"), _
                                                    .Tax = GetDbSingle(DataRecord, "Tax"), _
                                                    .Tendered = GetDbSingle(DataRecord, "Tendered"), _
                                                    .CurrencyType = GetDbString(DataRecord, "CurrencyType"), _
                                                    .XtraPerson = GetDbSingle(DataRecord, "XtraPerson"), _
                                                    .Discounts = GetDbSingle(DataRecord, "Discounts"), _
                                                    .Hookups = GetDbString(DataRecord, "Hookups"), _
                                                    .TotalPaid = GetDbSingle(DataRecord, "TotalPaid"), _
                                                    .Rate = GetDbSingle(DataRecord, "Rate"), _
                                                    .DiscountName = GetDbString(DataRecord, "DiscountName"), _
                                                    .AdditionalCharge = GetDbSingle(DataRecord, "AdditionalCharge"), _
                                                    .UtilityDeposit = GetDbSingle(DataRecord, "UtilityDeposit"), _
                                                    .UtilityCharges = GetDbSingle(DataRecord, "UtilityCharges"), _
                                                    .ReceiptNum = GetDbInt(DataRecord, "ReceiptNum"), _
                                                    .Pets = GetDbSingle(DataRecord, "Pets")}
        Return checkInReceipt
    End Function

End Class
#End Region
