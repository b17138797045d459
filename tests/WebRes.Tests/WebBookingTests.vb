' Tests web booking end to end through Service1.ProcessRequest: each request template is filled
' with String.Format and encrypted, the service processes it, and the reply is decrypted. The
' tests then check the reply XML and the rows the service wrote. xUnit builds a new instance per
' test, so each test gets a new database with the sample sites, a reloaded setup and its own
' Service1 with web reservations switched on through its private field. Dispose frees that
' service. Setting changes a settings row and reloads the setup, Book inserts reservations
' directly as fixtures, and Tick runs maintenance rounds as the timer would.
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Xml.Linq
Imports WebRes.BLL.BusinessLogic
Imports WebRes.BO.BusinessObjects
Imports WebRes.DB.Database
Imports WebRes.Util.Globals
Imports Xunit

''' <summary>
''' The web booking jobs as the web host sends them to Service1.ProcessRequest (encrypted): search
''' (type 1), hold (type 2), confirm (mode=confirmres), release (type 4), and the timer's removal of
''' expired holds, over the sample sites of June 2030.
''' </summary>
Public Class WebBookingTests
    Implements IDisposable

    ''' <summary>
    ''' One service per test instance; ProcessRequest and the timer handler are called on it
    ''' directly, with no web host and no running timer.
    ''' </summary>
    Private ReadOnly service As New Service1

    ''' <summary>
    ''' Search template, type 1: {0} and {1} are the dates, {2} the electric filter, {3} showall,
    ''' {4} and {5} the group name and number, and {6} the site sub-type.
    ''' </summary>
    Private Const Search As String = "1SiteType=Campsite&InDate={0}&OutDate={1}&Elec={2}&Wat=&Sew=&Cab=&Phone=&Amps=&showall={3}&riglength=32&rigwidth=8&rigtype=Fifth Wheel&WONum=2076074&groupname={4}&groupresnum={5}&campsitetype={6}&cabintype=Any&roomtype=Any&sliptype=Any&reservebytype=0&rigamps=30&pets=0&2ndAC=0&slides=&tow=None&year=0&plateinfo="
    ''' <summary>
    ''' Hold template, type 2: {0} site or unit type, {1} check-out, {2} web order number, {3} and
    ''' {4} group name and site list, {5} vehicles, {6} discount code, {7} reserve by type, {8} site
    ''' fee flag, {9} tents; check-in is fixed in the text.
    ''' </summary>
    Private Const Hold As String = "2Site={0}&SiteType=Campsite&InDate=06/10/2030&OutDate={1}&Adults=2&Children=0&FreeChildren=0&Pets=0&WONum={2}&groupname={3}&groupblocksitelist={4}&groupresnum=&vehicles={5}&discount={6}&reservebytype={7}&riglength=22&rigwidth=8&rigtype=Motor Home&rigamps=30&2ndAC=0&sitefee={8}&tow=None&slides=&year=0&plateinfo=&tents={9}"
    ''' <summary>
    ''' Confirm template, also type 2 but with mode=confirmres; {0} is the reservation to confirm,
    ''' and amount less payamount (41.20 − 40.00 = 1.20) is the card fee.
    ''' </summary>
    Private Const Confirm As String = "2mode=confirmres&WONum=1056&lastname=Sample&firstname=Jane&address=100 Main St&city=Springfield&state=SD&country=USA&postalcode=00000&phone=(555) 555-0100&email=guest@mail.example&rigtype=Pull Behind&riglength=27&rigwidth=&rigamps=30&2ndAC=0&payamount=$40.00&webrescharge=2&testmode=FALSE&responsetext=0&transactionid=100000000001&approvalcode=000000&cardnum=XXXX0000&cardtype=VISA&alias=0400000000004242&expdate=0328&amount=41.20&debit=0&profileid=&savecard=Y&NameOnCard=Jane Q Sample&groupname=&groupresnum=0&resnum={0}&notes=Late arrival&employee=&slides=&year=&plateinfo=&savecard=Y&tow=None&vehyear=2020&vehmake=Ford&vehplate=ABC123&vehstate=SD&vehcolor=Red&rigstate="

    Public Sub New()
        TestDatabase.Create()
        Tools.SetHKLMRegistryValue(Constants.HKLM_Node, "WebRequestURL", "http://127.0.0.1:9")
        SampleData.AddSites()
        Utilities.systemSetup = SystemSetupManager.GetSystemSetup()
        GetType(Service1).GetField("WebReservationsEnabled", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(service, True)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        service.Dispose()
    End Sub

    Private Function Send(request As String, ParamArray values() As Object) As String
        ' Formats, encrypts, sends and decrypts in one step, so tests read and write plain text.
        Return Utilities.DecryptData(service.ProcessRequest(Utilities.EncryptData(String.Format(request, values))))
    End Function

    Private Function SendHold(site As String, Optional order As Integer = 1056, Optional checkOut As String = "06/12/2030", Optional groupName As String = "", Optional groupSites As String = "", Optional byType As Integer = 0) As String
        ' Fills the hold template with no vehicles, discount None, no site fee and no tents, so
        ' the hold carries none of the optional extras.
        Return Send(Hold, site, checkOut, order, groupName, groupSites, 0, "None", byType, 0, "")
    End Function

    ''' <summary>Rounds of the service's maintenance timer.</summary>
    Private Sub Tick(times As Integer)
        For i As Integer = 1 To times
            ' Calls the private timer handler once per round, with no sender or arguments.
            GetType(Service1).GetMethod("SheppardTimer_Elapsed", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(service, {Nothing, Nothing})
        Next
    End Sub

    ''' <summary>The settings row (or site) where keyColumn is keyValue gets the column values.</summary>
    Private Shared Sub Setting(table As String, keyColumn As String, keyValue As Object, ParamArray pairs() As Object)
        ' The key column goes in the list first and is also named as the key, so the update
        ' targets the row where it equals keyValue.
        Dim list As New DBParamList From {New ColumnNameValuePair(keyColumn, keyValue)}
        For i As Integer = 0 To pairs.Length - 1 Step 2
            list.Add(New ColumnNameValuePair(CStr(pairs(i)), pairs(i + 1)))
        Next
        Call New DataAccess().ExecuteNonQuery(table, DataAccess.ExecuteType.Update, list, keyColumn)
        ' The setup is reloaded after each change, so Utilities.systemSetup reflects it before the
        ' next request.
        Utilities.systemSetup = SystemSetupManager.GetSystemSetup()
    End Sub

    Private Shared Function Rows(sql As String) As DataRow()
        Return DatabaseManager.GetTable(sql).Rows.Cast(Of DataRow).ToArray()
    End Function

    Private Shared Function Sites(reply As String) As String()
        ' Returns the text of every site element in document order; XDocument.Parse throws if the
        ' reply is not XML, such as a plain error sentence.
        Return XDocument.Parse(reply).Descendants("site").Select(Function(e) e.Value).ToArray()
    End Function

    Private Shared Sub Book(resNum As Integer, site As String, guestID As Integer, Optional groupResNum As Integer = 0, Optional groupName As String = "N/A", Optional webTransDate As Object = Nothing, Optional order As Integer = 0)
        ' Writes a two-night campsite stay, on the same nights as a default hold, straight into
        ' ReservTbl; a group number of 0 makes the row its own group, and a missing WebTransDate
        ' is stored as null.
        TestDatabase.Insert("ReservTbl", "ResNum", resNum, "GroupResNum", If(groupResNum = 0, resNum, groupResNum), "GroupName", groupName, "GuestID", guestID, "SiteNum", site, "ResType", "Campsite",
                            "Adults", 2, "CheckIn", #6/10/2030#, "CheckOut", #6/12/2030#, "WebTransDate", If(webTransDate, DBNull.Value), "WebOrderNumber", order)
    End Sub

    <Fact>
    Public Sub SearchListsTheFreeSitesOfTheSubTypeThatTakeTheRig()
        ' Turns the amp filter on; the settings row is picked by its DBMajorVer value.
        Setting("SystemTbl2", "DBMajorVer", 42, "UseAmpFilter", 1)
        ' A1 is booked for the hold nights, so it is free again for the first search, which starts
        ' on its check-out day.
        Book(9, "A1", 5)
        ' For a 32 ft rig on 30 amps: A3 has only 50 amps, A4 is 25 ft long, T1 is a tent site.
        Assert.Equal({"A1"}, Sites(Send(Search, "06/12/2030", "06/14/2030", "Y", "", "", "", "RV")))
        ' A2 has no electric, which counts only without showall; A1 is booked on these dates.
        Assert.Equal({"A2"}, Sites(Send(Search, "06/10/2030", "06/12/2030", "Y", "yes", "", "", "RV")))
    End Sub

    <Fact>
    Public Sub GroupSearchListsTheGroupsOpenSites()
        ' Group 9: A1 taken by its guest, A2 and A3 still open for the members (GuestID -2).
        Book(9, "A1", 5, 9, "Smith Reunion")
        ' Rows with GuestID -2 are the sites the group still has open; the group is found by name
        ' and number together.
        Book(10, "A2", -2, 9, "Smith Reunion")
        Book(11, "A3", -2, 9, "Smith Reunion")
        Assert.Equal({"A2", "A3"}, Sites(Send(Search, "", "", "", "", "Smith Reunion", 9, "Any")))
        ' The right name with a wrong group number finds no group.
        Assert.Contains("Unable to find group information", Send(Search, "", "", "", "", "Smith Reunion", 8, "Any"))
    End Sub

    <Fact>
    Public Sub SearchErrors()
        ' June has 30 days, so day 31 fails to parse and the reply is an error message instead of
        ' sites.
        Assert.Contains("<ErrorMsg>Error: Data parse failed</ErrorMsg>", Send(Search, "06/31/2030", "07/02/2030", "", "yes", "", "", "Any"))
        ' The Cabin sub-type is expected to find no site.
        Assert.Contains("<ErrorMsg>No sites found</ErrorMsg>", Send(Search, "06/10/2030", "06/12/2030", "", "yes", "", "", "Cabin"))
        ' The holiday falls on the second night of both stays below, so the three-night holiday
        ' minimum applies: two nights are refused and three are accepted.
        TestDatabase.Insert("HolidaysTbl", "HolID", 0, "Date", #6/11/2030#)
        Setting("SystemTbl", "CGName", "Campground", "HolidayMinStay", True, "HolidayMinStayLength", 3)
        Assert.Contains("<ErrorMsg>" & String.Format(Vocab.Validation.Reservation.HolidayMinimumStay, 3) & "</ErrorMsg>", Send(Search, "06/10/2030", "06/12/2030", "", "yes", "", "", "Any"))
        Assert.Contains("<site>A1</site>", Send(Search, "06/10/2030", "06/13/2030", "", "yes", "", "", "Any"))   ' 3 nights are enough
        ' The maintenance timer turns web reservations off when RTWebResEnabled is 0.
        Setting("WebResSetup", "DefDepositDays", 1, "RTWebResEnabled", 0)
        ' One round reads RTWebResEnabled 0 and turns web reservations off; a search then gets a
        ' plain sentence instead of XML, and a hold gets an empty reply.
        Tick(1)
        Assert.Equal("Online reservations are currently not being accepted. Please contact us to make a reservation.", Send(Search, "06/10/2030", "06/13/2030", "", "yes", "", "", "Any"))
        Assert.Equal("", SendHold("A1"))
    End Sub

    <Fact>
    Public Sub HoldKeepsTheSiteWithItsChargesAndTheDeposit()
        ' Six charge items: a booking fee, cleaning, a per-vehicle charge, a per-tent charge, a
        ' site request fee applied with GuaranteeSpace and a card fee applied with Credit.
        For Each item As Object() In {({"ChargeItem", "BookFee", "Booking Fee", 5, ""}), ({"ChargeItem", "Clean", "Cleaning", 20, ""}), ({"ChargeItem", "Veh", "Vehicle", 3, ""}),
                                      ({"ChargeItem", "Tent", "Extra Tent", 4, ""}), ({"ChargeItem", "Req", "Site Request", 10, "GuaranteeSpace"}), ({"ChargeItem", "CC", "Card Fee", 3, "Credit"})}
            TestDatabase.Insert("ChargeDiscItemsTbl", "CWCategory", item(0), "ItemCode", item(1), "Description", item(2), "Amount", item(3), "Apply", item(4))
        Next
        TestDatabase.Insert("ChargeDiscItemsTbl", "CWCategory", "Discount", "ItemCode", "AAA", "Description", "AAA Club", "DiscPercent", 10)
        ' These three calls link the booking fee, the vehicle and tent charges and A1's cleaning
        ' fee to the items above.
        Setting("WebResSetup", "DefDepositDays", 1, "BookingFeeCharge", "BookFee")
        Setting("SystemTbl2", "DBMajorVer", 42, "VehicleCharge", "Veh", "ExtraTentCharge", "Tent")
        Setting("SiteTbl", "SiteNum", "A1", "CleanFee", "Clean")

        ' Holds A1 for two nights with 2 vehicles, the discount code, the site fee flag set and 1
        ' tent.
        Dim reply As String = Send(Hold, "A1", "06/12/2030", 1056, "", "", 2, "AAA", 0, 1, 1)

        Assert.StartsWith("<?xml version=""1.0"" standalone=""yes""?><DocumentElement><CGRESPONSE><Status>HoldSuccessful</Status>", reply)
        Dim lines As String() = XDocument.Parse(reply).Descendants("Rate").Select(Function(r) r.Element("RateCode").Value & " " & Regex.Replace(r.Element("SubTotal").Value, "[^0-9.-]", "")).ToArray()
        ' Worked total: 2 nights × 40 = 80, less 10 % (8), plus 5 booking, 20 cleaning, 10 site
        ' request, 2 × 3 for vehicles and 1 × 4 for the tent gives 117.
        Assert.Equal({"Description ", "Daily 80.00", "AAA Club -8.00", "Booking Fee 5.00", "Cleaning 20.00", "Site Request 10.00", "Vehicle 6.00", "Extra Tent 4.00", "Total 117.00"}, lines)
        ' The flat deposit (0 here) takes the booking, cleaning and site request fees; the card fee is 3 %.
        Assert.EndsWith("<AMOUNT>35.00</AMOUNT><AMOUNTSURCHARGE>36.05</AMOUNTSURCHARGE><RESNUM>1</RESNUM></CGRESPONSE></DocumentElement>", reply)
        ' The deposit is 5 + 20 + 10 = 35, and 35 × 1.03 = 36.05 with the card fee; the row is a
        ' hold with GuestID -1, the order number, balance 117 and deposit 35.
        Dim res As DataRow = Rows("Select * FROM ReservTbl").Single()
        Assert.Equal({"A1", "-1", "1056", "117", "35"}, {res("SiteNum"), res("GuestID"), res("WebOrderNumber"), res("Balance"), res("DepositAmountRequested")}.Select(Function(v) v.ToString))
        ' WebTransDate is stamped with the hold time; the expiry test shows holds are aged by this
        ' column.
        Assert.True((Now - CDate(res("WebTransDate"))).TotalMinutes < 1)
        Assert.Equal(80, CSng(Rows("Select SubTotal FROM CampChargesTbl WHERE ResNum = 1").Single()(0)))
        ' The site charge is one line of 80, and the discount and five fees make six debits.
        Assert.Equal(6, Rows("Select * FROM DebitsTbl WHERE ResNum = 1").Length)
    End Sub

    <Theory>
    <InlineData(0, 25, "25.00")>
    <InlineData(1, 0, "40.00")>
    <InlineData(2, 0, "120.00")>
    <InlineData(3, 25, "30.00")>
    <InlineData(4, 0, "80.00")>
    Public Sub HoldDepositFollowsTheAmountMethod(method As Integer, amount As Single, deposit As String)
        ' Method 4 takes the nights from the deposit rule.
        If method = 4 Then TestDatabase.Insert("RulesTbl", "GUID", "d1", "RuleName", "Two nights", "RuleType", "Deposit", "Enabled", "1", "RPID", 0, "Condition", "Type=Campsite", "Action", "Deposit=2 Nights")
        ' Check-out a day later gives 3 nights at 40 = 120; the expected deposits fit a flat 25,
        ' one night (40, with DefDepositDays 1), the whole stay (120), 25 % of it (30) and the
        ' rule's two nights (80).
        Setting("WebResSetup", "DefDepositDays", 1, "RTWebResAmountMethod", method, "RTWebResAmount", amount)
        Assert.Contains("<AMOUNT>" & deposit & "</AMOUNT>", SendHold("A1", checkOut:="06/13/2030"))
    End Sub

    <Fact>
    Public Sub HoldOfATakenSiteIsUnavailable()
        Book(9, "A1", 5)
        ' A booking of A1 on the same nights makes the hold fail, and no hold row is added beside
        ' it.
        Assert.Contains("<Status>Unavailable</Status>", SendHold("A1"))
        Assert.Single(Rows("Select * FROM ReservTbl"))
    End Sub

    <Fact>
    Public Sub HoldByTypeTakesAFreeSiteOfTheUnitType()
        Book(9, "A1", 5)
        ' With reserve by type 1 the site field carries a unit type; A1 is booked, so the free RV
        ' site A2 is held.
        Assert.Contains("<Status>HoldSuccessful</Status>", SendHold("RV", byType:=1))
        Assert.Equal("A2", Rows("Select SiteNum FROM ReservTbl WHERE GuestID = -1").Single()(0))
        Book(20, "T1", 5)
        ' With T1 booked no tent site is left, and the whole reply is the Unavailable form with a
        ' zero amount and reservation 0.
        Assert.Equal("<?xml version=""1.0"" standalone=""yes""?><DocumentElement><CGRESPONSE><Status>Unavailable</Status><AMOUNT>.00</AMOUNT><RESNUM>0</RESNUM></CGRESPONSE></DocumentElement>", SendHold("Tent", byType:=1))
    End Sub

    <Fact>
    Public Sub GroupHoldHoldsTheOtherSitesAndIsReleasedWhenOneIsTaken()
        ' A group hold for A1 with the site list A1,A2,A3 holds all three sites.
        Assert.Contains("<Status>HoldSuccessful</Status>", SendHold("A1", 2027619, groupName:="Smith Reunion", groupSites:="A1,A2,A3"))
        Dim held As String() = Rows("Select SiteNum, GuestID, GroupResNum, GroupNum, GroupResNumTot, GroupName, WebOrderNumber FROM ReservTbl ORDER BY ResNum").Select(Function(r) String.Join(" ", r.ItemArray)).ToArray()
        ' All three rows share group reservation 1 and the order number, and are numbered 1 to 3
        ' of a total of 3.
        Assert.Equal({"A1 -1 1 1 3 Smith Reunion 2027619", "A2 -1 1 2 3 Smith Reunion 2027619", "A3 -1 1 3 3 Smith Reunion 2027619"}, held)

        ' A1 is taken (by the group above) when a second group asks for A4, T1 and A1: A4 and T1 are let go.
        Assert.Contains("<RESNUM>4</RESNUM>", SendHold("A4", 2027620, groupName:="Jones", groupSites:="A4,T1,A1"))
        ' The second group's reply still names reservation 4, but only the first group's rows
        ' remain, so A4 and T1 were released again.
        Assert.Equal({"A1", "A2", "A3"}, Rows("Select SiteNum FROM ReservTbl ORDER BY ResNum").Select(Function(r) CStr(r(0))).ToArray())
    End Sub

    <Fact>
    Public Sub ConfirmMakesTheHoldAReservationOfTheGuestWithThePayment()
        SendHold("A1")
        ' Confirms reservation 1, the hold made just before.
        Dim reply As String = Send(Confirm, 1)

        ' The reply dates are expected in the default Date to String form, which is why the
        ' expected text concatenates date literals.
        Assert.Equal("<?xml version=""1.0"" standalone=""yes""?><DocumentElement><CGRESPONSE><STATUS>Confirmed</STATUS><RESNUM>1</RESNUM><CHECKIN>" & #6/10/2030# & "</CHECKIN><CHECKOUT>" & #6/12/2030# & "</CHECKOUT></CGRESPONSE></DocumentElement>", reply)
        Dim guest As DataRow = Rows("Select * FROM GuestHistoryTbl").Single()
        Assert.Equal({"Jane", "Sample", "100 Main St", "Springfield", "SD", "USA", "00000", "(555) 555-0100", "guest@mail.example"},
                     {"FirstName", "LastName", "Address", "City", "State", "Country", "ZipCode", "Phone", "Email"}.Select(Function(c) CStr(guest(c))))
        Dim res As DataRow = Rows("Select * FROM ReservTbl").Single()
        ' The hold's GuestID -1 is replaced by the new guest, and the balance is 80 + 1.20 fee −
        ' 41.20 paid = 40.
        Assert.Equal({guest("GuestID").ToString, "40"}, {res("GuestID").ToString, res("Balance").ToString})
        Assert.Contains("Late arrival", CStr(Rows("Select Notes FROM ResNotesTbl WHERE ResNum = 1").Single()(0)))
        ' The payment with the card fee (amount less payamount), the card (savecard=Y), the vehicle and the rig.
        Assert.Equal({"41.2", "100000000001", "VISA"}, Rows("Select AmountApplied, XCTransID, CurrencyType FROM CreditsTbl WHERE ResNum = 1").Single().ItemArray.Select(Function(v) v.ToString))
        Assert.Equal({"Processing Fee 1.2"}, Rows("Select Description, Total FROM DebitsTbl WHERE ResNum = 1").Select(Function(r) String.Join(" ", r.ItemArray)))
        ' savecard=Y stores the card token under the guest.
        Assert.Equal({guest("GuestID").ToString, "0400000000004242", "VISA"}, Rows("Select GuestID, XCToken, CCType FROM CreditCardTbl").Single().ItemArray.Select(Function(v) v.ToString))
        Assert.Equal({"2020 Ford Red ABC123 SD"}, VehicleManager.GetVehiclesByReservation(1).Select(Function(v) String.Join(" ", v.Year, v.MakeModel, v.Color, v.License, v.State)))
        Assert.Equal({"Pull Behind 27"}, Rows("Select UnitType, UnitLength FROM RigInfoTbl a INNER JOIN RigLinkTbl b ON a.RowID = b.RigID WHERE b.ResNumber = 1").Select(Function(r) String.Join(" ", r.ItemArray)))
        Assert.Equal({"New Web Reservation created", "Processing Fee", "New Web Reservation Payment"}, Rows("Select Description FROM ResLogTbl WHERE ResNum = 1 ORDER BY RowID").Select(Function(r) CStr(r(0))))
        ' WebResLogTbl links web order 1056 to reservation 1.
        Assert.Equal({"1056 1"}, Rows("Select WONum, ResNum FROM WebResLogTbl").Select(Function(r) String.Join(" ", r.ItemArray)))
    End Sub

    <Fact>
    Public Sub ConfirmMatchesAReturningGuestAndRefusesAPaidOrMissingReservation()
        ' A guest with the same name and e-mail is already on file as 7.
        TestDatabase.Insert("GuestHistoryTbl", "GuestID", 7, "FirstName", "Jane", "LastName", "Sample", "Email", "guest@mail.example")
        SendHold("A1")
        Assert.Contains("<STATUS>Confirmed</STATUS>", Send(Confirm, 1))
        ' The reservation takes the existing guest, and no second guest row is made.
        Assert.Equal("7", Rows("Select GuestID FROM ReservTbl").Single()(0).ToString)
        Assert.Single(Rows("Select * FROM GuestHistoryTbl"))
        ' A second confirm of the now-paid reservation is refused as BadRequest, and the missing
        ' reservation 5 gets ConfirmFailed; neither adds a payment.
        Assert.Equal("<?xml version=""1.0"" standalone=""yes""?><DocumentElement><CGRESPONSE><STATUS>BadRequest</STATUS><RESNUM>1</RESNUM></CGRESPONSE></DocumentElement>", Send(Confirm, 1))
        Assert.Contains("<STATUS>ConfirmFailed</STATUS><RESNUM>5</RESNUM>", Send(Confirm, 5))
        Assert.Single(Rows("Select * FROM CreditsTbl"))
    End Sub

    <Fact>
    Public Sub ReleaseLetsTheOrdersHoldsGo()
        SendHold("A1", 1056)
        SendHold("A2", 1057)
        ' A group member row of order 1056 with GuestID -3, booked directly.
        Book(9, "A3", -3, 9, "Smith Reunion", Now, 1056)
        Assert.Equal("<?xml version=""1.0"" standalone=""yes""?><DocumentElement><CGRESPONSE><STATUS>Hold Released</STATUS><WONUM>1056</WONUM></CGRESPONSE></DocumentElement>", Send("4mode=release&WONum=1056"))
        ' Releasing order 1056 removes its plain hold on A1 and turns the group row on A3 from -3
        ' to -2; the hold of order 1057 stays.
        Assert.Equal({"A2 -1", "A3 -2"}, Rows("Select SiteNum, GuestID FROM ReservTbl ORDER BY SiteNum").Select(Function(r) String.Join(" ", r.ItemArray)))
        ' The released hold's site charges are removed too.
        Assert.Empty(Rows("Select * FROM CampChargesTbl WHERE ResNum = 1"))
        ' An empty or non-numeric order number fails, and the empty one echoes WONum 0.
        Assert.Contains("<STATUS>Release Failed, invalid or missing Web Order Number</STATUS><WONUM>0</WONUM>", Send("4mode=release&WONum="))
        Assert.Contains("<STATUS>Release Failed, invalid or missing Web Order Number</STATUS>", Send("4mode=release&WONum=x"))
    End Sub

    <Fact>
    Public Sub ExpiredHoldsAreRemovedByTheMaintenanceRound()
        ' Two plain holds and two group member holds, one of each 20 minutes old and one 5 minutes
        ' old.
        Book(1, "A1", -1, webTransDate:=Now.AddMinutes(-20))
        Book(2, "A2", -1, webTransDate:=Now.AddMinutes(-5))
        Book(3, "A3", -3, 9, "Smith Reunion", Now.AddMinutes(-20))
        Book(4, "A4", -3, 9, "Smith Reunion", Now.AddMinutes(-5))
        ' Six rounds are expected to include the one that removes expired holds.
        Tick(6)
        ' The 20-minute plain hold is deleted, the 20-minute group row goes back to -2, and both
        ' 5-minute rows are left as they were.
        Assert.Equal({"2 -1", "3 -2", "4 -3"}, Rows("Select ResNum, GuestID FROM ReservTbl ORDER BY ResNum").Select(Function(r) String.Join(" ", r.ItemArray)))
        ' The group row that went back to -2 also loses its hold time.
        Assert.True(IsDBNull(Rows("Select WebTransDate FROM ReservTbl WHERE ResNum = 3").Single()(0)))
    End Sub

End Class
