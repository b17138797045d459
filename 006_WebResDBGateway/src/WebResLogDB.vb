' Stores and reads entries of WebResLogTbl, mapping each row into a WebResLog through
' FillWebResLogObject. AddItem inserts from the object's DBParams inside a transaction bracket,
' while the two readers share the mapper.
Imports System.Data.Common
Imports WebRes.BO.BusinessObjects
Imports WebRes.DB.Database
Imports WebRes.Util.Globals

Public Class WebResLogDB
		Inherits BaseDB

		''' <summary>
		''' Returns True once the commit call completes. Any exception is rolled back and rethrown,
		''' so False is never returned.
		''' </summary>
		Public Shared Function AddItem(webResLog As WebResLog) As Boolean
			Dim dataAccess As New DataAccess
			Try
				dataAccess.BeginTransaction()
				dataAccess.ExecuteNonQuery("WebResLogTbl", DataAccess.ExecuteType.Create, webResLog.DBParams, "ID", True)
				dataAccess.CommitTransaction()
				Return True
			Catch ex As Exception
				dataAccess.RollbackTransaction()
				Throw ex
			End Try
		End Function

		Public Shared Function GetItem(ID As Integer) As WebResLog
			Dim retItem As WebResLog = Nothing
			Dim dataAccess As New DataAccess
			Using dbReader = dataAccess.GetReader("SELECT * FROM WebResLogTbl WHERE ID = " & ID)
				If dbReader.HasRows Then
					retItem = New WebResLog
				End If
				While dbReader.Read
					retItem = FillWebResLogObject(dbReader)
				End While
			End Using
			Return retItem
		End Function

		''' <summary>
		''' Creates the list on the first row read, so an empty table yields Nothing instead of an
		''' empty list and callers must check for it.
		''' </summary>
		Public Shared Function GetItems() As WebResLogList
			Dim retList As WebResLogList = Nothing
			Dim dataAccess As New DataAccess
			Using dbReader = dataAccess.GetReader("SELECT * FROM WebResLogTbl")
				While dbReader.Read
					If retList Is Nothing Then
						retList = New WebResLogList
					End If
					retList.Add(FillWebResLogObject(dbReader))
				End While
			End Using
			Return retList
		End Function

		''' <summary>
		''' WebResCharge is read as a single-precision value, and the ResType text goes through
		''' Tools.StringToResType before it is stored on the object.
		''' </summary>
		Private Shared Function FillWebResLogObject(DataRecord As System.Data.IDataRecord) As WebResLog
			Dim retObject As New WebResLog
			retObject.ID = GetDbInt(DataRecord, "RowID")
			retObject.DateTime = GetDbDate(DataRecord, "DateTime")
			retObject.WONum = GetDbInt(DataRecord, "WONum")
			retObject.ResNum = GetDbInt(DataRecord, "ResNum")
            retObject.WebResCharge = GetDbSingle(DataRecord, "WebResCharge")
			retObject.ResType = Tools.StringToResType(GetDbString(DataRecord, "ResType"))
			Return retObject
		End Function

	End Class
