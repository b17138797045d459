' Holds the WebResSetup settings record: GetItem reads one row into a WebResSetup through
' FillWebResSetupObject, and UpdateItem writes the object's DBParams back inside a transaction
' bracket.
Imports System.Data.Common
Imports WebRes.BO.BusinessObjects
Imports WebRes.DB.Database
Imports WebRes.Util.Globals

Public Class WebResSetupDB
		Inherits BaseDB

		Public Shared Function GetItem() As WebResSetup
			Dim retItem As WebResSetup = Nothing
			Dim dataAccess As New DataAccess
			' Top 1 ordered by RTWebResEnabled descending picks the row with the highest flag
			' value when the table holds several; an empty table leaves the result Nothing.
			Using dbReader = dataAccess.GetReader("SELECT Top 1 * FROM WebResSetup Order By RTWebResEnabled Desc")
				While dbReader.Read
					retItem = FillWebResSetupObject(dbReader)
				End While
			End Using
			Return retItem
		End Function

		''' <summary>
		''' Returns True after the commit. Failures are rolled back and rethrown rather than
		''' returned as False.
		''' </summary>
		Public Shared Function UpdateItem(webResSetup As WebResSetup) As Boolean
			Dim dataAccess As New DataAccess
			Try
				dataAccess.BeginTransaction()
				dataAccess.ExecuteNonQuery("WebResSetup", DataAccess.ExecuteType.Create, webResSetup.DBParams, "")
				dataAccess.CommitTransaction()
				Return True
			Catch ex As Exception
				dataAccess.RollbackTransaction()
				Throw ex
			End Try
		End Function

		Private Shared Function FillWebResSetupObject(DataRecord As System.Data.IDataRecord) As WebResSetup
			Dim retObject As New WebResSetup
			' RTWebResEnabled and RTWebResAmount are read as integers, while BookingFeeCharge
			' stays text.
			retObject.RealTimeWebResEnabled = GetDbInt(DataRecord, "RTWebResEnabled")
			retObject.RealTimeWebResAmountMethod = GetDbInt(DataRecord, "RTWebResAmountMethod")
            retObject.DefaultDepositDays = GetDbInt(DataRecord, "DefDepositDays", 1)
			retObject.RealTimeWebResAmount = GetDbInt(DataRecord, "RTWebResAmount")
			retObject.BookingFeeCharge = GetDbString(DataRecord, "BookingFeeCharge")
			retObject.ServiceTag = GetDbDate(DataRecord, "ServiceTag")
			Return retObject
		End Function

	End Class
