' Looks up zip codes and states in a separate database whose path comes from
' Tools.GetZipDatabasePath, through one shared DataAccess created when the class is first used.
' Single lookups map a Zip row into a Zipcode, while the list queries return DataTables.
Imports WebRes.BO.BusinessObjects
Imports WebRes.DB.Database
Imports WebRes.Util.Globals

Public Class ZipcodeDB
		Inherits BaseDB

		''' <summary>
		''' Every call shares this one instance, unlike the other gateways, which create a
		''' DataAccess per call.
		''' </summary>
		Private Shared ReadOnly _db As New DataAccess(Tools.GetZipDatabasePath())

		Public Shared Function GetUniqueStates(country As String) As DataTable
			Return _db.GetTable("SELECT * FROM UniqueStates WHERE Country = '" & Replace(country, "'", "''") & "'")
		End Function

		''' <summary>
		''' Null or empty input returns Nothing without a query. Quotes are doubled before inlining,
		''' and the last matching row wins.
		''' </summary>
		Public Shared Function GetItemByZipcode(zipcode As String) As Zipcode
			Dim retItem As Zipcode = Nothing
			If String.IsNullOrEmpty(zipcode) = False Then
				Using dbReader = _db.GetReader("SELECT * FROM Zip WHERE Zip = '" & Replace(zipcode, "'", "''") & "'")
					While dbReader.Read
						retItem = FillZipcodeObject(dbReader)
					End While
				End Using
			End If
			Return retItem
		End Function

		Public Shared Function GetAllItems() As DataTable
			Return _db.GetTable("SELECT * FROM Zip")
		End Function

		Private Shared Function FillZipcodeObject(DataRecord As System.Data.IDataRecord) As Zipcode
			Dim retObject As New Zipcode
			retObject.City = GetDbString(DataRecord, "City")
			retObject.State = GetDbString(DataRecord, "State")
			retObject.Zip = GetDbString(DataRecord, "Zip")
			retObject.Country = GetDbString(DataRecord, "Country")
			Return retObject
		End Function
	End Class
