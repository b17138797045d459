' These tests drive the business-logic managers against a database that TestDatabase.Create builds
' anew for every test, because xUnit constructs the class once per test method. Each test seeds
' the rows it needs, either with Insert or with DataAccess directly, and then calls one manager.
' It checks either what the manager returns or what the manager left in the tables. No test relies
' on rows written by another.
Imports WebRes.BLL.BusinessLogic
Imports WebRes.BO.BusinessObjects
Imports WebRes.DB.Database
Imports WebRes.Util.Globals.ENUMS
Imports Xunit

''' <summary>
''' The managers of 004 over the database stand-in: the charge lines of a booking, the duplicate
''' payment check, and the library calls that only the desktop program makes.
''' </summary>
Public Class BusinessLogicTests

    ''' <summary>
    ''' Path that TestDatabase.Create returns; the compaction test passes it to CompactDatabase and
    ''' looks in its directory for leftover files.
    ''' </summary>
    Private ReadOnly dbPath As String

    Public Sub New()
        dbPath = TestDatabase.Create()
    End Sub

    <Fact>
    Public Sub CampChargesFollowTheCostRowsAndMakeTheBalance()
        ' Names the first tax "Sales Tax" on the settings row matched by CGName "Campground", so
        ' GetCampCharges turns the cost row labelled "Sales Tax" into rate code "Tax1".
        Call New DataAccess().ExecuteNonQuery("SystemTbl", DataAccess.ExecuteType.Update,
            New DBParamList From {New ColumnNameValuePair("CGName", "Campground"), New ColumnNameValuePair("Tax1", "Sales Tax")}, "CGName")
        ' A 6 % Tax1 from 2020; the tax cost row's 25.2 is 6 % of 280 + 90 + 50 = 420.
        Insert("TaxTbl", "EffectivityDate", #1/1/2020#, "Tax1", 6, "Tax2", 0, "Tax3", 0)
        ' The second row's 90 is 2 nights × 40 plus the 10 extra-adult cost; the last row has no
        ' date range and no nights.
        Dim costs As New CostObjectList From {
            New CostObject With {.BillingReservationNumber = 7, .SiteNumber = "A1", .DateRange = "07/01 - 07/07", .DayCount = "1", .LastCode = "Weekly", .SiteCost = 280, .DayCost = 280},
            New CostObject With {.BillingReservationNumber = 7, .SiteNumber = "A1", .DateRange = "07/08 - 07/09", .DayCount = "2", .LastCode = "Daily", .SiteCost = 40, .DayCost = 90, .ExtraAdults = 1, .ExtraAdultCost = 10},
            New CostObject With {.BillingReservationNumber = 7, .SiteNumber = "A1", .DateRange = "07/10", .DayCount = "1", .LastCode = "Daily", .SiteCost = 50, .DayCost = 50},
            New CostObject With {.BillingReservationNumber = 7, .SiteNumber = "A1", .DateRange = "", .DayCount = "0", .LastCode = "Sales Tax", .DayCost = 25.2}}

        ' Each charge date is the first date of the row's DateRange in the start date's year, so
        ' "07/08 - 07/09" gives 7/8/2030. The tax row's empty range falls back to the start date
        ' 7/1/2030.
        Dim charges As CampChargeList = CampChargeManager.GetCampCharges(costs, #7/1/2030#)

        Assert.Equal({#7/1/2030#, #7/8/2030#, #7/10/2030#, #7/1/2030#}, charges.Select(Function(c) c.ChargeDate).ToArray())
        Assert.Equal({"Weekly", "Daily", "Daily", "Tax1"}, charges.Select(Function(c) c.RateCode).ToArray())
        ' Display line numbers follow the cost rows' order, starting at 1.
        Assert.Equal({1, 2, 3, 4}, charges.Select(Function(c) c.DisplayLineID).ToArray())
        ' The extra-adult cost of the second row comes through as that charge's ExtraAdultCharge.
        Assert.Equal(10.0F, charges(1).ExtraAdultCharge)

        CampChargeManager.Save(charges)
        ' A debit whose Total (5) is used by the balance rather than its SubTotal.
        Insert("DebitsTbl", "ResNum", 7, "SubTotal", 5, "Total", 5)
        ' Saved charges 280 + 90 + 50 + 25.2 = 445.2, plus the debit Total 5, give 450.2, compared
        ' to 2 decimals.
        Assert.Equal(450.2, CampChargeManager.GetReservationBalance(7), 2)
        Assert.Equal(25.2, CampChargeManager.GetChargesByReservation(7).TotalTaxes, 2)
        ' A reservation with no stored charges yields an empty list, not Nothing.
        Assert.Empty(CampChargeManager.GetChargesByReservation(8))
    End Sub

    <Fact>
    Public Sub PaymentWithAKnownTransactionIdIsRefused()
        Dim payment As New Credit With {.ReservationNumber = 7, .AmountTendered = 50, .AmountApplied = 50, .Status = "Applied", .PayCredType = "Visa", .XCTransID = "T-1"}
        Assert.True(PaymentManager.SavePayment(payment))
        Assert.True(PaymentManager.TransactionExists("T-1"))

        ' The second save reuses the same transaction ID, so SavePayment returns False and writes
        ' no second row.
        payment.XCTransID = "T-1"
        Assert.False(PaymentManager.SavePayment(payment))
        Assert.Single(PaymentManager.GetPayments(7))
        ' An empty transaction ID matches nothing, even though a payment row exists.
        Assert.False(PaymentManager.TransactionExists(""))
    End Sub

    <Fact>
    Public Sub DashboardSumsRentPerMonth()
        Insert("CampChargesTbl", "ResNum", 1, "ChargeDate", #7/2/2030#, "SubTotal", 40)
        Insert("CampChargesTbl", "ResNum", 2, "ChargeDate", #7/20/2030#, "SubTotal", 60)
        Insert("CampChargesTbl", "ResNum", 2, "ChargeDate", #8/1/2030#, "SubTotal", 30)

        ' Monthly grouping sums SubTotal per calendar month between the two dates, across
        ' reservations.
        Dim dt As DataTable = DashboardManager.GetRentCharges(DashboardManager.GroupBy.Monthly, #7/1/2030#, #8/31/2030#)

        ' Each month's row is dated the 15th of that month.
        Assert.Equal({#7/15/2030#, #8/15/2030#}, dt.Rows.Cast(Of DataRow).Select(Function(r) CDate(r("RentChargeDate"))).ToArray())
        ' July is 40 + 60 = 100, from two reservations; August is 30.
        Assert.Equal({100.0, 30.0}, dt.Rows.Cast(Of DataRow).Select(Function(r) CDbl(r("Rent"))).ToArray())
    End Sub

    <Fact>
    Public Sub EmailManagerListsOnlyUnsentEmails()
        ' Unsent mail whose attachment names are stored as one value joined with "|".
        Insert("EmailTbl", "ToAddress", 12, "Subject", "Your stay", "LastName", "a.pdf|b.pdf", "body", "Hello", "Sent", 0)
        ' Sent = 1, so GetEmails leaves this row out.
        Insert("EmailTbl", "ToAddress", 13, "Subject", "Old", "body", "Bye", "Sent", 1)

        Dim mail As Email = Assert.Single(EmailManager.GetEmails())
        ' The numeric address 12 is read back as the string "12".
        Assert.Equal({"Your stay", "12"}, {mail.Subject, mail.ToAddress})
        Assert.Equal({"a.pdf", "b.pdf"}, mail.Attachments)
    End Sub

    <Fact>
    Public Sub EmployeeIsValidatedSavedAndFoundByAccessCode()
        Dim employee As New Employee With {.RowID = -1, .Name = "Ann", .AccessCode = "1234"}
        ' With no AccessLevel set, validation throws instead of returning a result.
        Assert.Throws(Of ValidationException)(Function() EmployeeManager.ValidateEmployee(employee))

        employee.AccessLevel = UserAccess.ManagerL1
        ' RowID -1 marks the employee as new, so Save inserts it and the engine assigns the ID.
        Assert.True(EmployeeManager.Save(New EmployeeList From {employee}))

        Dim found As Employee = EmployeeManager.GetEmployeeByAccessCode("1234")
        Assert.Equal("Ann", found.Name)
        Assert.Equal(UserAccess.ManagerL1, found.AccessLevel)
    End Sub

    <Fact>
    Public Sub GuestCategoriesAreListedByType()
        Insert("GuestCategoriesTbl", "ID", "1", "CategoryName", "VIP", "CatType", "Guest")
        Insert("GuestCategoriesTbl", "ID", "2", "CategoryName", "Club", "CatType", "Discount")

        ' CatType filters the list, so the "Discount" category is left out.
        Assert.Equal("VIP", Assert.Single(GuestCategoryManager.GetCategoriesByCategoryType("Guest")).CategoryName)
    End Sub

    <Fact>
    Public Sub GuestHistoryArchiveListsAGuestsStaysByReservation()
        Insert("GuestHistoryArchiveTbl", "GuestID", 5, "ResNum", 20, "CheckIn", #6/1/2029#, "CheckOut", #6/3/2029#, "SiteNum", "B2")
        Insert("GuestHistoryArchiveTbl", "GuestID", 5, "ResNum", 10, "CheckIn", #6/1/2028#, "CheckOut", #6/3/2028#, "SiteNum", "A1")
        Insert("GuestHistoryArchiveTbl", "GuestID", 6, "ResNum", 30, "CheckIn", #6/1/2028#, "CheckOut", #6/3/2028#, "SiteNum", "C3")

        Dim stays As GuestHistoryArchiveList = GuestHistoryArchiveManager.GetItemsByGuest(5)
        ' Guest 6's stay is excluded, and the stays come back by reservation number (10, 20)
        ' rather than in insert order.
        Assert.Equal({10, 20}, stays.Select(Function(s) s.ReservationNumber).ToArray())
        Assert.Equal(#6/1/2028#, stays(0).CheckIn)
    End Sub

    <Fact>
    Public Sub ResFinancialInfoReplacesTheUsersRows()
        Dim first As New ResFinancialInfoList From {New ResFinancialInfo With {.ResAcctNum = 1, .Balance = 10, .UserID = "ann"}}
        Dim second As New ResFinancialInfoList From {New ResFinancialInfo With {.ResAcctNum = 2, .Balance = 20, .UserID = "ann"}}

        Assert.True(ResFinancialInfoManager.SaveItems(first))
        ' The second save for user "ann" replaces that user's rows instead of adding to them,
        ' leaving only account 2.
        Assert.True(ResFinancialInfoManager.SaveItems(second))
        Dim dt As DataTable = New DataAccess().GetTable("SELECT ResAcctNum FROM tmpResFinancialInfo")
        Assert.Equal(2, CInt(Assert.Single(dt.Rows.Cast(Of DataRow))("ResAcctNum")))
    End Sub

    <Fact>
    Public Sub SearchFindsReservationsWithGuestAndRig()
        Insert("GuestHistoryTbl", "GuestID", 5, "FirstName", "Ann", "LastName", "Lee")
        Insert("ReservTbl", "ResNum", 10, "SiteNum", "A1", "ResType", "Campsite", "GuestID", 5, "CheckIn", #7/1/2030#, "CheckOut", #7/3/2030#)
        Insert("ReservTbl", "ResNum", 11, "SiteNum", "B2", "ResType", "Campsite", "GuestID", 5, "CheckIn", #7/1/2030#, "CheckOut", #7/3/2030#)
        Insert("RigInfoTbl", "RowID", 3, "GuestID", 5, "UnitType", "Fifth Wheel")
        Insert("RigLinkTbl", "ResNumber", 10, "RigID", 3)

        ' The filter text is applied with "a" as the alias of ReservTbl; reservation 11 at B2
        ' fails it.
        Dim found As ResSearchResult = Assert.Single(SearchManager.GetReservations("a.SiteNum = 'A1'"))
        ' The guest's last name comes from GuestHistoryTbl, and the rig comes from RigInfoTbl's
        ' UnitType reached through RigLinkTbl.
        Assert.Equal({"10", "Lee", "Fifth Wheel", "07/01/2030"}, {CStr(found.ReservationNumber), found.LastName, found.Rig, found.CheckInDate.ToString("MM/dd/yyyy")})
    End Sub

    <Fact>
    Public Sub SplitPayShareIsStoredForItsReservation()
        Assert.True(SplitPayManger.SaveSplitPay(New SplitPay With {.ReservationNumber = 7, .PaymentNumber = 1, .ApplyTo = "Tax1", .Amount = 8, .Status = "Applied", .AccountingCategory = "4100"}))

        Dim share As SplitPay = Assert.Single(SplitPayManager.GetItemsByReservation(7))
        Assert.Equal({"Tax1", "4100", "8"}, {share.ApplyTo, share.AccountingCategory, CStr(share.Amount)})
    End Sub

    <Fact>
    Public Sub DatabaseManagerCompactsTheDatabaseInPlace()
        Insert("AppSystem", "ID", "kept", "Data", "yes")
        Dim errorMessage As String = "untouched"

        ' Success returns True and leaves the error-message argument as it was passed.
        Assert.True(DatabaseManager.CompactDatabase(dbPath, errorMessage))
        Assert.Equal("untouched", errorMessage)
        ' Rows written before compaction are still readable afterwards.
        Assert.Equal("yes", DatabaseManager.GetSingleStringValue("SELECT Data FROM AppSystem WHERE ID = 'kept'", "Data"))
        ' No "tmp.mdb" is left in the database's directory once compaction finishes.
        Assert.False(IO.File.Exists(IO.Path.Combine(IO.Path.GetDirectoryName(dbPath), "tmp.mdb")))
    End Sub

    <Fact>
    Public Sub DatabaseManagerRecordsetHoldsTheQueryRows()
        ' Fields are returned in the order of the SELECT list, as the settings row holds them in a
        ' fresh database.
        Dim rs As ADODB.Recordset = DatabaseManager.GetRecordSet("SELECT CGName, Tax1 FROM SystemTbl")

        Assert.Equal({"Campground", "Tax1"}, {CStr(rs.Fields(0).Value), CStr(rs.Fields(1).Value)})
    End Sub

End Class
