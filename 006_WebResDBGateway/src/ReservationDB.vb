Imports System.Data.Common
Imports WebRes.BO.BusinessObjects
Imports WebRes.DB.Database

''' <summary>
''' Gateway for ReservTbl read as full Reservation objects, and the daily counts of the close-out.
''' A stay takes the nights from CheckIn up to, not including, CheckOut; rows with Status
''' 'Cancelled' take none. GuestID above 0 or -2 (a group's block) is a rented stay, 0 a site in
''' maintenance.
''' </summary>
Public Class ReservationDB
    Inherits BaseDB

    ''' <summary>
    ''' whereClause is appended to "SELECT * FROM ReservTbl ". Returns Nothing when no row matches.
    ''' </summary>
    Public Shared Function GetItems(ByVal whereClause As String) As ReservationList
        Dim retList As ReservationList = Nothing
        Dim dataAccess As New DataAccess
        Using dbReader As DbDataReader = dataAccess.GetReader("SELECT * FROM ReservTbl " & whereClause)
            While dbReader.Read
                If retList Is Nothing Then retList = New ReservationList
                retList.Add(FillReservationObject(dbReader, True))
            End While
        End Using
        Return retList
    End Function

    Public Shared Function GetItemsByGuest(ByVal guestID As Integer) As ReservationList
        Return GetItemsByGuest(guestID, True)
    End Function

    ''' <summary>
    ''' The guest's checked-in reservations, or Nothing when there are none.
    ''' </summary>
    Public Shared Function GetItemsByGuest(ByVal guestID As Integer, ByVal includeNotes As Boolean) As ReservationList
        Dim retList As ReservationList = Nothing
        Dim dataAccess As New DataAccess
        Using dbReader As DbDataReader = dataAccess.GetReader("ReservTbl", "GuestID", guestID)
            While dbReader.Read
                If GetDbString(dbReader, "Status") = "Checked In" Then
                    If retList Is Nothing Then retList = New ReservationList
                    retList.Add(FillReservationObject(dbReader, includeNotes))
                End If
            End While
        End Using
        Return retList
    End Function

    ''' <summary>
    ''' The reservations of the site that take a night from startDate to endDate (no end: any
    ''' night from startDate on), cancelled ones left out. Never Nothing.
    ''' </summary>
    Public Shared Function GetItemsBySite(ByVal siteNumber As String, ByVal siteType As String, ByVal startDate As Date, ByVal endDate As Date?) As ReservationList
        Dim retList As New ReservationList
        Dim dataAccess As New DataAccess
        Using dbReader As DbDataReader = dataAccess.GetReader("ReservTbl", "SiteNum", siteNumber)
            While dbReader.Read
                If GetDbString(dbReader, "ResType") = siteType AndAlso GetDbString(dbReader, "Status") <> "Cancelled" _
                   AndAlso GetDbDate(dbReader, "CheckOut").Date > startDate.Date _
                   AndAlso (Not endDate.HasValue OrElse GetDbDate(dbReader, "CheckIn").Date <= endDate.Value.Date) Then
                    retList.Add(FillReservationObject(dbReader, False))
                End If
            End While
        End Using
        Return retList
    End Function

    ''' <summary>
    ''' The reservations arriving on checkInDate, or Nothing when there are none.
    ''' </summary>
    Public Shared Function GetItemsByCheckInDate(ByVal checkInDate As String) As ReservationList
        Dim retList As ReservationList = Nothing
        Dim dataAccess As New DataAccess
        Using dbReader As DbDataReader = dataAccess.GetReader("ReservTbl", "CheckIn", CDate(checkInDate).Date)
            While dbReader.Read
                If retList Is Nothing Then retList = New ReservationList
                retList.Add(FillReservationObject(dbReader, True))
            End While
        End Using
        Return retList
    End Function

    ''' <summary>
    ''' Returns Nothing when no row has this ResNum.
    ''' </summary>
    Public Shared Function GetItem(ByVal reservationNumber As Integer, ByVal includeNotes As Boolean) As Reservation
        Dim retReservation As Reservation = Nothing
        Dim dataAccess As New DataAccess
        Using dbReader As DbDataReader = dataAccess.GetReader("ReservTbl", "ResNum", reservationNumber)
            While dbReader.Read
                retReservation = FillReservationObject(dbReader, includeNotes)
            End While
        End Using
        Return retReservation
    End Function

    ''' <summary>
    ''' Updates the ReservTbl row and its notes row, both keyed on ResNum, in one transaction.
    ''' </summary>
    Public Shared Function SaveItem(ByVal reservation As Reservation) As Boolean
        Dim dataAccess As New DataAccess
        Try
            dataAccess.BeginTransaction()
            dataAccess.ExecuteNonQuery("ReservTbl", DataAccess.ExecuteType.Update, reservation.DBParams, "ResNum", False)
            dataAccess.ExecuteNonQuery("ResNotesTbl", DataAccess.ExecuteType.Update, reservation.Notes.DBParams, "ResNum", False)
            dataAccess.CommitTransaction()
            Return True
        Catch ex As Exception
            dataAccess.RollbackTransaction()
            Return False
        End Try
    End Function

    Public Shared Function AddItem(ByVal reservation As Reservation) As Boolean
        Dim dataAccess As New DataAccess
        Try
            dataAccess.BeginTransaction()
            dataAccess.ExecuteNonQuery("ReservTbl", DataAccess.ExecuteType.Create, reservation.DBParams, "ResNum", False)
            dataAccess.CommitTransaction()
            Return True
        Catch ex As Exception
            dataAccess.RollbackTransaction()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the reservation row and its notes row; False when there was no reservation row.
    ''' </summary>
    Public Shared Function DeleteItem(ByVal reservationNumber As Integer) As Boolean
        Dim dataAccess As New DataAccess
        Dim params As New DBParamList
        params.Add(New ColumnNameValuePair("ResNum", reservationNumber))
        Try
            dataAccess.BeginTransaction()
            Dim deleted As Integer = dataAccess.ExecuteNonQuery("ReservTbl", DataAccess.ExecuteType.Delete, params, "ResNum")
            dataAccess.ExecuteNonQuery("ResNotesTbl", DataAccess.ExecuteType.Delete, params, "ResNum")
            dataAccess.CommitTransaction()
            Return deleted > 0
        Catch ex As Exception
            dataAccess.RollbackTransaction()
            Return False
        End Try
    End Function

#Region " Daily counts "

    ''' <summary>
    ''' One row per SiteType and UnitType pair of SiteTbl: its sites, and the stays on the night
    ''' of chargeDate in maintenance and rented, with their people (adults and children, pets not
    ''' counted).
    ''' </summary>
    Public Shared Function GetOccupancy(ByVal chargeDate As Date) As List(Of CWOccupancy)
        Dim occupancy As New List(Of CWOccupancy)
        Dim siteList As SiteList = SiteDB.GetDistictSiteTypes()
        If siteList Is Nothing Then Return occupancy
        For Each s As Site In siteList
            occupancy.Add(New CWOccupancy(chargeDate, s.SiteType, s.UnitType, SiteDB.GetSiteCount(s.SiteType, s.UnitType), 0, 0, 0))
        Next

        FillDateTable(chargeDate, chargeDate)
        Dim sql As String = "SELECT ResType as sType, UnitType AS SubType, " &
                "Count(IIF(resnum IS NOT NULL AND (GuestID > 0 OR GuestID = -2), 1, NULL)) AS Rented, " &
                "Count(IIF(resnum IS NOT NULL AND GuestID = 0, 1, NULL)) AS Maint, " &
                "Sum(Adults) As TotalAdults, Sum(Children) as TotalChildren, Sum(FreeChildren) as TotalFreeChildren " &
                "FROM (DateTable " &
                "INNER JOIN Reservtbl ON ReservTbl.checkin <= DateTable.Date And ReservTbl.checkout > DateTable.Date) " &
                "LEFT JOIN SiteTbl ON ReservTbl.ResType = SiteTbl.SiteType And ReservTbl.SiteNum = SiteTbl.SiteNum " &
                "WHERE (Status Is NULL Or Not status = 'Cancelled') " &
                "GROUP BY ResType, UnitType"
        Dim dataAccess As New DataAccess
        Using dbReader As DbDataReader = dataAccess.GetReader(sql)
            While dbReader.Read
                For Each item As CWOccupancy In occupancy
                    If item.SpaceType = GetDbString(dbReader, "sType") And item.SubType = GetDbString(dbReader, "SubType") Then
                        item.Rented = GetDbInt(dbReader, "Rented")
                        item.Maintenance = GetDbInt(dbReader, "Maint")
                        item.TotalPeople = GetDbInt(dbReader, "TotalAdults") + GetDbInt(dbReader, "TotalChildren") + GetDbInt(dbReader, "TotalFreeChildren")
                        Exit For
                    End If
                Next
            End While
        End Using
        Return occupancy
    End Function

    ''' <summary>
    ''' Rented stays arriving from startDate to endDate.
    ''' </summary>
    Public Shared Function CountCheckins(ByVal startDate As Date, ByVal endDate As Date) As Integer
        Return CountOverDates(startDate, endDate, "ReservTbl ON ReservTbl.CheckIn = DateTable.Date WHERE (GuestID > 0 OR GuestID = -2) AND (Status Is NULL Or Not Status = 'Cancelled')")
    End Function

    Public Shared Function CountCheckOuts(ByVal startDate As Date, ByVal endDate As Date) As Integer
        Return CountOverDates(startDate, endDate, "ReservTbl ON ReservTbl.CheckOut = DateTable.Date WHERE (GuestID > 0 OR GuestID = -2) AND (Status Is NULL Or Not Status = 'Cancelled')")
    End Function

    ''' <summary>
    ''' Standard (not online) reservations made from startDate to endDate.
    ''' </summary>
    Public Shared Function CountReservations(ByVal startDate As Date, ByVal endDate As Date) As Integer
        Return CountOverDates(startDate, endDate, "ReservTbl ON ReservTbl.DateMade = DateTable.Date WHERE WebOrderNumber = 0 AND (GuestID > 0 OR GuestID = -2)")
    End Function

    Public Shared Function CountWebReservations(ByVal startDate As Date, ByVal endDate As Date) As Integer
        Return CountOverDates(startDate, endDate, "ReservTbl ON ReservTbl.DateMade = DateTable.Date WHERE WebOrderNumber <> 0")
    End Function

    ''' <summary>
    ''' CancelTbl rows of type 'Cancel' made on chargeDate, at any time of the day.
    ''' </summary>
    Public Shared Function CountCancellations(ByVal chargeDate As Date) As Integer
        Return CountOverDates(chargeDate, chargeDate, "CancelTbl ON DateValue(CancelTbl.Date) = DateTable.Date WHERE CancelType = 'Cancel'")
    End Function

    ''' <summary>
    ''' Counts the rows of "DateTable INNER JOIN " &amp; joinAndWhere over the days from startDate
    ''' to endDate.
    ''' </summary>
    Private Shared Function CountOverDates(ByVal startDate As Date, ByVal endDate As Date, ByVal joinAndWhere As String) As Integer
        FillDateTable(startDate, endDate)
        Dim dbD As New DatabaseDB
        Return dbD.GetSingleNumberValue("SELECT Count(*) AS Total FROM DateTable INNER JOIN " & joinAndWhere, "Total")
    End Function

    ''' <summary>
    ''' Refills the scratch DateTable with one row per day from startDate to endDate, as
    ''' DashboardManager does.
    ''' </summary>
    Private Shared Sub FillDateTable(ByVal startDate As Date, ByVal endDate As Date)
        Dim dataAccess As New DataAccess
        Try
            dataAccess.BeginTransaction()
            dataAccess.ExecuteNonQuery("Delete From DateTable")
            Dim day As Date = startDate.Date
            Do Until day > endDate.Date
                Dim params As New DBParamList
                params.Add(New ColumnNameValuePair("Date", day))
                dataAccess.ExecuteNonQuery("DateTable", DataAccess.ExecuteType.Create, params, "Date")
                day = day.AddDays(1)
            Loop
            dataAccess.CommitTransaction()
        Catch ex As Exception
            dataAccess.RollbackTransaction()
            Throw ex
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Each row also reads its site, guest, camping unit, vehicles and, with includeNotes, notes.
    ''' A GuestID with no guest row (a hold or a group's block) gets a Guest carrying only that ID.
    ''' </summary>
    Private Shared Function FillReservationObject(ByVal DataRecord As IDataRecord, ByVal includeNotes As Boolean) As Reservation
        Dim retObject As New Reservation
        retObject.ReservationNumber = GetDbInt(DataRecord, "ResNum")
        retObject.WebReservationNumber = GetDbInt(DataRecord, "WebOrderNumber")
        retObject.RentalSpace = SiteDB.GetItem(GetDbString(DataRecord, "SiteNum"), GetDbString(DataRecord, "ResType"))
        retObject.CampingUnit = CampingUnitDB.GetItemByReservation(retObject.ReservationNumber)
        retObject.Vehicles = VehicleDB.GetItemsByReservation(retObject.ReservationNumber)
        If includeNotes Then
            retObject.Notes = ReservationNotesDB.GetItem(retObject.ReservationNumber)
        Else
            retObject.Notes = New ReservationNote("")
        End If

        Dim guestID As Integer = GetDbInt(DataRecord, "GuestID")
        retObject.Guest = GuestDB.GetItemByID(guestID, False)
        If retObject.Guest Is Nothing Then retObject.Guest = New Guest With {.GuestID = guestID}

        retObject.GroupReservationNumber = GetDbInt(DataRecord, "GroupResNum")
        retObject.GroupNumber = GetDbInt(DataRecord, "GroupNum")
        retObject.GroupCount = GetDbInt(DataRecord, "GroupResNumTot")
        retObject.GroupName = GetDbString(DataRecord, "GroupName")
        retObject.MasterResNumber = GetDbInt(DataRecord, "MasterResNum")
        retObject.CheckInDate = GetDbDate(DataRecord, "CheckIn")
        retObject.CheckOutDate = GetDbDate(DataRecord, "CheckOut")
        retObject.DateMade = GetDbDate(DataRecord, "DateMade")
        retObject.SaleDate = GetDbDate(DataRecord, "SaleDate")
        retObject.WebTransDate = GetDbDate(DataRecord, "WebTransDate")
        retObject.Adults = GetDbInt(DataRecord, "Adults")
        retObject.Children = GetDbInt(DataRecord, "Children")
        retObject.FreeChildren = GetDbInt(DataRecord, "FreeChildren")
        retObject.Pets = GetDbInt(DataRecord, "Pets")
        retObject.ChargeRate = GetDbInt(DataRecord, "ChargeRate")
        retObject.ChargeSeason = GetDbString(DataRecord, "ChargeSeason")
        retObject.ChargeEntireStay = GetDbBoolean(DataRecord, "ChargeEntireStay")
        retObject.RateCode = GetDbString(DataRecord, "RateCode")
        retObject.RequestedSite = GetDbInt(DataRecord, "RequestedSite")
        retObject.AttentionRequired = GetDbInt(DataRecord, "AttentionRequired")
        retObject.Maintenance = GetDbInt(DataRecord, "Maintenance")
        retObject.EmployeeName = GetDbString(DataRecord, "Employee")
        retObject.NoTax = GetDbInt(DataRecord, "NoTax")
        retObject.ReservationStatus = GetDbString(DataRecord, "Status")
        retObject.ConfirmationLetterNotes = GetDbString(DataRecord, "ConfLetNotes")
        retObject.DepositLetterNotes = GetDbString(DataRecord, "DepLetNotes")
        retObject.ThankYouLetterNotes = GetDbString(DataRecord, "ThankLetNotes")
        retObject.CancelationNotes = GetDbString(DataRecord, "CancelNotes")
        retObject.DepositAmountRequested = GetDbSingle(DataRecord, "DepositAmountRequested")
        retObject.ConfirmationLetterPrinted = GetDbBoolean(DataRecord, "ConfLetterPrinted")
        retObject.GCID = GetDbInt(DataRecord, "GCID")
        retObject.Balance = GetDbSingle(DataRecord, "Balance")
        retObject.No6thFree = GetDbInt(DataRecord, "No6thFree")
        retObject.No7thFree = GetDbInt(DataRecord, "No7thFree")
        retObject.LockRates = GetDbInt(DataRecord, "LockRates")
        retObject.Tow = GetDbString(DataRecord, "Tow")
        retObject.ReminderSent = GetDbInt(DataRecord, "ReminderSent")
        If Not IsDBNull(DataRecord("GuestConfirmDT")) Then retObject.GuestConfirmDT = GetDbDate(DataRecord, "GuestConfirmDT")
        Return retObject
    End Function

End Class
