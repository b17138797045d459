' These tests check CostManager's nightly pricing, its date, deposit and discount rules against a
' seeded site and tax. The constructor builds the database, turns date-rate rules off and adds
' site A1 with its extra-guest, pet and holiday rates. AddPeriod adds a rate period together with
' A1's rate for it. Booking builds reservation 7 at A1 with a daily charge rate, and Rows flattens
' each cost row into one string so the tests can compare whole lines.
Imports WebRes.BLL.BusinessLogic
Imports WebRes.BO.BusinessObjects
Imports WebRes.DB.Database
Imports WebRes.Util.Globals.ENUMS
Imports Xunit

''' <summary>
''' The pricing rules of CostManager that the booking jobs rest on, over the database stand-in:
''' site A1 (Campsite) holds 4, extra adult 5.00, extra child 2.00, pet 1.00, holiday adder 10.00
''' and the 6 % Tax1. The settings rows are the DbSetup defaults (no weekly pro-rate, no weekend
''' days), which CostManager reads once.
''' </summary>
Public Class CostManagerTests

    Public Sub New()
        TestDatabase.Create()
        ' Date-rate rules start switched off; the discount test switches them on before it checks
        ' a rule.
        Insert("AppSystem", "ID", "EnableDateRateRules", "Data", "0")
        Insert("SiteTbl", "SiteNum", "A1", "SiteType", "Campsite", "UnitType", "RV", "StdOccup", 4, "StdOccupChild", 0,
               "xAdult", 5, "xChild", 2, "PetRate", 1, "HolAdder", 10, "Tax1", 1, "Tax2", 0, "Tax3", 0)
        Insert("TaxTbl", "EffectivityDate", #1/1/2020#, "Tax1", 6, "Tax2", 0, "Tax3", 0)
    End Sub

    ''' <summary>
    ''' Adds one Campsite rate period with no sixth-night-free flag, plus A1's daily and weekly rate
    ''' for that period under the same ID.
    ''' </summary>
    Private Shared Sub AddPeriod(id As Integer, start As Date, [end] As Date, daily As Single, weekly As Single, Optional seventhFree As Boolean = False)
        Insert("RatePeriods", "RPID", id, "Name", "P" & id, "Start", start, "End", [end], "ResType", "Campsite", "RateType", "Standard", "6thFree", False, "7thFree", seventhFree)
        Insert("Rates", "SiteNum", "A1", "SiteType", "Campsite", "RPID", id, "Daily", daily, "Weekly", weekly)
    End Sub

    ''' <summary>
    ''' Generic so the same setup yields either a Reservation or a WebReservation; children, pets
    ''' and site type default to none and Campsite.
    ''' </summary>
    Friend Shared Function Booking(Of T As {WebReservation, New})(checkIn As Date, checkOut As Date, adults As Integer, Optional children As Integer = 0, Optional pets As Integer = 0, Optional siteType As String = "Campsite") As T
        Dim r As New T
        r.ReservationNumber = 7
        r.RentalSpace = New Site With {.SiteNumber = "A1", .SiteType = siteType}
        r.CheckInDate = checkIn
        r.CheckOutDate = checkOut
        r.Adults = adults
        r.Children = children
        r.Pets = pets
        r.ChargeRate = ChargeRate.Daily
        Return r
    End Function

    ''' <summary>Date range; nights (weeks on Weekly rows); label; rate; row total.</summary>
    Private Shared Function Rows(costs As CostObjectList) As String()
        ' Joins the fields with ";" so a whole row can be compared as
        ' "range;count;label;rate;total".
        Return costs.Select(Function(c) String.Join(";", c.DateRange, c.DayCount, c.LastCode, c.SiteCost, c.DayCost)).ToArray()
    End Function

    <Fact>
    Public Sub DailyRatesFollowRatePeriodsWithExtraGuestsAndPets()
        AddPeriod(1, #7/1/2030#, #7/2/2030#, 40, 245)
        AddPeriod(2, #7/3/2030#, #7/31/2030#, 50, 300)
        ' 5 adults and 1 child at a site for 4: one extra adult, and the child is extra too.
        Dim res As WebReservation = Booking(Of WebReservation)(#7/1/2030#, #7/4/2030#, 5, 1, 1)

        ' Nights 7/1 and 7/2 fall in period 1 at 40, and 7/3 falls in period 2 at 50. The stay
        ' ends before the checkout night 7/4.
        Dim costs As CostObjectList = CostManager.GetCosts(res, False, -1)

        ' 2 × 40 + 2 × 5 (adult) + 2 × 2 (child) + 2 × 1 (pet) = 96 for the first row; 50 + 5 + 2
        ' + 1 = 58 for the second.
        Assert.Equal({"07/01 - 07/02;2;Daily;40;96", "07/03;1;Daily;50;58"}, Rows(costs))
        Assert.Equal({1, 1}, costs.Select(Function(c) c.ExtraAdults).ToArray())
        ' The first row's extras are per night over 2 nights: adult 10, child 4 and pet 2.
        Assert.Equal({10.0F, 4.0F, 2.0F}, {costs(0).ExtraAdultCost, costs(0).ExtraChildrenCost, costs(0).PetCharges})
    End Sub

    <Fact>
    Public Sub WeeklyStayPricesWholeWeeksAtTheWeeklyRateAndTheRestDaily()
        AddPeriod(2, #7/3/2030#, #7/31/2030#, 50, 300)
        Dim res As WebReservation = Booking(Of WebReservation)(#7/11/2030#, #7/21/2030#, 2)
        res.ChargeRate = ChargeRate.Weekly

        ' The 10 nights from 7/11 split into one whole week at 300 and 3 leftover nights at 50.
        Assert.Equal({"07/11 - 07/17;1;Weekly;300;300", "07/18 - 07/20;3;Daily;50;150"}, Rows(CostManager.GetCosts(res, False, -1)))
    End Sub

    <Fact>
    Public Sub HolidayNightTakesTheAdderAndSeventhNightIsFree()
        ' Every night of July is in one period, with the seventh night free.
        AddPeriod(1, #7/1/2030#, #7/31/2030#, 40, 245, seventhFree:=True)
        Insert("HolidaysTbl", "HolID", 0, "Date", #7/4/2030#)
        Dim res As WebReservation = Booking(Of WebReservation)(#7/1/2030#, #7/9/2030#, 2)

        ' The holiday night 7/4 costs 40 + the 10 adder and splits the daily run. The seventh
        ' night from check-in, 7/7, is free. The 8 nights total 290.
        Assert.Equal({"07/01 - 07/03;3;Daily;40;120", "07/04;1;Holiday/Event;50;50", "07/05 - 07/06;2;Daily;40;80",
                      "07/07;1;7th Free;0;0", "07/08;1;Daily;40;40"}, Rows(CostManager.GetCosts(res, False, -1)))
    End Sub

    <Fact>
    Public Sub HolidayMinimumStayRuleRefusesShorterStaysOverTheHoliday()
        Insert("HolidaysTbl", "HolID", 0, "Date", #7/4/2030#)
        Insert("RulesTbl", "GUID", "r1", "RuleName", "Holiday", "RuleType", "Date", "Enabled", "1", "RPID", 0, "Condition", "StayHasHoliday", "Action", "MinStay=3")
        Dim message As String = ""

        ' Two nights, 7/3 to 7/5, include the holiday 7/4, so the rule refuses the stay and sets
        ' the message.
        Assert.False(CostManager.ApplyDateRules(Booking(Of Reservation)(#7/3/2030#, #7/5/2030#, 2), message))
        Assert.Contains("minimum stay of 3", message)
        ' Three nights over the holiday meet the minimum.
        Assert.True(CostManager.ApplyDateRules(Booking(Of Reservation)(#7/3/2030#, #7/6/2030#, 2), message))
        ' A one-night stay without the holiday is allowed, because the rule's condition does not
        ' hold.
        Assert.True(CostManager.ApplyDateRules(Booking(Of Reservation)(#7/10/2030#, #7/11/2030#, 2), message))
    End Sub

    <Fact>
    Public Sub DepositRulesSetMethodAndAmountForMatchingStays()
        Dim rules As New RuleList From {
            New Rule With {.Enabled = True, .RuleConditions = "Type=Campsite, StayLength>=7", .RuleActions = New RuleActionList("Deposit=25%")},
            New Rule With {.Enabled = True, .RuleConditions = "Type=Cabin", .RuleActions = New RuleActionList("Deposit=2 Nights")}}
        ' The method starts at 1 and is only changed by a matching rule.
        Dim method As Integer = 1, amount As Single = 0, percentage As Single = 0, nights As Integer = 0

        Dim shortStay As WebReservation = Booking(Of WebReservation)(#7/1/2030#, #7/4/2030#, 2)
        ' A 3-night Campsite stay matches neither rule, yet the call still returns True and method
        ' stays 1.
        Assert.True(CostManager.ApplyDepositRules(method, amount, percentage, nights, shortStay, shortStay.CheckInDate, rules))
        Assert.Equal(1, method)

        Dim longStay As WebReservation = Booking(Of WebReservation)(#7/1/2030#, #7/8/2030#, 2)
        CostManager.ApplyDepositRules(method, amount, percentage, nights, longStay, longStay.CheckInDate, rules)
        ' Seven nights meet StayLength>=7, so the percentage rule sets method 3 and 25 %.
        Assert.Equal({3.0F, 25.0F}, {CSng(method), percentage})

        Dim cabin As WebReservation = Booking(Of WebReservation)(#7/1/2030#, #7/3/2030#, 2, siteType:="Cabin")
        CostManager.ApplyDepositRules(method, amount, percentage, nights, cabin, cabin.CheckInDate, rules)
        ' The cabin rule, expressed in nights, sets method 4 and 2 nights.
        Assert.Equal({4, 2}, {method, nights})
    End Sub

    <Fact>
    Public Sub DiscountsAreRefusedWhereANoDiscountsRuleMatches()
        ' Updates the AppSystem row whose ID is EnableDateRateRules, switching the rules on.
        Call New DataAccess().ExecuteNonQuery("AppSystem", DataAccess.ExecuteType.Update,
            New DBParamList From {New ColumnNameValuePair("ID", "EnableDateRateRules"), New ColumnNameValuePair("Data", "1")}, "ID")
        Insert("RulesTbl", "GUID", "r2", "RuleName", "No cabin discounts", "RuleType", "Rate", "Enabled", "1", "RPID", 0, "Condition", "Type=Cabin", "Action", "NoDiscounts")

        Assert.True(CostManager.DiscountAllowed(0, Booking(Of WebReservation)(#7/1/2030#, #7/3/2030#, 2)))
        ' The Cabin condition matches, so NoDiscounts refuses the discount; the Campsite booking
        ' above passes.
        Assert.False(CostManager.DiscountAllowed(0, Booking(Of WebReservation)(#7/1/2030#, #7/3/2030#, 2, siteType:="Cabin")))
    End Sub

End Class
