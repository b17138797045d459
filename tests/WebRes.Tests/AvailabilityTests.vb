' Exercises availability checks, site searches, reservation storage and daily counts against the
' database set up by TestDatabase.Create. Sites are written straight to SiteTbl through
' DataAccess, and reservations go in through ReservationDB.AddItem. ProceduresDB and ReservationDB
' are then queried, and the answers are compared with what the dates and flags imply. Every stay
' is built around June 10, 2030, and most of them cover two nights.
Imports WebRes.BO.BusinessObjects
Imports WebRes.DB.Database
Imports WebRes.DB.Gateway
Imports Xunit

''' <summary>
''' Site availability (ProceduresDB) and reservations (ReservationDB) through the database
''' stand-in. Sites are numbered in the order they are added, which is the order searches list them.
''' </summary>
Public Class AvailabilityTests

    Private ReadOnly June10 As Date = #6/10/2030#
    ''' <summary>
    ''' Gives each added site its Number, so sites are numbered 1, 2, 3 in the order they are added.
    ''' </summary>
    Private siteCount As Integer

    Public Sub New()
        ' xUnit makes a new instance of the class for each test, so this runs before every test.
        TestDatabase.Create()
    End Sub

    ''' <summary>
    ''' Each text column is filled with an empty string. The optional change runs before the row is
    ''' written, so its overrides reach the table.
    ''' </summary>
    Private Sub AddSite(siteNumber As String, unitType As String, Optional change As Action(Of Site) = Nothing)
        siteCount += 1
        Dim site As New Site With {.Number = siteCount, .SiteNumber = siteNumber, .SiteType = "Campsite", .UnitType = unitType, .Amps = "", .AccessTypes = "",
                                   .Amenities = "", .Location = "", .Notes = "", .Letter = "", .Image = "", .CleanFee = "", .StandardOccupancy = 4}
        If change IsNot Nothing Then change(site)
        Call New DataAccess().ExecuteNonQuery("SiteTbl", DataAccess.ExecuteType.Create, site.DBParams, "SiteNum")
    End Sub

    ''' <summary>
    ''' The stay ends nights days after checkIn. For example, June10 with 2 nights checks out on
    ''' June 12. The group number equals the reservation number unless a test changes it.
    ''' </summary>
    Private Shared Function NewReservation(resNum As Integer, siteNumber As String, checkIn As Date, nights As Integer) As Reservation
        Return New Reservation With {.ReservationNumber = resNum, .GroupReservationNumber = resNum, .Adults = 2,
                                     .RentalSpace = New Site With {.SiteNumber = siteNumber, .SiteType = "Campsite"},
                                     .Guest = New Guest With {.GuestID = 5}, .CheckInDate = checkIn, .CheckOutDate = checkIn.AddDays(nights)}
    End Function

    Private Shared Sub AddReservation(res As Reservation)
        Assert.True(ReservationDB.AddItem(res))
    End Sub

    ''' <summary>
    ''' The search runs over June 10 to June 12, with dates passed as text in the current culture.
    ''' The result is the first column of each row, in the order returned.
    ''' </summary>
    Private Function Search(Optional change As Action(Of SearchCriteria) = Nothing, Optional filterForAmps As Boolean = False) As String()
        Dim criteria As New SearchCriteria With {.SpaceType = "Campsite", .StartDate = June10.ToString, .EndDate = June10.AddDays(2).ToString}
        If change IsNot Nothing Then change(criteria)
        Return (From r As DataRow In ProceduresDB.SUCRSAvailability(criteria, filterForAmps).Rows Select CStr(r(0))).ToArray
    End Function

    <Fact>
    Public Sub StaysMeetingOnTheCheckOutDayDoNotOverlap()
        AddReservation(NewReservation(1, "A1", June10, 2))
        ' The -1 is passed where a reservation number to leave out goes, and no reservation here
        ' has that number. The stay is June 10 to 12, so June 12–14 and June 8–10 only touch its
        ' ends, while June 11–13 and June 9–15 overlap it.
        Assert.True(ProceduresDB.SUCRSAvailable("A1", "Campsite", June10.AddDays(2), June10.AddDays(4), -1))
        Assert.True(ProceduresDB.SUCRSAvailable("A1", "Campsite", June10.AddDays(-2), June10, -1))
        Assert.False(ProceduresDB.SUCRSAvailable("A1", "Campsite", June10.AddDays(1), June10.AddDays(3), -1))
        Assert.False(ProceduresDB.SUCRSAvailable("A1", "Campsite", June10.AddDays(-1), June10.AddDays(5), -1))
        ' The same site number under another type is treated as a different space.
        Assert.True(ProceduresDB.SUCRSAvailable("A1", "Cabin", June10, June10.AddDays(2), -1))
    End Sub

    <Fact>
    Public Sub OwnReservationAndOwnGroupAreNotCounted()
        Dim res As Reservation = NewReservation(1, "A1", June10, 2)
        res.GroupReservationNumber = 7
        AddReservation(res)
        ' The stay is reservation 1, so passing 1 leaves it out. SUCRSAvailable2 also takes a
        ' group number: group -1 still sees the stay, and its own group 7 does not.
        Assert.True(ProceduresDB.SUCRSAvailable("A1", "Campsite", June10, June10.AddDays(2), 1))
        Assert.False(ProceduresDB.SUCRSAvailable2("A1", "Campsite", June10, June10.AddDays(2), 2, -1))
        Assert.True(ProceduresDB.SUCRSAvailable2("A1", "Campsite", June10, June10.AddDays(2), 2, 7))
    End Sub

    <Fact>
    Public Sub CancelledStaysFreeTheSiteHoldsDoNot()
        Dim cancelled As Reservation = NewReservation(1, "A1", June10, 2)
        cancelled.ReservationStatus = "Cancelled"
        AddReservation(cancelled)
        Dim hold As Reservation = NewReservation(2, "A2", June10, 2)
        ' A guest ID of -1 marks a hold, which still blocks A2.
        hold.Guest.GuestID = -1
        AddReservation(hold)
        Assert.True(ProceduresDB.SUCRSAvailable("A1", "Campsite", June10, June10.AddDays(2), -1))
        Assert.False(ProceduresDB.SUCRSAvailable("A2", "Campsite", June10, June10.AddDays(2), -1))
    End Sub

    <Fact>
    Public Sub SearchGivesTheFreeSitesOfTheTypeAndSubType()
        AddSite("A1", "RV")
        AddSite("A2", "Tent")
        AddSite("A3", "RV")
        AddSite("C1", "Deluxe", Sub(s) s.SiteType = "Cabin")
        ' A3 is taken June 11–14, which overlaps the searched nights. C1 is a Cabin, so the
        ' Campsite search leaves it out.
        AddReservation(NewReservation(1, "A3", June10.AddDays(1), 3))
        Assert.Equal({"A1", "A2"}, Search())
        Assert.Equal({"A1"}, Search(Sub(c) c.SubType = "RV"))
    End Sub

    <Fact>
    Public Sub SearchAsksForHookUpsUnlessShowAll()
        ' A1 is the only site with water. Setting ShowAll in the second search drops the hook-up
        ' filter.
        AddSite("A1", "RV", Sub(s) s.HookUpWater = True)
        AddSite("A2", "RV")
        Assert.Equal({"A1"}, Search(Sub(c) c.HookUps.Water = True))
        Assert.Equal({"A1", "A2"}, Search(Sub(c)
                                              c.HookUps.Water = True
                                              c.HookUps.ShowAll = True
                                          End Sub))
    End Sub

    <Fact>
    Public Sub SearchFiltersAmpsOnlyWhenAsked()
        ' A1 lists 30 among its amps and A2 does not. The amps only narrow the result when
        ' filterForAmps is True.
        AddSite("A1", "RV", Sub(s) s.Amps = "30/50")
        AddSite("A2", "RV", Sub(s) s.Amps = "50")
        Assert.Equal({"A1"}, Search(Sub(c) c.RigInfo.Amps = 30, True))
        Assert.Equal({"A1", "A2"}, Search(Sub(c) c.RigInfo.Amps = 30, False))
    End Sub

    <Fact>
    Public Sub SearchKeepsTheRigWithinMaxLengthAndWidth()
        ' A 35 by 8 rig fits A1 (40 by 10) but is too long for A2 (30). Making the rig 12 wide
        ' exceeds A1's width, and A2 is still too short.
        AddSite("A1", "RV", Sub(s)
                                s.MaxLength = 40
                                s.MaxWidth = 10
                            End Sub)
        AddSite("A2", "RV", Sub(s) s.MaxLength = 30)
        Assert.Equal({"A1"}, Search(Sub(c)
                                        c.RigInfo.UnitLength = 35
                                        c.RigInfo.UnitWidth = 8
                                    End Sub))
        Assert.Empty(Search(Sub(c)
                                c.RigInfo.UnitLength = 35
                                c.RigInfo.UnitWidth = 12
                            End Sub))
    End Sub

    <Fact>
    Public Sub ReserveByTypeRollsTheGridUpPerUnitType()
        AddSite("A1", "RV")
        AddSite("A2", "Tent")
        AddSite("A3", "RV")
        Dim criteria As New SearchCriteria With {.SpaceType = "Campsite", .StartDate = June10.ToString, .EndDate = June10.AddDays(2).ToString, .ReserveByType = True}
        Dim grid As DataTable = ProceduresDB.SUCRSAvailability(criteria)
        ' One row per unit type, holding the number of free sites: two RV and one Tent.
        Assert.Equal({"RV|2", "Tent|1"}, (From r As DataRow In grid.Rows Select r(0) & "|" & r("Available")).ToArray)
    End Sub

    <Fact>
    Public Sub ReservationRoundTrip()
        AddSite("A1", "RV")
        Dim res As Reservation = NewReservation(1, "A1", June10, 3)
        res.GroupName = "Smith Reunion"
        res.GroupReservationNumber = 9
        res.Balance = 120.5
        res.DateMade = June10.AddDays(-30)
        AddReservation(res)

        Dim found As Reservation = ReservationDB.GetItem(1, True)
        Assert.Equal("A1", found.RentalSpace.SiteNumber)
        Assert.Equal(June10.AddDays(3), found.CheckOutDate)
        Assert.Equal({"Smith Reunion", "9", "120.5", "2"}, {found.GroupName, CStr(found.GroupReservationNumber), CStr(found.Balance), CStr(found.Adults)})

        found.Balance = 80
        Assert.True(ReservationDB.SaveItem(found))
        ' 80.0! is a Single literal, so the comparison is against a Single Balance.
        Assert.Equal(80.0!, ReservationDB.GetItem(1, False).Balance)
        ' June 12 falls within the June 10–13 stay. June 13 is the check-out day and is not
        ' included.
        Assert.Single(ReservationDB.GetItemsBySite("A1", "Campsite", June10.AddDays(2), Nothing))
        Assert.Empty(ReservationDB.GetItemsBySite("A1", "Campsite", June10.AddDays(3), Nothing))

        Assert.True(ReservationDB.DeleteItem(1))
        Assert.Null(ReservationDB.GetItem(1, False))
    End Sub

    <Fact>
    Public Sub DailyCountsAndOccupancy()
        AddSite("A1", "RV")
        AddSite("A2", "RV")
        Dim standard As Reservation = NewReservation(1, "A1", June10, 2)
        standard.DateMade = June10
        AddReservation(standard)
        ' Guest ID 0 with no adults marks a maintenance stay, here June 9 to 12. The online stay,
        ' June 15–16, falls outside the checked day.
        Dim maintenance As Reservation = NewReservation(2, "A2", June10.AddDays(-1), 3)
        maintenance.Guest.GuestID = 0
        maintenance.Adults = 0
        AddReservation(maintenance)
        Dim online As Reservation = NewReservation(3, "A1", June10.AddDays(5), 1)
        online.WebReservationNumber = 77
        online.DateMade = June10
        AddReservation(online)
        ' Written straight to CancelTbl at 14:30 on June 10. No reservation 4 exists.
        Dim cancellation As New DBParamList From {New ColumnNameValuePair("ResNum", 4), New ColumnNameValuePair("Date", June10.AddHours(14.5)), New ColumnNameValuePair("CancelType", "Cancel")}
        Call New DataAccess().ExecuteNonQuery("CancelTbl", DataAccess.ExecuteType.Create, cancellation, "")

        Dim occupancy As CWOccupancy = ReservationDB.GetOccupancy(June10.AddDays(1)).Single
        ' On June 11, A1 is rented and A2 is under maintenance. Only the standard stay's two
        ' adults count as people.
        Assert.Equal({2, 1, 1, 2}, {occupancy.TotalUnits, occupancy.Rented, occupancy.Maintenance, occupancy.TotalPeople})
        Assert.Equal(1, ReservationDB.CountCheckins(June10, June10))
        Assert.Equal(0, ReservationDB.CountCheckOuts(June10, June10))
        ' The maintenance stay also ends on June 12, but the expected count is 1.
        Assert.Equal(1, ReservationDB.CountCheckOuts(June10.AddDays(2), June10.AddDays(2)))
        ' The standard and online stays were both made on June 10. One is expected in the
        ' reservation count and one in the web count, and the afternoon cancellation counts for
        ' that day.
        Assert.Equal({1, 1, 1}, {ReservationDB.CountReservations(June10, June10), ReservationDB.CountWebReservations(June10, June10), ReservationDB.CountCancellations(June10)})
    End Sub

End Class
