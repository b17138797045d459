' These tests check the calculated properties of the business objects in memory, with no database
' involved. They cover charge-list totals, the balance of a cost summary and card-data
' normalising. They also cover rule-action parsing, the fee on exchange reservations and which
' columns a reservation sends to the database.
Imports WebRes.BO.BusinessObjects
Imports WebRes.Util.Globals
Imports Xunit

Public Class BusinessObjectTests

    <Fact>
    Public Sub CampChargeListSplitsTaxesPeopleAndPets()
        Dim charges As New CampChargeList From {
            New CampCharge With {.RateCode = "Daily", .Subtotal = 100.5, .ExtraAdultCharge = 10, .ExtraChildCharge = 5, .Pets = 3},
            New CampCharge With {.RateCode = "Tax1", .Subtotal = 8.04}}
        ' Total sums only the subtotals, 100.5 + 8.04, and leaves out the people and pet amounts.
        Assert.Equal(108.54!, charges.Total)
        ' Only the line whose rate code is "Tax1" counts towards TotalTaxes.
        Assert.Equal(8.04!, charges.TotalTaxes)
        ' People charges are extra adults plus extra children, 10 + 5.
        Assert.Equal(15.0!, charges.TotalPeopleCharges)
        ' Pets holds an amount here, so the pet total is 3.
        Assert.Equal(3.0!, charges.TotalPetCharges)
    End Sub

    <Fact>
    Public Sub BalanceIsChargesPlusDebitsLessAppliedCredits()
        Dim summary As New CostSummary With {
            .Charges = New CampChargeList From {New CampCharge With {.Subtotal = 120.5}},
            .Debits = New DebitList From {New Debit With {.SubTotal = 9, .Total = 10}},
            .Credits = New CreditList From {New Credit With {.AmountTendered = 60, .AmountApplied = 50.25, .ChangeGiven = 9.75}}}
        ' 120.5 of charges, plus the debit's Total of 10 (not its SubTotal of 9), less the 50.25
        ' applied gives 80.25. The amount tendered and the change given play no part.
        Assert.Equal(80.25!, summary.Balance)
    End Sub

    <Fact>
    Public Sub AppWebRequestNormalisesCardTypeAndExpDate()
        Dim request As New AppWebRequest With {.CardType = "Vi", .ExpDate = "12/25"}
        ' A short card-type prefix is expanded to the full upper-case name.
        Assert.Equal("VISA", request.CardType)
        ' The slash is removed from the expiry date.
        Assert.Equal("1225", request.ExpDate)
    End Sub

    <Fact>
    Public Sub RuleActionParsesRateOperatorAndAmount()
        ' The list is split at commas; the first action, "DailyRate+10%", yields a rate name, an
        ' operator, a number and a percent flag.
        Dim action As RuleAction = New RuleActionList("DailyRate+10%, Pets-2$").Item(0)
        Assert.Equal("DailyRate", action.RateType)
        Assert.Equal("+", action.ModOperator)
        Assert.Equal(10.0!, action.Amount)
        Assert.True(action.IsPercentage)
    End Sub

    <Fact>
    Public Sub WebResLogChargesNoFeeForExchanges()
        Dim log As New WebResLog With {.ResType = ENUMS.ResType.ExchangeRes, .WebResCharge = 5}
        ' For an exchange reservation the getter returns 0 even though 5 was assigned.
        Assert.Equal(0.0!, log.WebResCharge)
    End Sub

    <Fact>
    Public Sub ReservationDBParamsSendItsOwnValuesAndSkipUnsetOnes()
        Dim res As New Reservation With {.RentalSpace = New Site With {.SiteNumber = "A1", .SiteType = "Campsite"},
            .Guest = New Guest With {.GuestID = 7}, .DateMade = #3/4/2024#, .Balance = 12.5}
        ' The parameters are turned into a dictionary so each column can be looked up by name.
        Dim params = res.DBParams.ToDictionary(Function(p) p.ColumnName, Function(p) p.ColumnValue)
        Assert.Equal(#3/4/2024#, params("DateMade"))
        Assert.Equal(12.5!, params("Balance"))
        ' Properties that were never set, such as SaleDate and MasterResNum, are left out of the
        ' parameters rather than sent as defaults.
        Assert.False(params.ContainsKey("SaleDate"))
        Assert.False(params.ContainsKey("MasterResNum"))
    End Sub
End Class
