' Reads site records from SiteTbl, Rates and RSTypeDescripTbl, and updates a site. Most readers
' first read DBMajorVer from SystemTbl2 through DatabaseDB and pass it to FillSiteObject, which
' reads extra columns only on newer schema versions. Text arguments are put into SQL with their
' single quotes doubled. Each method creates its own DataAccess. When nothing matches, some list
' methods return Nothing and others return an empty SiteList, so callers must know which they use.
Imports WebRes.BO.BusinessObjects
Imports System.Data.Common
Imports WebRes.DB.Database
Imports WebRes.Util
Imports WebRes.Util.Globals
Imports WebRes.Util.Globals.ENUMS

Public Class SiteDB
    Inherits BaseDB

	'#Region "Get Methods"

	Public Shared Function GetDistictSiteTypes() As SiteList
		Dim _db As New DataAccess()
		Dim oSiteList As SiteList = Nothing

		' Returns one Site per distinct SiteType and UnitType pair, with only those two fields
		' set. Returns Nothing when SiteTbl is empty.
		Dim sql As String = "SELECT DISTINCT SiteType, UnitType FROM SiteTbl"

		Using idrSites As DbDataReader = _db.GetReader(sql)

			While idrSites.Read
				Dim oSite As New Site
				If oSiteList Is Nothing Then oSiteList = New SiteList

				oSite.SiteType = GetDbString(idrSites, "SiteType")
				oSite.UnitType = GetDbString(idrSites, "UnitType")

				oSiteList.Add(oSite)
			End While

		End Using

		Return oSiteList
	End Function

	Public Shared Function GetSiteCount(ByVal siteType As String, ByVal subType As String) As Integer
		Dim sql As String
		Dim _db As New DataAccess()
		Dim total As Integer = 0

		' UnitType narrows the count only when subType is non-empty; for example, siteType "A"
		' with subType "" counts every type-A site, whatever its unit type.
		If String.IsNullOrEmpty(subType) Then
			sql = "SELECT Count(SiteNum) as Total FROM SiteTbl WHERE SiteType = '" & Replace(siteType, "'", "''") & "'"
		Else
			sql = "SELECT Count(SiteNum) as Total FROM SiteTbl WHERE SiteType = '" & Replace(siteType, "'", "''") & "' AND UnitType = '" & Replace(subType, "'", "''") & "'"
		End If

		Using idrSites As DbDataReader = _db.GetReader(sql)

			' Count returns a single row, so the loop runs once. total stays 0 only if no row
			' comes back at all.
			While idrSites.Read
				total = GetDbInt(idrSites, "Total")
			End While

		End Using

		Return total
	End Function

	Public Shared Function GetItem(ByVal ID As String, ByVal siteType As String) As Site
		Dim oSite As Site = Nothing
		Dim _db As New DataAccess()

		' An empty siteType returns Nothing without touching the database. Otherwise the result is
		' the last row matching both SiteNum and SiteType.
		If Not String.IsNullOrEmpty(siteType) Then
			Dim dbDB As New DatabaseDB
			' The schema version is read before the reader opens and is passed to FillSiteObject,
			' where it decides which optional columns are read.
			Dim dbVersion As Integer = dbDB.GetSingleNumberValue("Select Top 1 * FROM SystemTbl2", "DBMajorVer")

			Using idrSite As DbDataReader = _db.GetReader("SELECT * FROM SiteTbl WHERE SiteNum = '" & Replace(ID, "'", "''") & "' AND SiteType = '" & Replace(siteType, "'", "''") & "'")

				While idrSite.Read
					oSite = FillSiteObject(idrSite, dbVersion)
				End While

			End Using
		End If

		Return oSite
	End Function

	Public Shared Function GetSiteTypeDescription(ByVal siteType As String, ByVal siteSubType As String) As SiteTypeDescription
		Dim oSiteTDescrip As SiteTypeDescription = Nothing
		Dim _db As New DataAccess()

		' Returns Nothing when siteType is empty or when no row matches. siteSubType must match
		' exactly.
		If Not String.IsNullOrEmpty(siteType) Then
			Using idrSite As DbDataReader = _db.GetReader("SELECT * FROM RSTypeDescripTbl WHERE SiteType = '" & Replace(siteType, "'", "''") & "' AND SiteSubType = '" & Replace(siteSubType, "'", "''") & "'")

				' The object exists before the loop so the loop can assign to it. If several rows
				' match, later rows overwrite earlier ones.
				If idrSite.HasRows Then
					oSiteTDescrip = New SiteTypeDescription()
				End If

				While idrSite.Read
					oSiteTDescrip.ID = GetDbLong(idrSite, "ID")
					oSiteTDescrip.SiteType = GetDbString(idrSite, "SiteType")
					oSiteTDescrip.SiteSubType = GetDbString(idrSite, "SiteSubType")
					oSiteTDescrip.Description = GetDbString(idrSite, "Description")

					' Image fields default to empty. They are filled only when the schema version
					' is 22 or higher and WebResSetup.DetailsPopUp equals 1.
					oSiteTDescrip.lowResImage = ""
					oSiteTDescrip.highResImage = ""

					Dim dbDB As New DatabaseDB
					' The version and the popup setting are read inside the loop, once per
					' matching row.
					Dim dbVersion As Integer = dbDB.GetSingleNumberValue("Select Top 1 * FROM SystemTbl2", "DBMajorVer")

					If dbVersion >= 22 Then  'high and low resolution pictures
						Dim detailsPopUp As Integer = dbDB.GetSingleNumberValue("Select Top 1 * FROM WebResSetup", "DetailsPopUp")

						If detailsPopUp = 1 Then
							oSiteTDescrip.lowResImage = GetDbString(idrSite, "lowResImg")
							oSiteTDescrip.highResImage = GetDbString(idrSite, "highResImg")
						End If

					End If

				End While

			End Using
		End If

		Return oSiteTDescrip
	End Function

	Public Shared Function GetChargeRate(ByVal chargeRate As ChargeRate, ByVal ID As String, ByVal SiteType As String, ByVal RatePeriodID As Integer) As Single
		Dim rateStr As String = Tools.ChargeRateToString(chargeRate)
		Dim value As Single
		Dim _db As New DataAccess

		' Annual rates come from SiteTbl.AnnualRate through GetValueAsSingle. Every other rate is
		' read from the Rates column named by Tools.ChargeRateToString, for the site, type and
		' rate period RPID.
		If chargeRate = ChargeRate.Annual Then
			Return GetValueAsSingle(ID, SiteType, "AnnualRate")
		Else
			' The rate column name is bracketed so it is read as a column identifier. RatePeriodID
			' is an Integer and goes in without quotes.
			Using idrRate As DbDataReader = _db.GetReader("Select [" & rateStr & "] from Rates where SiteNum = '" & Replace(ID, "'", "''") & "' AND SiteType = '" & Replace(SiteType, "'", "''") & "' AND RPID = " & RatePeriodID)
				While idrRate.Read
					value = GetDbSingle(idrRate, rateStr)
					' Only the first matching row is used. value stays 0 when no Rates row
					' matches.
					Exit While
				End While
			End Using
			Return value
		End If

	End Function

	Public Shared Function GetValueAsSingle(ByVal ID As String, ByVal siteType As String, ByVal ColumnName As String) As Single
		Dim value As Single
		Dim _db As New DataAccess()

		' ColumnName goes into the SELECT list unquoted, so it must be the name of a real SiteTbl
		' column. The same name is then used to read the value back.
		Using idrSite As DbDataReader = _db.GetReader("SELECT " & ColumnName & " FROM SiteTbl WHERE SiteNum = '" & Replace(ID, "'", "''") & "' AND SiteType = '" & Replace(siteType, "'", "''") & "'")

			While idrSite.Read
				value = GetDbSingle(idrSite, ColumnName)
				' Only the first row is read, and the result is 0 when no site matches.
				Exit While
			End While

		End Using

		Return value
	End Function

	Public Shared Function GetSimulSites(ByVal siteType As String) As SiteList
		Dim oSiteList As New SiteList()

		Dim dbDB As New DatabaseDB

		Dim _db As New DataAccess()

		Dim dbVersion As Integer = dbDB.GetSingleNumberValue("Select Top 1 * FROM SystemTbl2", "DBMajorVer")

		' Selects sites of the given type whose SimultaneousRes flag is set. Returns an empty
		' list, not Nothing, when none match.
		Using idrSites As DbDataReader = _db.GetReader("SELECT * FROM SiteTbl WHERE SiteType = '" & Replace(siteType, "'", "''") & "' AND SimultaneousRes = True")

			While idrSites.Read
				oSiteList.Add(FillSiteObject(idrSites, dbVersion))
			End While

		End Using

		Return oSiteList
	End Function

	Public Shared Function GetAllItems() As SiteList
		Dim oSiteList As SiteList = Nothing

		Dim dbDB As New DatabaseDB
		Dim dbVersion As Integer = dbDB.GetSingleNumberValue("Select Top 1 * FROM SystemTbl2", "DBMajorVer")

		Dim _db As New DataAccess()

		' ORDER is an SQL keyword, so the Order column is bracketed. Sites are sorted by Order,
		' then Letter, then Number, the display order used by every sorted reader here. Returns
		' Nothing when SiteTbl is empty.
		Using idrSites As DbDataReader = _db.GetReader("SELECT * FROM SiteTbl ORDER BY [Order], [Letter], [Number]")

			While idrSites.Read
				If oSiteList Is Nothing Then
					oSiteList = New SiteList()
				End If

				oSiteList.Add(FillSiteObject(idrSites, dbVersion))
			End While

		End Using

		Return oSiteList
	End Function

	Public Shared Function GetAllItemsByType(ByVal siteType As String) As SiteList
		Dim oSiteList As New SiteList()

		Dim dbDB As New DatabaseDB
		Dim dbVersion As Integer = dbDB.GetSingleNumberValue("Select Top 1 * FROM SystemTbl2", "DBMajorVer")

		Dim _db As New DataAccess()

		' Uses the same filter and sort as GetItemsByType, but returns an empty list instead of
		' Nothing when no site matches.
		Using idrSites As DbDataReader = _db.GetReader("SELECT * FROM SiteTbl WHERE [SiteType] = '" & Replace(siteType, "'", "''") & "' ORDER BY [Order], [Letter], [Number]")

			While idrSites.Read
				oSiteList.Add(FillSiteObject(idrSites, dbVersion))
			End While

		End Using

		Return oSiteList
	End Function

	Public Shared Function GetAllItemsByTypeUnit(ByVal siteType As String, ByVal unitType As String) As SiteList
		Dim oSiteList As New SiteList()

		Dim dbDB As New DatabaseDB
		Dim dbVersion As Integer = dbDB.GetSingleNumberValue("Select Top 1 * FROM SystemTbl2", "DBMajorVer")

		Dim _db As New DataAccess()

		' Both SiteType and UnitType must match exactly. Returns an empty list when none match.
		Using idrSites As DbDataReader = _db.GetReader("SELECT * FROM SiteTbl WHERE [SiteType] = '" & Replace(siteType, "'", "''") & "' AND [UnitType] = '" & Replace(unitType, "'", "''") & "' ORDER BY [Order], [Letter], [Number]")

			While idrSites.Read
				oSiteList.Add(FillSiteObject(idrSites, dbVersion))
			End While

		End Using

		Return oSiteList
	End Function

    Public Shared Function GetNoPetsListList(ByVal siteType As String) As SiteList
        Dim oSiteList As New SiteList()

        Dim dbDB As New DatabaseDB
        Dim dbVersion As Integer = dbDB.GetSingleNumberValue("Select Top 1 * FROM SystemTbl2", "DBMajorVer")

        Dim _db As New DataAccess()

        ' NoPets is compared with 1, matching the Integer that FillSiteObject reads for that
        ' column.
        Using idrSites As DbDataReader = _db.GetReader("SELECT * FROM SiteTbl WHERE SiteType = '" & Replace(siteType, "'", "''") & "' AND NoPets = 1 ORDER BY [Order], [Letter], [Number]")

            While idrSites.Read
                oSiteList.Add(FillSiteObject(idrSites, dbVersion))
            End While

        End Using

        Return oSiteList
    End Function

    Public Shared Function GetItemsByType(ByVal siteType As String) As SiteList
		Dim oSiteList As SiteList = Nothing

		Dim dbDB As New DatabaseDB
		Dim dbVersion As Integer = dbDB.GetSingleNumberValue("Select Top 1 * FROM SystemTbl2", "DBMajorVer")

		Dim _db As New DataAccess()

		' Returns Nothing rather than an empty list when the type has no sites.
		Using idrSites As DbDataReader = _db.GetReader("SELECT * FROM SiteTbl WHERE SiteType = '" & Replace(siteType, "'", "''") & "' ORDER BY [Order], [Letter], [Number]")

			While idrSites.Read
				If oSiteList Is Nothing Then
					oSiteList = New SiteList()
				End If

				oSiteList.Add(FillSiteObject(idrSites, dbVersion))
			End While

		End Using

		Return oSiteList
	End Function

	Public Shared Function SiteExists(ByVal siteNumber As String, ByVal siteType As String) As Boolean
		Dim _db As New DataAccess()

		Using idrSites As DbDataReader = _db.GetReader("SELECT SiteNum FROM SiteTbl WHERE SiteNum = '" & Replace(siteNumber, "'", "''") & "' AND SiteType = '" & Replace(siteType, "'", "''") & "'")

			' HasRows checks for a match without reading any row. Returning inside Using still
			' disposes the reader.
			If idrSites.HasRows Then
				Return True
			Else
				Return False
			End If

		End Using
	End Function

	'#End Region

	'#Region "Save Methods"
	Public Shared Sub SaveItem(ByVal site As Site)
		Dim _db As New DataAccess()

		Try
			' The update finds the row by both SiteNum and SiteType, the same pair the readers use
			' to identify one site. It commits in its own transaction and is rolled back and
			' rethrown on error.
			Dim keys() As String = {"SiteNum", "SiteType"}

			_db.BeginTransaction()
			_db.ExecuteNonQuery("SiteTbl", DataAccess.ExecuteType.Update, site.DBParams, keys)
			_db.CommitTransaction()
		Catch ex As Exception
			_db.RollbackTransaction()
			Throw ex
		End Try
	End Sub
	'#End Region

	'#Region "Fill Object"
	Private Shared Function FillSiteObject(ByVal DataRecord As IDataRecord, ByVal dbVersion As Integer) As Site
		' Maps one SiteTbl row into a Site. dbVersion guards the columns that exist only on newer
		' schemas, so those columns are never requested from an older database.
		Dim SiteObj As New Site()

		SiteObj.SiteNumber = GetDbString(DataRecord, "SiteNum")
		SiteObj.SiteType = GetDbString(DataRecord, "SiteType")
		SiteObj.UnitType = GetDbString(DataRecord, "UnitType")
		SiteObj.HookUpElectric = GetDbBoolean(DataRecord, "HookupElec")
		SiteObj.Amps = GetDbString(DataRecord, "HookupElecAmps")
		SiteObj.HookUpWater = GetDbBoolean(DataRecord, "HookupWater")
		SiteObj.HookUpSewer = GetDbBoolean(DataRecord, "HookupSewer")
		SiteObj.HookupCable = GetDbBoolean(DataRecord, "HookupCable")
		SiteObj.HookupPhone = GetDbBoolean(DataRecord, "HookupPhone")

		SiteObj.SiteAccess = GetDbInt(DataRecord, "SiteAccess")
		SiteObj.AccessTypes = GetDbString(DataRecord, "AccessTypes")
		SiteObj.Amenities = GetDbString(DataRecord, "Amenities")
		SiteObj.BedRooms = GetDbInt(DataRecord, "BedRooms")
		SiteObj.Baths = GetDbInt(DataRecord, "Baths")
		SiteObj.TotalRooms = GetDbInt(DataRecord, "TotalRooms")

		SiteObj.NumSleeps = GetDbInt(DataRecord, "NumSleeps")
		SiteObj.BunkBeds = GetDbInt(DataRecord, "BunkBeds")
		SiteObj.KingBeds = GetDbInt(DataRecord, "KingBeds")
		SiteObj.QueenBeds = GetDbInt(DataRecord, "QueenBeds")
		SiteObj.FullBeds = GetDbInt(DataRecord, "FullBeds")
		SiteObj.SingleBeds = GetDbInt(DataRecord, "SingleBeds")
		SiteObj.Location = GetDbString(DataRecord, "Location")
		SiteObj.StandardOccupancy = GetDbInt(DataRecord, "StdOccup")
		' xChild and xAdult are read as Single, next to the standard adult and child occupancy
		' counts.
		SiteObj.xChild = GetDbSingle(DataRecord, "xChild")
		SiteObj.xAdult = GetDbSingle(DataRecord, "xAdult")

		SiteObj.AnnualRate = GetDbSingle(DataRecord, "AnnualRate")
		SiteObj.HolAdder = GetDbSingle(DataRecord, "HolAdder")
		SiteObj.WEAdder = GetDbSingle(DataRecord, "WEAdder")
		SiteObj.MaxLength = GetDbSingle(DataRecord, "MaxLength")
		SiteObj.MinLength = GetDbSingle(DataRecord, "MinLength")
		SiteObj.MaxWidth = GetDbSingle(DataRecord, "MaxWidth")
		SiteObj.Height = GetDbSingle(DataRecord, "Height")

		' NoPets and NoSmoking are read as Integer, not Boolean; this matches the NoPets = 1
		' filter in GetNoPetsListList.
		SiteObj.NoPets = GetDbInt(DataRecord, "NoPets")
		SiteObj.NoSmoking = GetDbInt(DataRecord, "NoSmoking")

		SiteObj.Tax1 = GetDbInt(DataRecord, "Tax1")
		SiteObj.Tax2 = GetDbInt(DataRecord, "Tax2")
		SiteObj.Tax3 = GetDbInt(DataRecord, "Tax3")
		SiteObj.Notes = GetDbString(DataRecord, "Notes")
		SiteObj.Order = GetDbInt(DataRecord, "Order")
		SiteObj.Letter = GetDbString(DataRecord, "Letter")
		SiteObj.Number = GetDbInt(DataRecord, "Number")
		SiteObj.Image = GetDbString(DataRecord, "Image")
		' The WebHold columns fill the WebUnAvail flag and its start and end dates.
		SiteObj.WebUnAvail = GetDbBoolean(DataRecord, "WebHold")
		SiteObj.WebUnAvailStart = GetDbDate(DataRecord, "WebHoldStart")
		SiteObj.WebUnAvailEnd = GetDbDate(DataRecord, "WebHoldEnd")
		SiteObj.StdOccupChild = GetDbInt(DataRecord, "StdOccupChild")
		SiteObj.PetRate = GetDbSingle(DataRecord, "PetRate")
		SiteObj.SimultaneousRes = GetDbBoolean(DataRecord, "SimultaneousRes")
		SiteObj.AllowMultipleGroups = GetDbBoolean(DataRecord, "AllowMultipleGroups")
		SiteObj.AmpAdder30 = GetDbSingle(DataRecord, "AmpAdder30")
		SiteObj.AmpAdder50 = GetDbSingle(DataRecord, "AmpAdder50")
		SiteObj.NumSimultaneousRes = GetDbInt(DataRecord, "NumSimultaneousRes")
		SiteObj.HolAdder2 = GetDbInt(DataRecord, "HolAdder2")

		If dbVersion >= 22 Then  'additional fields are added for site details
			SiteObj.AdditionalDetails = GetDbString(DataRecord, "AddDetails")
			SiteObj.MaxOccupancy = GetDbInt(DataRecord, "MaxOccup")
		End If

		If dbVersion >= 42 Then  'CleanFee field is added in ver. Apr 2019 42)
			' CleanFee is read as a string, not a number.
			SiteObj.CleanFee = GetDbString(DataRecord, "CleanFee")
		End If

		Return SiteObj
	End Function
	'#End Region
End Class
