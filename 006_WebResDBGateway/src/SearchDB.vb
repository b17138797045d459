' Runs the reservation search. GetItems takes a condition built by the caller, joins reservations
' to guest history, site, rig link and rig info, and maps each row into a ResSearchResult. Every
' call goes through one DataAccess instance shared by the class. The result is a
' ResSearchResultList, or Nothing when nothing matches.
Imports WebRes.BO.BusinessObjects
Imports System.Data.Common
Imports WebRes.DB.Database
Imports WebRes.Util
Imports WebRes.Util.Globals
Imports WebRes.Util.Globals.ENUMS

Public Class SearchDB
    Inherits BaseDB

    '#Region "Class Level Variables"
    Private Shared ReadOnly _db As New DataAccess()
    '#End Region

    '#Region "Get Methods"
    Public Shared Function GetItems(ByVal whereClause As String) As ResSearchResultList
        Dim resSearchResultList As ResSearchResultList = Nothing

        ' A null or empty condition returns every reservation. Otherwise the condition is prefixed
        ' with WHERE and must use the query's aliases a, b, s, rl and r; for example "a.ResNum =
        ' 5" becomes " WHERE a.ResNum = 5".
        If Not String.IsNullOrEmpty(whereClause) Then
            whereClause = " WHERE " + whereClause
        Else
            whereClause = ""
        End If

        ' LEFT JOINs keep reservations that have no guest, site or rig, and the fields from
        ' missing tables come back null. Each parenthesised join wraps the one before it. The
        ' site's UnitType is aliased SubType so it does not clash with the rig's UnitType.
        Dim sql = "SELECT a.ResNum, a.AttentionRequired, a.ChargeRate, a.WebOrderNumber, a.GuestID, a.CheckIn, a.CheckOut, a.ResType,a.ResCategories, a.SiteNum, a.GroupName, a.DateMade, a.MasterResNum, a.status, b.LastName, b.FirstName, b.GuestLists, r.UnitType, s.UnitType as SubType " +
                  "FROM (((ReservTbl AS a LEFT JOIN GuestHistoryTbl AS b ON a.GuestID = b.GuestID) LEFT JOIN SiteTbl AS s ON a.SiteNum = s.SiteNum) LEFT JOIN RigLinkTbl AS rl ON a.ResNum = rl.ResNumber) LEFT JOIN RigInfoTbl AS r ON rl.RigID = r.RowID" +
                  whereClause

        Using idrResSearchResults As DbDataReader = _db.GetReader(sql)

            While idrResSearchResults.Read
                ' The list is created only on the first row, so a search with no matches returns
                ' Nothing.
                If resSearchResultList Is Nothing Then
                    resSearchResultList = New ResSearchResultList()
                End If

                resSearchResultList.Add(FillResSearchResultObject(idrResSearchResults))
            End While

        End Using

        Return resSearchResultList
    End Function
    '#End Region

    '#Region "Fill Object"
    Private Shared Function FillResSearchResultObject(ByVal DataRecord As IDataRecord) As ResSearchResult
        Dim ResSearchResultList As New ResSearchResult()

        With ResSearchResultList
            .ReservationNumber = GetDbInt(DataRecord, "ResNum")
            .WebOrderNumber = GetDbInt(DataRecord, "WebOrderNumber")
            .GuestID = GetDbInt(DataRecord, "GuestID")
            .LastName = GetDbString(DataRecord, "LastName")
            .FirstName = GetDbString(DataRecord, "FirstName")
            .CheckInDate = GetDbDate(DataRecord, "CheckIn")
            .CheckOutDate = GetDbDate(DataRecord, "CheckOut")
            .RentalSpaceType = GetDbString(DataRecord, "ResType")
            ' SiteNum is read as a string, so site numbers that contain letters are kept as they
            ' are.
            .RentalSpace = GetDbString(DataRecord, "SiteNum")
            ' This UnitType is r.UnitType, the rig's unit type, because the site's column was
            ' renamed SubType in the SELECT.
            .Rig = GetDbString(DataRecord, "UnitType")
            .GroupName = GetDbString(DataRecord, "GroupName")
            .DateMade = GetDbDate(DataRecord, "DateMade")
            .GuestLists = GetDbString(DataRecord, "GuestLists")
            .MasterResNumber = GetDbInt(DataRecord, "MasterResNum")
        End With

        Return ResSearchResultList
    End Function
    '#End Region
End Class
