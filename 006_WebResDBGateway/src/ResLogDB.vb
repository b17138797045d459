' Writes and reads reservation log entries in ResLogTbl. AddItem inserts one entry in its own
' transaction. The three readers open a DbDataReader on SQL text and turn each row into a ResLog
' through FillResLogObject. Each method creates its own DataAccess, so no connection state is kept
' between calls.
Imports WebRes.BO.BusinessObjects
Imports System.Data.Common
Imports WebRes.DB.Database
Imports WebRes.Util
Imports WebRes.Util.Globals
Imports WebRes.Util.Globals.ENUMS

Public Class ResLogDB
    Inherits BaseDB

    '#Region "Save Methods"
    Public Shared Function AddItem(ByVal ResLog As ResLog) As Boolean
        Dim _db As New DataAccess()

        Try
            _db.BeginTransaction()
            _db.ExecuteNonQuery("ResLogTbl", DataAccess.ExecuteType.Create, ResLog.DBParams, "RowID", True)
            _db.CommitTransaction()

            Return True
        Catch ex As Exception
            _db.RollbackTransaction()
            Throw ex
        End Try
    End Function

    '#End Region

	Public Shared Function GetItem(ByVal ID As Integer) As ResLog
		Dim rLog As ResLog = Nothing
		Dim _db As New DataAccess()

		' ID is an Integer, so it is concatenated into the SQL without quotes.
		Using idrResLog As DbDataReader = _db.GetReader("SELECT * FROM ResLogTbl WHERE ID = " & ID)

			' An empty ResLog is created when any row exists. Each Read then replaces it with a
			' filled object, so the result is the last matching row, or Nothing when none match.
			If idrResLog.HasRows Then
				rLog = New ResLog()
			End If

			While idrResLog.Read
				rLog = FillResLogObject(idrResLog)
			End While

		End Using

		Return rLog
	End Function

    Public Shared Function GetItemsByRes(ByVal reservationNumber As Integer) As ResLogList
		Dim rLogList As ResLogList = Nothing
		Dim _db As New DataAccess()

		' Entries come back in RowID order. The list stays Nothing when the reservation has no
		' entries, so callers must test for Nothing rather than for an empty list.
		Using idrResLog As DbDataReader = _db.GetReader("SELECT * FROM ResLogTbl WHERE ResNum = " & reservationNumber & " Order By RowID")

			While idrResLog.Read
				If rLogList Is Nothing Then
					rLogList = New ResLogList()
				End If

				rLogList.Add(FillResLogObject(idrResLog))
			End While

		End Using

		Return rLogList
	End Function

	Public Shared Function GetItems() As ResLogList
        Dim rLogList As ResLogList = Nothing
        Dim _db As New DataAccess()

        ' Has no filter and no ordering, so rows come back in whatever order the database returns;
        ' returns Nothing for an empty table.
        Using idrResLog As DbDataReader = _db.GetReader("SELECT * FROM ResLogTbl")

            While idrResLog.Read
                If rLogList Is Nothing Then
                    rLogList = New ResLogList()
                End If

                rLogList.Add(FillResLogObject(idrResLog))
            End While

        End Using

        Return rLogList
    End Function
    '#End Region

    '#Region "Fill Object"
    Private Shared Function FillResLogObject(ByVal DataRecord As IDataRecord) As ResLog
		' Column names must match ResLogTbl: RowID becomes ID, ResNum becomes ReservationNumber
		' and Date becomes DateTime, and Amount and Balance are read as Single.
		Dim ResLogObj As New ResLog() With {
			.ID = GetDbInt(DataRecord, "RowID"),
			.ReservationNumber = GetDbInt(DataRecord, "ResNum"),
			.DateTime = GetDbDate(DataRecord, "Date"),
			.Employee = GetDbString(DataRecord, "Employee"),
			.Description = GetDbString(DataRecord, "Description"),
			.Amount = GetDbSingle(DataRecord, "Amount"),
			.Balance = GetDbSingle(DataRecord, "Balance")
		}

		Return ResLogObj
	End Function
	'#End Region
End Class
