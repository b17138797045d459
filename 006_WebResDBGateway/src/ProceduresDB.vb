Imports System.Data.Common
Imports System.IO
Imports WebRes.BO.BusinessObjects
Imports WebRes.DB.Database

''' <summary>
''' Site availability for the web searches and holds. A stay takes the nights from check-in up to,
''' not including, check-out, so a stay may arrive on the day another leaves. Every ReservTbl row
''' takes its nights (holds, group blocks and maintenance too) unless its Status is 'Cancelled'.
''' </summary>
Public Class ProceduresDB
    Inherits BaseDB

    Public Shared Function SUCRSAvailable(ByVal siteName As String, ByVal siteType As String, ByVal startDate As Date, ByVal endDate As Date, ByVal reservationNumber As Integer) As Boolean
        Return SUCRSAvailable2(siteName, siteType, startDate, endDate, reservationNumber, -1)
    End Function

    ''' <summary>
    ''' True when no reservation of the site overlaps the stay, leaving out the reservation
    ''' reservationNumber and those of the group groupResNumber (-1 for none).
    ''' </summary>
    Public Shared Function SUCRSAvailable2(ByVal siteName As String, ByVal siteType As String, ByVal startDate As Date, ByVal endDate As Date, ByVal reservationNumber As Integer, ByVal groupResNumber As Integer) As Boolean
        Dim dataAccess As New DataAccess
        Using dbReader As DbDataReader = dataAccess.GetReader("ReservTbl", "SiteNum", siteName)
            While dbReader.Read
                If GetDbString(dbReader, "ResType") = siteType AndAlso TakesNights(dbReader, startDate, endDate, reservationNumber, groupResNumber) Then Return False
            End While
        End Using
        Return True
    End Function

    Public Shared Function SUCRSAvailability(ByVal criteria As SearchCriteria) As DataTable
        Return SUCRSAvailability(criteria, False)
    End Function

    ''' <summary>
    ''' One grid row per free site of criteria.SpaceType that fits the request, in site order.
    ''' With filterForAmps the site must take the rig's amperage. A reserve-by-type request gets
    ''' the grid rolled up per unit type.
    ''' </summary>
    Public Shared Function SUCRSAvailability(ByVal criteria As SearchCriteria, ByVal filterForAmps As Boolean) As DataTable
        Dim startDate As Date = CDate(criteria.StartDate)
        Dim endDate As Date = CDate(criteria.EndDate)
        Dim ds As DataTable = BuildAvailabilityGridDataTable(criteria.SpaceType, False)
        Dim siteDetailsDisp As Integer = GetSiteDetailsDisplay()

        Dim takenSites As New List(Of String)
        Dim dataAccess As New DataAccess
        Using dbReader As DbDataReader = dataAccess.GetReader("ReservTbl", "ResType", criteria.SpaceType)
            While dbReader.Read
                If TakesNights(dbReader, startDate, endDate, -1, -1) Then takenSites.Add(GetDbString(dbReader, "SiteNum"))
            End While
        End Using

        Dim sites As DataTable = New DataAccess().GetTable("SiteTbl", "SiteType", criteria.SpaceType)
        sites.DefaultView.Sort = "[Order], [Letter], [Number]"
        Using siteReader As DataTableReader = sites.DefaultView.ToTable.CreateDataReader
            While siteReader.Read
                If Not takenSites.Contains(GetDbString(siteReader, "SiteNum")) AndAlso SiteFits(siteReader, criteria, filterForAmps) Then
                    AddGridRow(ds, siteReader, siteDetailsDisp)
                End If
            End While
        End Using

        If criteria.ReserveByType AndAlso ds.Rows.Count > 0 Then ds = BuildSiteTypeData(criteria, ds, siteDetailsDisp = 1)
        Return ds
    End Function

    ''' <summary>
    ''' The empty grid: the cabin layout for the park's cabin type (its RentalSpaceSetup label),
    ''' the campsite layout for every other type. byUnitType adds the Available column of the per
    ''' unit type grid.
    ''' </summary>
    Public Shared Function BuildAvailabilityGridDataTable(ByVal spaceType As String, ByVal byUnitType As Boolean) As DataTable
        Dim ds As New DataTable("Availability")
        If String.Equals(spaceType, RentalSpaceSetupDB.GetItem().CabinLabel, StringComparison.OrdinalIgnoreCase) Then
            For Each col As String In {"Cabin", "Type", "Location"}
                ds.Columns.Add(col, GetType(String))
            Next
            For Each col As String In {"BedRooms", "Sleeps", "Baths"}
                ds.Columns.Add(col, GetType(Integer))
            Next
            ds.Columns.Add("Amenities", GetType(String))
            ds.Columns.Add("Access", GetType(String))
            ds.Columns.Add("Max_Occup", GetType(Integer))
            ds.Columns.Add("Std_Occup", GetType(Integer))
        Else
            For Each col As String In {"site", "Type", "Elec", "Amps", "Water", "Sewer", "Cable", "Phone", "Location", "Access", "Amenities"}
                ds.Columns.Add(col, GetType(String))
            Next
            ds.Columns.Add("Max_Length", GetType(Single))
            ds.Columns.Add("Max_Width", GetType(Single))
            ds.Columns.Add("Std_Occup", GetType(Integer))
            ds.Columns.Add("Max_Occup", GetType(Integer))
            ds.Columns.Add("AccessTypes", GetType(String))
        End If
        ds.Columns.Add("AddDetail", GetType(String))
        ds.Columns.Add("SiteImg", GetType(String))
        If byUnitType Then ds.Columns.Add("Available", GetType(Integer))
        Return ds
    End Function

    ''' <summary>
    ''' One row per unit type, in the order the types first appear: column 0 holds the unit type
    ''' (the "site" a reserve-by-type booking names), the other columns come from the type's first
    ''' site, Available counts its sites in dt. AddDetail carries the type's description and, with
    ''' includeImageDetails, SiteImg its low resolution image.
    ''' </summary>
    Public Shared Function BuildSiteTypeData(ByVal criteria As SearchCriteria, ByVal dt As DataTable, ByVal includeImageDetails As Boolean) As DataTable
        Dim typeData As DataTable = BuildAvailabilityGridDataTable(criteria.SpaceType, True)
        Dim typeRows As New Dictionary(Of String, DataRow)
        For Each row As DataRow In dt.Rows
            Dim unitType As String = row("Type").ToString
            If typeRows.ContainsKey(unitType) Then
                typeRows(unitType)("Available") = CInt(typeRows(unitType)("Available")) + 1
            Else
                Dim dr As DataRow = typeData.NewRow
                For Each col As DataColumn In dt.Columns
                    If typeData.Columns.Contains(col.ColumnName) Then dr(col.ColumnName) = row(col)
                Next
                dr(0) = unitType
                dr("Available") = 1
                Dim description As SiteTypeDescription = SiteDB.GetSiteTypeDescription(criteria.SpaceType, unitType)
                If description IsNot Nothing Then
                    dr("AddDetail") = description.Description
                    If includeImageDetails AndAlso Not String.IsNullOrEmpty(description.lowResImage) Then dr("SiteImg") = New FileInfo(description.lowResImage).Name
                End If
                typeData.Rows.Add(dr)
                typeRows.Add(unitType, dr)
            End If
        Next
        Return typeData
    End Function

    ''' <summary>
    ''' Whether a ReservTbl row takes any night from startDate to the night before endDate.
    ''' </summary>
    Private Shared Function TakesNights(ByVal DataRecord As IDataRecord, ByVal startDate As Date, ByVal endDate As Date, ByVal reservationNumber As Integer, ByVal groupResNumber As Integer) As Boolean
        If GetDbString(DataRecord, "Status") = "Cancelled" Then Return False
        If GetDbInt(DataRecord, "ResNum") = reservationNumber Then Return False
        If GetDbInt(DataRecord, "GroupResNum") = groupResNumber Then Return False
        Return GetDbDate(DataRecord, "CheckIn").Date < endDate.Date AndAlso GetDbDate(DataRecord, "CheckOut").Date > startDate.Date
    End Function

    ''' <summary>
    ''' The SiteTbl row against the request: unit type, site, location, pets, access, the hook-ups
    ''' asked for (unless ShowAll), amperage and the rig's size (a MaxLength or MaxWidth of 0 sets
    ''' no limit).
    ''' </summary>
    Private Shared Function SiteFits(ByVal DataRecord As IDataRecord, ByVal criteria As SearchCriteria, ByVal filterForAmps As Boolean) As Boolean
        If criteria.SubType <> "" AndAlso GetDbString(DataRecord, "UnitType") <> criteria.SubType Then Return False
        If criteria.SiteNumber <> "" AndAlso GetDbString(DataRecord, "SiteNum") <> criteria.SiteNumber Then Return False
        If criteria.Location <> "" AndAlso GetDbString(DataRecord, "Location") <> criteria.Location Then Return False
        If criteria.Pets AndAlso GetDbInt(DataRecord, "NoPets") = 1 Then Return False

        If criteria.Acccessability.UsesAccessability Then
            Dim access As Integer = GetDbInt(DataRecord, "SiteAccess")
            If Not ((criteria.Acccessability.PullThrough AndAlso access = 0) OrElse (criteria.Acccessability.BackIn AndAlso (access = 1 OrElse access = 2))) Then Return False
        End If

        With criteria.HookUps
            If Not .ShowAll Then
                If .Electric AndAlso Not GetDbBoolean(DataRecord, "HookupElec") Then Return False
                If .Water AndAlso Not GetDbBoolean(DataRecord, "HookupWater") Then Return False
                If .Sewer AndAlso Not GetDbBoolean(DataRecord, "HookupSewer") Then Return False
                If .Cable AndAlso Not GetDbBoolean(DataRecord, "HookupCable") Then Return False
                If .Phone AndAlso Not GetDbBoolean(DataRecord, "HookupPhone") Then Return False
            End If
        End With

        If filterForAmps AndAlso criteria.RigInfo.Amps > 0 Then
            Dim site As New Site With {.Amps = GetDbString(DataRecord, "HookupElecAmps")}
            If Not site.AcceptsAmps(criteria.RigInfo.Amps) Then Return False
        End If

        Dim maxLength As Single = GetDbSingle(DataRecord, "MaxLength")
        Dim maxWidth As Single = GetDbSingle(DataRecord, "MaxWidth")
        If maxLength > 0 AndAlso criteria.RigInfo.UnitLength > maxLength Then Return False
        If maxWidth > 0 AndAlso criteria.RigInfo.UnitWidth > maxWidth Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Adds the site's row the way Service1.GetGroupAvailability fills it.
    ''' </summary>
    Private Shared Sub AddGridRow(ByVal ds As DataTable, ByVal DataRecord As IDataRecord, ByVal siteDetailsDisp As Integer)
        Dim checkmark As String = ChrW(9632)
        Dim dr As DataRow = ds.NewRow
        Dim access As Integer = GetDbInt(DataRecord, "SiteAccess")
        dr(0) = GetDbString(DataRecord, "SiteNum")
        dr("Type") = GetDbString(DataRecord, "UnitType")
        dr("Location") = GetDbString(DataRecord, "Location")
        dr("Amenities") = GetDbString(DataRecord, "Amenities")
        If dr("Amenities") = "" Then dr("Amenities") = " "
        dr("Std_Occup") = GetDbInt(DataRecord, "StdOccup")
        dr("Max_Occup") = GetDbInt(DataRecord, "MaxOccup")
        If ds.Columns.Contains("Cabin") Then
            dr("BedRooms") = GetDbInt(DataRecord, "BedRooms")
            dr("Sleeps") = GetDbInt(DataRecord, "NumSleeps")
            dr("Baths") = GetDbInt(DataRecord, "Baths")
            dr("Access") = If(access = 0, "HC", "Std")
        Else
            dr("Elec") = If(GetDbBoolean(DataRecord, "HookupElec"), checkmark, " ")
            dr("Amps") = GetDbString(DataRecord, "HookupElecAmps")
            If dr("Amps") = "" Then dr("Amps") = "N/A"
            dr("Water") = If(GetDbBoolean(DataRecord, "HookupWater"), checkmark, " ")
            dr("Sewer") = If(GetDbBoolean(DataRecord, "HookupSewer"), checkmark, " ")
            dr("Cable") = If(GetDbBoolean(DataRecord, "HookupCable"), checkmark, " ")
            dr("Phone") = If(GetDbBoolean(DataRecord, "HookupPhone"), checkmark, " ")
            If access = 0 Then
                dr("Access") = "PT"
            ElseIf access = 1 Or access = 2 Then
                dr("Access") = "BI"
            Else
                dr("Access") = "N/A"
            End If
            dr("Max_Length") = GetDbSingle(DataRecord, "MaxLength")
            dr("Max_Width") = GetDbSingle(DataRecord, "MaxWidth")
            dr("AccessTypes") = GetDbString(DataRecord, "AccessTypes")
            If dr("AccessTypes") = "" Then dr("AccessTypes") = " "
        End If
        dr("AddDetail") = ""
        dr("SiteImg") = ""
        If siteDetailsDisp <> 0 Then
            dr("AddDetail") = GetDbString(DataRecord, "AddDetails")
            If GetDbString(DataRecord, "Image") <> "" Then dr("SiteImg") = New FileInfo(GetDbString(DataRecord, "Image")).Name
        End If
        ds.Rows.Add(dr)
    End Sub

    ''' <summary>
    ''' WebResSetup.DetailsPopUp, read only from database version 22 on (0 before).
    ''' </summary>
    Private Shared Function GetSiteDetailsDisplay() As Integer
        Dim dbDB As New DatabaseDB
        If dbDB.GetSingleNumberValue("Select Top 1 * FROM SystemTbl2", "DBMajorVer") < 22 Then Return 0
        Return dbDB.GetSingleNumberValue("Select Top 1 * FROM WebResSetup", "DetailsPopUp")
    End Function

End Class
