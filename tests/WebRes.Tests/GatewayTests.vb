' These tests make one round trip through each gateway. They write rows with the gateway or
' Insert, read them back, and check both the stored values and how NULL columns come out. Each
' test starts from a fresh database.
Imports WebRes.BO.BusinessObjects
Imports WebRes.DB.Database
Imports WebRes.DB.Gateway
Imports Xunit

''' <summary>
''' One round trip per gateway through the database stand-in. Rows written with columns left out
''' hold NULL, which BaseDB's readers turn into 0, "", False or Date.MinValue.
''' </summary>
Public Class GatewayTests

    Public Sub New()
        TestDatabase.Create()
    End Sub

    <Fact>
    Public Sub CampingUnitIsStoredAndLinkedToOneReservation()
        Dim oldUnit As New CampingUnit With {.GuestID = 7, .UnitType = "Tent"}
        Dim unit As New CampingUnit With {.GuestID = 7, .UnitType = "Travel Trailer", .UnitLength = 30, .UnitWidth = 8,
                                          .PlateInfo = "ABC 123", .SlideOutRear = True, .Amps = 50, .SecondAC = 1, .NumberOfSlideouts = 2}
        CampingUnitDB.AddItem(oldUnit)
        CampingUnitDB.AddItem(unit)
        ' Both units are linked to reservation 100, so the read-back shows which link
        ' GetItemByReservation returns.
        CampingUnitDB.LinkToReservation(oldUnit.ID, 100)
        CampingUnitDB.LinkToReservation(unit.ID, 100)
        unit.UnitLength = 32
        ' AddItem has set unit.ID, which lets SaveItem update the row already stored.
        CampingUnitDB.SaveItem(unit)

        Dim stored As CampingUnit = CampingUnitDB.GetItemByReservation(100)
        ' With two units linked, the one linked second is returned.
        Assert.Equal(unit.ID, stored.ID)
        Assert.Equal("Travel Trailer", stored.UnitType)
        Assert.Equal(32, stored.UnitLength)
        Assert.Equal("ABC 123", stored.PlateInfo)
        Assert.True(stored.SlideOutRear)
        Assert.False(stored.SlideOutFront)
        Assert.Equal(50, stored.Amps)
        Assert.Equal(1, stored.SecondAC)
        Assert.Equal(0, stored.UnitYear) ' a year of 0 is not written, so the column is NULL
        ' Both units belong to guest 7, whichever reservations they are linked to.
        Assert.Equal(2, CampingUnitDB.GetItemsByGuestID(7).Count)
        ' A reservation with no link returns Nothing, not an empty unit.
        Assert.Null(CampingUnitDB.GetItemByReservation(101))
    End Sub

    <Fact>
    Public Sub ReservationNoteIsAddedFoundAndSaved()
        Insert("ResNotesTbl", "ResNum", 5)
        ' A note row holding only ResNum reads back with an empty note.
        Assert.Equal("", ReservationNotesDB.GetItem(5).Note)
        Assert.True(ReservationNotesDB.NoteRecordExists(5))
        Assert.False(ReservationNotesDB.NoteRecordExists(6))

        ' SaveItem updates the existing row for 5, while AddItem inserts a new one for 6.
        ReservationNotesDB.SaveItem(New ReservationNote With {.ReservationNumber = 5, .Note = "Late arrival"})
        ReservationNotesDB.AddItem(New ReservationNote With {.ReservationNumber = 6, .Note = "Pull-through"})
        Assert.Equal("Late arrival", ReservationNotesDB.GetItem(5).Note)
        Assert.Equal("Pull-through", ReservationNotesDB.GetItem(6).Note)
        ' Even with no row for 7, GetItem returns a note that carries the requested number.
        Assert.Equal(7, ReservationNotesDB.GetItem(7).ReservationNumber)
    End Sub

    <Fact>
    Public Sub RatePeriodsAreFoundForEachNightOfAStay()
        Insert("RatePeriods", "RPID", 1, "Name", "Early", "Start", #1/1/2030#, "End", #1/10/2030#, "ResType", "Campsite", "RateType", "Standard", "6thFree", True)
        Insert("RatePeriods", "RPID", 2, "Name", "Late", "Start", #1/11/2030#, "End", #1/31/2030#, "ResType", "Campsite", "RateType", "Standard")
        Insert("RatePeriods", "RPID", 3, "Name", "Cabins", "Start", #1/1/2030#, "End", #1/31/2030#, "ResType", "Cabin", "RateType", "Standard")
        Insert("RatePeriods", "RPID", 4, "Name", "Market", "Start", #1/1/2030#, "End", #1/31/2030#, "ResType", "Campsite", "RateType", "Market")

        Dim stay As New WebReservation With {.RentalSpace = New Site With {.SiteType = "Campsite"},
                                             .CheckInDate = #1/9/2030#, .CheckOutDate = #1/12/2030#}
        ' Nights 1/9 and 1/10 fall in "Early" and 1/11 in "Late"; the Cabin and Market periods are
        ' skipped because of their type and rate type.
        Assert.Equal({1, 1, 2}, RatePeriodDB.GetItemsDaily(stay).Select(Function(p) p.ID).ToArray())
        stay.CheckInDate = #1/2/2030#
        stay.CheckOutDate = #1/20/2030#
        ' The 18 nights from 1/2 give three IDs, matching blocks starting 1/2, 1/9 and 1/16.
        Assert.Equal({1, 1, 2}, RatePeriodDB.GetItemsWeekly(stay).Select(Function(p) p.ID).ToArray())

        ' The time of day on the period's last date does not keep it from matching.
        Dim early As RatePeriod = RatePeriodDB.GetItem("Campsite", #1/10/2030 6:00:00 PM#, "Standard")
        Assert.Equal("Early", early.Name)
        Assert.Equal(#1/10/2030#, early.EndDate)
        Assert.True(early.SixthDayFree)
        Assert.False(early.SeventhDayFree) ' NULL
        ' The rate type picks the Market period even though the Standard period covers the same
        ' date.
        Assert.Equal(4, RatePeriodDB.GetItem("Campsite", #1/10/2030#, "Market").ID)
        Assert.Equal(3, RatePeriodDB.GetItemByName("Cabins").ID)
        ' No period covers 2/1, so the result is Nothing.
        Assert.Null(RatePeriodDB.GetItem("Campsite", #2/1/2030#, "Standard"))
    End Sub

    <Fact>
    Public Sub RentalSpaceLabelsFallBackToTheBuiltInNames()
        Dim db As New DataAccess
        db.ExecuteNonQuery("DELETE FROM RentalSpaceSetup") ' the settings row the set-up step writes
        ' With no settings row, the built-in label is used.
        Assert.Equal("Cabin", RentalSpaceSetupDB.GetItem().CabinLabel)
        Insert("RentalSpaceSetup", "CabinLabel", "Yurt")
        Dim setup As RentalSpaceSetup = RentalSpaceSetupDB.GetItem()
        Assert.Equal("Yurt", setup.CabinLabel)
        ' The row exists, but its NULL CampsiteLabel still falls back to the built-in name.
        Assert.Equal("Campsite", setup.CampsiteLabel) ' NULL
    End Sub

    <Fact>
    Public Sub CampChargesAreStoredTotalledAndDeleted()
        CampChargeDB.AddItems(New CampChargeList From {
            New CampCharge With {.ReservationNumber = 200, .ChargeDate = #6/1/2030#, .RateCode = "Daily", .Rate = 50, .Subtotal = 100,
                                 .ExtraAdults = 1, .ExtraAdultCharge = 10, .Pets = 2.5, .DateRange = "06/01-06/02", .SiteNum = "A1", .StayLength = 2, .DisplayLineID = 1},
            New CampCharge With {.ReservationNumber = 200, .ChargeDate = #6/1/2030#, .RateCode = "Tax1", .Subtotal = 8, .SiteNum = "A1", .DisplayLineID = 2}})
        Insert("CampChargesTbl", "ResNum", 201, "SubTotal", 30)
        Insert("DebitsTbl", "ResNum", 200, "SubTotal", 4.5, "Total", 5)
        ' A credit of 50 applied to reservation 200.
        Insert("CreditsTbl", "PaymentNumber", 1, "ResNum", 200, "AmountApplied", 50, "Status", "Applied")

        Dim charges As CampChargeList = CampChargeDB.GetItemsByReservation(200)
        Assert.Equal(2, charges.Count)
        Assert.Equal(#6/1/2030#, charges(0).ChargeDate)
        Assert.Equal(10.0!, charges(0).ExtraAdultCharge)
        Assert.Equal(2.5!, charges(0).Pets)
        Assert.Equal("06/01-06/02", charges(0).DateRange)
        Assert.Equal(8.0!, charges.TotalTaxes)
        ' Charges 100 + 8, plus the debit Total of 5, less the 50 applied give 63.
        Assert.Equal(63.0!, CampChargeDB.GetReservationBalance(200))

        Dim bare As CampCharge = CampChargeDB.GetItemsByReservation(201)(0) ' only ResNum and SubTotal set
        ' NULL columns read as Date.MinValue, "" and 0.
        Assert.Equal(Date.MinValue, bare.ChargeDate)
        Assert.Equal("", bare.RateCode)
        Assert.Equal(0, bare.StayLength)

        CampChargeDB.DeleteItems(200)
        Assert.Empty(CampChargeDB.GetItemsByReservation(200))
        ' DeleteItems removes only reservation 200's lines, so 201 keeps its 30.
        Assert.Equal(30.0!, CampChargeDB.GetReservationBalance(201))
    End Sub

    <Fact>
    Public Sub AccountingCategoryIsLookedUpByChargeCategory()
        Insert("AccountingTbl", "CWCategory", "Tax1", "AccountingCategory", "Sales Tax Payable")
        Insert("AccountingTbl", "CWCategory", "Camping")
        Assert.Equal("Sales Tax Payable", AccountingDB.GetItemByCWCategory("Tax1").AccountingCategory)
        ' A NULL accounting category reads as "".
        Assert.Equal("", AccountingDB.GetItemByCWCategory("Camping").AccountingCategory)
        ' A charge category with no row also gives "", not Nothing.
        Assert.Equal("", AccountingDB.GetItemByCWCategory("Cabin").AccountingCategory)
    End Sub

End Class
