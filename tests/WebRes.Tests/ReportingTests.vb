' Builds each report type for reservation 10 and checks the HTML that comes back. Setup seeds one
' guest with a stay, charge and tax lines, a fee, firewood, a discount, a payment, a group partner
' reservation, a vehicle and a receipt number. Build calls Reporting.BuildHTMLReport, which reads
' the template from the folder of the report path it is given. AssertFilled checks both the
' expected fragments and that no brace is left in the output.
Imports System.IO
Imports TorriNor
Imports Xunit

''' <summary>
''' The five reports of 001 over the database stand-in, filled from the shipped templates (copied
''' beside the tests). One reservation: Ann Lee on site A1, two nights at 40.00 with 4.80 tax, a
''' reservation fee, firewood with tax, a club discount and one payment.
''' </summary>
Public Class ReportingTests

    ''' <summary>
    ''' The templates are looked up in this path's folder, so the Reports folder under the test
    ''' binaries must hold them.
    ''' </summary>
    Private ReadOnly reportPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Reports", "report.html")

    Public Sub New()
        TestDatabase.Create()
        Insert("GuestHistoryTbl", "GuestID", 5, "FirstName", "Ann", "LastName", "Lee", "Address", "12 Oak St", "City", "Springfield", "State", "IL", "ZipCode", "62701")
        Insert("SiteTbl", "SiteNum", "A1", "SiteType", "Campsite", "HookupElec", True, "HookupElecAmps", "30", "HookupWater", True)
        ' The stored balance, 47.52, is what the confirmation and cancellation print. Each
        ' letter's notes column is distinct, so a fact can tell which one a template used.
        Insert("ReservTbl", "ResNum", 10, "SiteNum", "A1", "ResType", "Campsite", "GuestID", 5, "CheckIn", #7/1/2030#, "CheckOut", #7/3/2030#,
               "DateMade", #6/1/2030#, "Adults", 2, "Children", 1, "Employee", "Bob", "Balance", 47.52, "GroupResNum", 10, "GroupNum", 1,
               "GroupName", "Lee Family", "ConfLetNotes", "Quiet spot", "CancelNotes", "Plans changed", "ThankLetNotes", "Come back soon")
        ' A second reservation in group 10, which makes the group confirmation count two spaces.
        Insert("ReservTbl", "ResNum", 11, "SiteNum", "A2", "ResType", "Campsite", "GuestID", 5, "CheckIn", #7/1/2030#, "CheckOut", #7/3/2030#,
               "GroupResNum", 10, "GroupNum", 2)
        Insert("CampChargesTbl", "ResNum", 10, "RateCode", "Daily", "Rate", 40, "SubTotal", 80, "DateRange", "07/01/2030 - 07/03/2030",
               "SiteNum", "A1", "StayLength", 2, "DisplayLineID", 1)
        ' The 4.80 tax is kept as a charge line of its own, apart from the 80.00 of site charges.
        Insert("CampChargesTbl", "ResNum", 10, "RateCode", "Tax1", "SubTotal", 4.8, "DisplayLineID", 2)
        ' This item marks the debit described as Reservation Fee as the reservation fee.
        Insert("ChargeDiscItemsTbl", "Apply", "ResFee", "Description", "Reservation Fee")
        Insert("DebitsTbl", "ResNum", 10, "ChargeDate", #6/1/2030#, "ChargeType", "Charge", "Category", "Fees", "Description", "Reservation Fee",
               "ChargeAmount", 5, "Quantity", 1, "SubTotal", 5, "Total", 5)
        ' Two bundles of firewood at 6.00 is 12.00, plus 0.72 tax gives 12.72; the 0.72 is what
        ' lifts total tax to 5.52.
        Insert("DebitsTbl", "ResNum", 10, "ChargeDate", #7/1/2030#, "ChargeType", "Charge", "Category", "Misc Additional Charges", "Description", "Firewood",
               "ChargeAmount", 6, "Quantity", 2, "SubTotal", 12, "Tax1", 0.72, "Total", 12.72)
        Insert("DebitsTbl", "ResNum", 10, "ChargeDate", #7/1/2030#, "ChargeType", "Disc", "Category", "Misc Discount", "Description", "Club discount",
               "ChargeAmount", -5, "Quantity", 1, "SubTotal", -5, "Total", -5)
        ' 60.00 was tendered and 50.00 applied. The confirmation lists the tendered amount in the
        ' payment row, and the totals use the applied amount.
        Insert("CreditsTbl", "PaymentNumber", 1, "ResNum", 10, "Date", #6/1/2030#, "AmountTendered", 60, "AmountApplied", 50,
               "PayCredType", "Cash", "CurrencyType", "USD", "Status", "Applied")
        Insert("AppSystem", "ID", "ConfirmLetterSiteText", "BigData", "See you at the campsite")
        Insert("AppSystem", "ID", "ConfirmLetterCabinText", "BigData", "")
        Insert("VehInfoTbl", "RowID", 1, "Year", 2020, "Make", "Ford F150", "Color", "Red", "LicPlate", "XYZ 789", "State", "IL")
        ' Linking vehicle 1 to reservation 10 puts its year, make and plate on the check-in
        ' receipt.
        Insert("VehicleLinkTbl", "VehicleID", 1, "Resnumber", 10)
        Insert("CheckInReceiptTbl", "ResNum", 10, "ReceiptNum", 3, "DateTIme", #7/1/2030#)
    End Sub

    ''' <summary>
    ''' Every report is built for reservation 10 into the same report path.
    ''' </summary>
    Private Function Build(type As Reporting.ReportType) As String
        Return New Reporting().BuildHTMLReport(type, 10, True, reportPath)
    End Function

    Private Shared Sub AssertFilled(html As String, ParamArray expected() As String)
        For Each s As String In expected
            Assert.Contains(s, html)
        Next
        ' A brace left in the output counts as a template field that was not filled.
        Assert.DoesNotContain("{", html)
        Assert.DoesNotContain("}", html)
    End Sub

    <Fact>
    Public Sub ConfirmationShowsStayChargesTaxesPaymentsAndBalance()
        ' Fees billed leave out the 4.80 tax; tax adds the firewood's 0.72; the fee is taken out
        ' of the additional charges (17.00 - 5.00); the payment row shows the amount tendered.
        AssertFilled(Build(Reporting.ReportType.Confirmation),
                     "Reservation Confirmation", "Ann Lee - #5", "12 Oak St", "Springfield, IL, 62701", "See you at the campsite",
                     "<td>07/01/2030</td>", "<td>07/03/2030</td>", "<td>06/01/2030</td>", "<td>A1</td>", "07/01/2030 - 07/03/2030",
                     "<td>Daily</td>", Format(40, "currency"), "<td>Firewood</td>", "<td>Club discount</td>",
                     "<td>Reservation Fee</td><td>" & Format(5, "currency"), "<td>Additional Charges</td><td>" & Format(12, "currency"),
                     "<td>Rental Space Fees Billed</td><td>" & Format(80, "currency"), "<td>Tax</td><td>$5.52</td>",
                     "<td>Discounts</td><td>" & Format(-5, "currency"), "<td>" & Format(60, "currency") & "</td>",
                     "<td>Payments Received</td><td>" & Format(50, "currency"), "<td>Balance</td><td>" & Format(47.52, "currency"), "Quiet spot")
    End Sub

    <Fact>
    Public Sub CancellationUsesItsOwnTemplateAndNotes()
        Dim html As String = Build(Reporting.ReportType.Cancellation)
        AssertFilled(html, "Reservation Cancellation", "Ann Lee - #5", "<td>07/01/2030</td>", "Plans changed",
                     "<td>Balance</td><td>" & Format(47.52, "currency"))
        ' The cancellation uses the cancellation notes and leaves out the confirmation notes.
        Assert.DoesNotContain("Quiet spot", html)
    End Sub

    <Fact>
    Public Sub GroupConfirmationCountsTheGroupsSpaces()
        ' Dates in this report use ToShortDateString, while the confirmation writes MM/dd/yyyy.
        AssertFilled(Build(Reporting.ReportType.GroupConfirmation),
                     "Ann Lee", "Dear Ann,", "12 Oak St", "Lee Family", "<td>Number of Spaces</td><td>2</td>",
                     "<td>Group Reservation Number</td><td>10</td>", "<td>" & #7/1/2030#.ToShortDateString & "</td>",
                     "<td>" & #7/3/2030#.ToShortDateString & "</td>", "<td>Length of Stay</td><td>2</td>",
                     "<td>Space Type</td><td>Campsite</td>", "<td>Taken By</td><td>Bob</td>", "Quiet spot")
    End Sub

    <Fact>
    Public Sub CheckInReceiptAddsChargesTaxesAndPaymentsToTheBalance()
        ' 80.00 rental + 12.00 firewood - 5.00 discount + 5.52 tax (4.80 + 0.72) = 92.52, less
        ' 50.00 applied. The fee debit is in no listed category, so it is not counted.
        AssertFilled(Build(Reporting.ReportType.FullPageCheckInReceipt),
                     "Check In Receipt 3", "Ann Lee", "12 Oak St", "Springfield, IL 62701", "<td>A1</td>",
                     #7/1/2030#.ToShortDateString, "2020 Ford F150", "XYZ 789", "<td>Tax1</td>", "<td>Firewood</td>",
                     "<td>Club discount</td>", "<td>Rental Space Charges</td><td>" & Format(80, "currency"),
                     "<td>Additional Charges</td><td>" & Format(12, "currency"), "<td>Discounts</td><td>" & Format(-5, "currency"),
                     "<td>Total Tax</td><td>" & Format(5.52, "currency"), "<td>Total</td><td>" & Format(92.52, "currency"),
                     "<td>Payments</td><td>" & Format(50, "currency"), "<td>Balance</td><td>" & Format(42.52, "currency"))
    End Sub

    <Fact>
    Public Sub ThankYouLetterIsAddressedToTheGuest()
        ' The thank-you letter is dated with the current date, not a stay date.
        AssertFilled(Build(Reporting.ReportType.ThankYouLetter),
                     "Ann Lee", "Dear Ann,", "12 Oak St", "Springfield, IL, 62701", "Come back soon", Now.ToShortDateString)
    End Sub

    <Fact>
    Public Sub MissingTemplateIsReportedInPlaceOfTheLetter()
        ' A fresh folder named after the process ID, with no templates in it.
        Dim folder As String = Path.Combine(Path.GetTempPath(), "no-templates-" & Process.GetCurrentProcess().Id)
        Directory.CreateDirectory(folder)
        Dim missingPath As String = Path.Combine(folder, "report.html")
        ' Instead of throwing, the method returns the report path, a hyphen and the template path
        ' it could not find, which sits in the same folder.
        Assert.Equal(missingPath & " - Unable to locate " & Path.Combine(folder, "Confirm.html"),
                     New Reporting().BuildHTMLReport(Reporting.ReportType.Confirmation, 10, True, missingPath))
    End Sub

End Class
