' Stores and reads payment applications in PayApplyTbl. Each row ties a payment number to a
' reservation, with an amount, the item it is applied to, a status and an accounting category.
' AddItem inserts one row in its own transaction. GetItemsByReservation returns every row for a
' reservation, mapped by FillSplitPayObject.
Imports WebRes.BO.BusinessObjects
Imports System.Data.Common
Imports WebRes.DB.Database
Imports WebRes.Util
Imports WebRes.Util.Globals
Imports WebRes.Util.Globals.ENUMS

Public Class SplitPayDB
    Inherits BaseDB

    '#Region "Save Methods"
    Public Shared Function AddItem(ByVal SplitPay As SplitPay) As Boolean
        Dim _db As New DataAccess()

        Try
            _db.BeginTransaction()
            _db.ExecuteNonQuery("PayApplyTbl", DataAccess.ExecuteType.Create, SplitPay.DBParams, "ResNum", False)
            _db.CommitTransaction()

            Return True
        Catch ex As Exception
            _db.RollbackTransaction()
            Throw ex
        End Try
    End Function
    '#End Region

    '#Region "Get Methods"
    Public Shared Function GetItemsByReservation(ByVal ReservationNumber As Integer) As SplitPayList
		Dim SP As SplitPayList = Nothing
		Dim _db As New DataAccess()

		' The reservation number is an Integer and is concatenated without quotes. With no ORDER
		' BY, rows come back in the order the database returns them. The list stays Nothing when
		' the reservation has no rows.
		Using idrSplitPay As DbDataReader = _db.GetReader("SELECT * FROM PayApplyTbl WHERE ResNum = " & ReservationNumber)

			While idrSplitPay.Read
				If SP Is Nothing Then
					SP = New SplitPayList()
				End If

				SP.Add(FillSplitPayObject(idrSplitPay))
			End While

		End Using

		Return SP
	End Function
	'#End Region

	'#Region "Fill Object"
	Private Shared Function FillSplitPayObject(ByVal DataRecord As IDataRecord) As SplitPay
		' AppliedTo maps to ApplyTo, PayNum to PaymentNumber and ResNum to ReservationNumber.
		' Amount is read as Single.
		Dim SplitPayObj As New SplitPay() With {
			.ReservationNumber = GetDbInt(DataRecord, "ResNum"),
			.PaymentNumber = GetDbInt(DataRecord, "PayNum"),
			.ApplyTo = GetDbString(DataRecord, "AppliedTo"),
			.Amount = GetDbSingle(DataRecord, "Amount"),
			.Status = GetDbString(DataRecord, "Status"),
			.AccountingCategory = GetDbString(DataRecord, "AccountingCategory")
		}

		Return SplitPayObj
	End Function
	'#End Region
End Class
