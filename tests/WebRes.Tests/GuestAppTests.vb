' Drives the guest app's JSON requests end to end. Each fact builds a request string and hands it
' to Send, which encrypts it, runs it through Service1.ProcessRequest and decrypts the reply. The
' fact then checks the reply text and reads the stored rows back through the business-logic
' managers. xUnit makes a new instance for every fact, so this constructor calls
' TestDatabase.Create and seeds the same guests, reservations, charges, payment, rig and note each
' time. It then reloads Utilities.systemSetup so the service reads the seeded setup.
Imports WebRes.BLL.BusinessLogic
Imports WebRes.BO.BusinessObjects
Imports WebRes.DB.Database
Imports WebRes.Util.Globals
Imports Xunit

''' <summary>
''' The guest app's JSON requests (Service1.HandlejSonRequest) through Service1.ProcessRequest.
''' Jane (guest 1) holds reservation 1 on A1 from today for two nights (80.00 site, 4.80 tax, 20.00
''' paid, a rig and a note) and a past stay, 3; Bob (guest 2) is checked in on A2 (reservation 2).
''' Receipts and payment mails go to the SMTP server on 127.0.0.1:2525 (test.sh starts one): a
''' status "Success" says the mail was sent, "Success, email send failure" that it was not.
''' </summary>
Public Class GuestAppTests

    ''' <summary>
    ''' Seeds every table the guest requests read, in dependency order: sites, then guests,
    ''' reservations, and the rows hung off reservation 1. The setup is reloaded last so it sees all
    ''' of them.
    ''' </summary>
    Public Sub New()
        TestDatabase.Create()
        ' Points the WebRequestURL registry value at port 9 on the local machine, so any request
        ' built from it stays on this host.
        Tools.SetHKLMRegistryValue(Constants.HKLM_Node, "WebRequestURL", "http://127.0.0.1:9")
        ' Updates the SystemTbl row keyed on CGName with a campground name and office address.
        ' This has to run before the setup is reloaded at the end of the constructor, or
        ' Utilities.systemSetup would not carry them.
        Call New DataAccess().ExecuteNonQuery("SystemTbl", DataAccess.ExecuteType.Update, New DBParamList From {New ColumnNameValuePair("CGName", "Campground"), New ColumnNameValuePair("Email", "office@campground.example")}, "CGName")
        ' This password is what ResDetails compares a request's CWConnectID against; only a
        ' request carrying it gets the notes back.
        TestDatabase.Insert("AppSystem", "ID", "CWConnectPW", "Data", "app-pw")
        For Each site As String In {"A1", "A2"}
            ' Tax1 is flagged on both sites, which matches the 4.80 tax debit seeded for
            ' reservation 1's 80.00 of site charges.
            TestDatabase.Insert("SiteTbl", "SiteNum", site, "SiteType", "Campsite", "UnitType", "RV", "StdOccup", 4, "Tax1", 1, "Tax2", 0, "Tax3", 0)
        Next
        TestDatabase.Insert("GuestHistoryTbl", "GuestID", 1, "FirstName", "Jane", "LastName", "Sample", "Email", "jane@mail.example", "Address", "100 Main St", "City", "Springfield", "State", "SD", "ZipCode", "00000")
        TestDatabase.Insert("GuestHistoryTbl", "GuestID", 2, "FirstName", "Bob", "LastName", "Other", "Email", "bob@mail.example")
        ' The stored balance is passed in rather than derived: 80.00 site plus 4.80 tax less the
        ' 20.00 payment gives 64.80, the figure the ResDetails and CheckinInitiate facts expect
        ' back.
        AddReservation(1, 1, "A1", Today, Today.AddDays(2), "Reserved", 64.8)
        ' Runs from yesterday to three days ahead with status Checked In, so ResStatus for guest 2
        ' reports CheckedIn true with exactly these two dates.
        AddReservation(2, 2, "A2", Today.AddDays(-1), Today.AddDays(3), "Checked In", 0)
        ' A stay that checked in 30 days ago and out 28 days ago. It falls inside the check-in
        ' window of the by-date fact but outside the current list, and it is the reservation
        ' ReceiptRequest mails.
        AddReservation(3, 1, "A2", Today.AddDays(-30), Today.AddDays(-28), "Checked Out", 0)
        TestDatabase.Insert("ResNotesTbl", "ResNum", 1, "Notes", "Gate code 1234")
        TestDatabase.Insert("CampChargesTbl", "ResNum", 1, "ChargeDate", Today, "RateCode", "Daily", "Rate", 40, "SubTotal", 80, "SiteNum", "A1", "StayLength", 2)
        TestDatabase.Insert("DebitsTbl", "ResNum", 1, "ChargeDate", Today, "ChargeType", "Tax", "Category", "Tax", "Description", "Tax1", "ChargeAmount", 4.8, "Quantity", 1, "SubTotal", 4.8, "Total", 4.8)
        ' The seeded payment carries transaction ID T1. The Card fragment uses T2, so the first
        ' NewPayment with it is not taken for a repeat.
        TestDatabase.Insert("CreditsTbl", "PaymentNumber", 1, "ResNum", 1, "Date", Today.AddDays(-10), "AmountTendered", 20, "AmountApplied", 20, "PayCredType", "Deposit", "CurrencyType", "VISA", "Status", "Applied", "GroupResNum", 1, "XCTransID", "T1")
        TestDatabase.Insert("RigInfoTbl", "RowID", 1, "GuestID", 1, "UnitType", "Motor Home", "UnitLength", 32, "UnitWidth", 8)
        ' Linking rig 1 to reservation 1 is what makes the replies report RigType Motor Home and
        ' RigLength 32.
        TestDatabase.Insert("RigLinkTbl", "ResNumber", 1, "RigID", 1)
        Utilities.systemSetup = SystemSetupManager.GetSystemSetup()
    End Sub

    ''' <summary>
    ''' Every reservation is its own group (GroupResNum equals ResNum), has two adults and was made
    ''' 40 days ago. The balance is written as given, with no recomputation from charges.
    ''' </summary>
    Private Shared Sub AddReservation(resNum As Integer, guestID As Integer, site As String, checkIn As Date, checkOut As Date, status As String, balance As Single)
        TestDatabase.Insert("ReservTbl", "ResNum", resNum, "GroupResNum", resNum, "SiteNum", site, "ResType", "Campsite", "GuestID", guestID, "CheckIn", checkIn,
                            "CheckOut", checkOut, "DateMade", Today.AddDays(-40), "Adults", 2, "Status", status, "Balance", balance)
    End Sub

    ''' <summary>
    ''' A JSON fragment without braces that is spliced into payment requests after a comma. It
    ''' supplies the card fields and transaction ID T2.
    ''' </summary>
    Private Const Card As String = """TransactionID"":""T2"",""CardType"":""vi"",""CardNum"":""XXXX1111"",""Token"":""9400000000001111"",""ExpDate"":""12/30"",""NameOnCard"":""Jane Sample"""

    <Fact>
    Public Sub ResStatusTellsWhetherTheGuestIsCheckedInWithTheDates()
        ' The expected dates are built with ToShortDateString, so they match the reply only when
        ' the service formats under the same culture as the test.
        Assert.Equal("{""CheckedIn"":true,""CheckInDate"":""" & Today.AddDays(-1).ToShortDateString & """,""CheckOutDate"":""" & Today.AddDays(3).ToShortDateString & """}",
                     Send("{""RequestType"":""ResStatus"",""Email"":""bob@mail.example""}"))
        ' Guest 1's reservations are Reserved and Checked Out, and neither counts as checked in.
        Assert.Contains("""CheckedIn"":false", Send("{""RequestType"":""ResStatus"",""Email"":""jane@mail.example""}"))
    End Sub

    <Fact>
    Public Sub GuestReservationsListCurrentStaysOrThoseInADateRangeByCheckInOrCheckOut()
        Dim current As String = Send("{""RequestType"":""GuestReservations"",""Email"":""jane@mail.example""}")
        ' The window from 31 to 29 days ago holds reservation 3's check-in at 30 days ago but not
        ' reservation 1's check-in today.
        Dim byCheckIn As String = Send("{""RequestType"":""GuestReservationsByDate"",""Email"":""jane@mail.example"",""StartDate"":""" & Today.AddDays(-31).ToShortDateString & """,""EndDate"":""" & Today.AddDays(-29).ToShortDateString & """}")
        ' The window from tomorrow to two days ahead holds reservation 1's check-out at two days
        ' ahead, while reservation 3 checked out 28 days ago.
        Dim byCheckOut As String = Send("{""RequestType"":""GuestReservationsByDateCheckOut"",""Email"":""jane@mail.example"",""StartDate"":""" & Today.AddDays(1).ToShortDateString & """,""EndDate"":""" & Today.AddDays(2).ToShortDateString & """}")

        Assert.StartsWith("[{""ReservationNumber"":1,", current)
        Assert.Contains("""RigType"":""Motor Home"",""RigLength"":32,", current)
        Assert.Contains("""LastPayment"":{""PaymentNumber"":1,", current)
        Assert.DoesNotContain("""ReservationNumber"":3,", current)
        Assert.StartsWith("[{""ReservationNumber"":3,", byCheckIn)
        Assert.DoesNotContain("""ReservationNumber"":1,", byCheckIn)
        Assert.StartsWith("[{""ReservationNumber"":1,", byCheckOut)
        Assert.DoesNotContain("""ReservationNumber"":3,", byCheckOut)
        ' An address with no guest gets an empty string back, not an empty JSON array.
        Assert.Equal("", Send("{""RequestType"":""GuestReservations"",""Email"":""nobody@mail.example""}"))
    End Sub

    <Fact>
    Public Sub ResDetailsGivesTheCostSummaryWithNotesOnlyForTheApp()
        Dim guest As String = Send("{""RequestType"":""ResDetails"",""ResNum"":1}")
        ' The same request, differing only by the matching app password.
        Dim app As String = Send("{""RequestType"":""ResDetails"",""ResNum"":1,""CWConnectID"":""app-pw""}")

        ' The reply sums each table on its own: 80 + 4.8 - 20 = 64.8, which matches the stored
        ' balance.
        Assert.Contains("""ChargesTotal"":80,""DebitsTotal"":4.8,""CreditsTotal"":20,""Balance"":64.8,", guest)
        Assert.Contains("""RigType"":""Motor Home""", guest)
        ' Without the app password the Notes field is still present but empty.
        Assert.EndsWith("""Notes"":""""}", guest)
        Assert.EndsWith("""Notes"":""Gate code 1234""}", app)
        Assert.Contains("""Status"":""Reservation Not Found""", Send("{""RequestType"":""ResDetails"",""ResNum"":99}"))
    End Sub

    <Fact>
    Public Sub CheckinInitiateAddsTheVehicleThenLinksItAndSavesTheArrivalNote()
        Dim first As String = Send("{""RequestType"":""CheckinInitiate"",""ResNum"":1,""VehYear"":""2020"",""VehMake"":""Ford"",""VehModel"":""F150"",""VehColor"":""Red"",""VehLic"":""ABC123"",""VehState"":""SD"",""EstArrival"":""3 PM""}")
        ' The second call leaves out color, licence and state and gives a new arrival time. The
        ' later asserts show it adds no second vehicle but does add a second note and log entry.
        Send("{""RequestType"":""CheckinInitiate"",""ResNum"":1,""VehYear"":""2020"",""VehMake"":""Ford"",""VehModel"":""F150"",""EstArrival"":""4 PM""}")

        Assert.Contains("""ReservationNumber"":1,", first)
        Assert.Contains("""Balance"":64.8,", first)
        Dim vehicle As Vehicle = Assert.Single(VehicleManager.GetVehiclesByGuestID(1))
        Assert.Equal({"2020", "Ford F150", "Red", "ABC123"}, {CStr(vehicle.Year), vehicle.MakeModel, vehicle.Color, vehicle.License})
        ' Both arrival times are found in the one note, so each call appends to the note instead
        ' of replacing it.
        Assert.Contains("Online Checkin initiated. Estimated arrival time: 4 PM", ReservationNoteManager.GetNote(1).Note)
        Assert.Contains("Online Checkin initiated. Estimated arrival time: 3 PM", ReservationNoteManager.GetNote(1).Note)
        Assert.Equal(2, ResLogManager.GetItemsByReservation(1).Where(Function(l) l.Description = "Check In initiated").Count())
    End Sub

    <Fact>
    Public Sub CheckInFinalizeTakesThePaymentWithSurchargeAndMailsTheReceipt()
        ' 66.80 charged for a 64.80 balance: 2.00 card surcharge.
        Dim reply As String = Send("{""RequestType"":""CheckInFinalize"",""ResNum"":1,""Amount"":66.8,""PayAmount"":64.8," & Card & "}")

        ' SiteType in the reply joins the site's type and unit type with a hyphen, here Campsite
        ' and RV.
        Assert.Equal("{""Status"":""Success"",""SiteType"":""Campsite-RV"",""SiteNum"":""A1""}", reply)
        Dim res As Reservation = ReservationManager.GetReservation(1)
        ' The balance goes to zero because the fee is added as a debit before the payment is
        ' applied: 64.80 + 2.00 - 66.80 = 0.
        Assert.Equal({"Checked In", "0"}, {res.ReservationStatus, CStr(res.Balance)})
        Assert.Contains(DebitManager.GetDebitsByReservationNumber(1), Function(d) d.Description = "Processing Fee" AndAlso d.Total = 2)
        ' The F suffix makes the literal a Single, matching the type the stored amount is compared
        ' as.
        Assert.Contains(PaymentManager.GetPayments(1), Function(p) p.XCTransID = "T2" AndAlso p.AmountApplied = 66.8F)
        ' The card is stored for the guest even though this request sends no SaveCard flag.
        Assert.Equal("XXXX1111", Assert.Single(CreditCardManager.GetItemsByGuestID(1)).CCDisplay)
    End Sub

    <Fact>
    Public Sub CheckOutTakesAnOptionalPaymentAndLogsIt()
        ' The amount equals the whole balance, so after check-out the balance should read zero.
        Dim reply As String = Send("{""RequestType"":""CheckOut"",""ResNum"":1,""Amount"":64.8," & Card & "}")

        Assert.Contains("""Status"":""Success""", reply)
        Dim res As Reservation = ReservationManager.GetReservation(1)
        Assert.Equal({"Checked Out", "0"}, {res.ReservationStatus, CStr(res.Balance)})
        ' The log holds exactly these two entries, with the payment written before the completion
        ' entry.
        Assert.Equal({"Check Out Payment", "Check Out Complete"}, ResLogManager.GetItemsByReservation(1).Select(Function(l) l.Description).ToArray())
    End Sub

    <Fact>
    Public Sub NewPaymentLowersTheBalanceSavesTheCardAndRefusesARepeatedTransaction()
        ' The identical request is sent twice, so the second reuses transaction ID T2.
        Dim request As String = "{""RequestType"":""NewPayment"",""ResNum"":1,""Amount"":10,""SaveCard"":""Y""," & Card & "}"

        Assert.Contains("""Status"":""Success""", Send(request))
        Assert.Contains("""Status"":""Failed: Transaction ID exists""", Send(request))
        ' Only the first payment counts: 64.80 - 10.00 = 54.80.
        Assert.Equal(54.8F, ReservationManager.GetReservation(1).Balance)
        ' Two payments remain, the seeded one and the first of these two.
        Assert.Equal(2, PaymentManager.GetPayments(1).Count)
        ' SaveCard was sent twice, but only one card row exists for the guest.
        Assert.Single(CreditCardManager.GetItemsByGuestID(1))
    End Sub

    <Fact>
    Public Sub ReceiptRequestMailsTheReceiptToTheGivenAddress()
        ' The receipt is for the past stay and goes to an address that is not the guest's own.
        Assert.Contains("""Status"":""Success""", Send("{""RequestType"":""ReceiptRequest"",""ResNum"":3,""Email"":""copy@mail.example""}"))
    End Sub

    <Fact>
    Public Sub GuestConfirmResConfirmsOnceForTheGuestsOwnEmail()
        ' Guest 2's address on guest 1's reservation is refused, and no confirmation time is
        ' stamped.
        Assert.Equal("{""Status"":""Failure"",""Message"":""Missing or invalid email""}", Send("{""RequestType"":""GuestConfirmRes"",""ResNum"":1,""Email"":""bob@mail.example""}"))
        Assert.False(ReservationManager.GetReservation(1).GuestConfirmDT.HasValue)
        ' The guest's own address in different letter case is accepted, so the comparison ignores
        ' case.
        Assert.Equal("{""Status"":""Success"",""Message"":""""}", Send("{""RequestType"":""GuestConfirmRes"",""ResNum"":1,""Email"":""Jane@Mail.example""}"))
        Assert.True(ReservationManager.GetReservation(1).GuestConfirmDT.HasValue)
        ' A second confirmation of the same reservation is refused once the time is set.
        Assert.Equal("{""Status"":""Failure"",""Message"":""Previously Confirmed""}", Send("{""RequestType"":""GuestConfirmRes"",""ResNum"":1,""Email"":""jane@mail.example""}"))
    End Sub

End Class
