' Builds HTML guest documents for one reservation: confirmation, cancellation, group confirmation,
' full-page check-in receipt and thank-you letter. Each is made by reading an HTML template from
' disk and replacing brace placeholders with reservation, guest, charge, payment and setup data
' loaded through business-logic managers. BuildHTMLReport is the single public entry point. It
' writes the CID into global constants, stores the report path in a field and hands off to one
' private builder per report type. Builders with line items fill the template's first row directly
' and insert further rows at HTML-comment markers. _RentalSpaceSetup is loaded lazily and shared
' by the two site-type helpers.
Imports System.IO
Imports System.Net
Imports WebRes.Util
Imports WebRes.BO.BusinessObjects
Imports WebRes.BLL.BusinessLogic
Imports System.Runtime.InteropServices



''' <summary>
''' ComClass exposes Reporting to COM clients under the three identifiers declared below, and its
''' public members (CID, ReportType, BuildHTMLReport) form that interface. Clients registered
''' against these identifiers stop resolving the class if any of them changes.
''' </summary>
<ComClass(Reporting.ClassId, Reporting.InterfaceId, Reporting.EventsId)> _
Public Class Reporting
    ''' <summary>
    ''' Class, interface and events identifiers that the ComClass attribute refers to by name. They
    ''' must stay stable for registered COM clients.
    ''' </summary>
    Public Const ClassId As String = "549442be-aa34-45b3-9ab1-b6ecdaa42ad2"
    Public Const InterfaceId As String = "a64a00f5-7902-4a29-9827-e2482ad6c414"
    Public Const EventsId As String = "fad14885-d3c6-4e96-a0d0-2ac0932de809"


    ''' <summary>
    ''' -1 means no CID was given. BuildHTMLReport tests for exactly this value, so any other
    ''' number, including 0, is treated as a CID install.
    ''' </summary>
    Private _CID As Integer = -1
    Public Property CID As Integer
        Get
            Return _CID
        End Get
        Set(value As Integer)
            _CID = value
        End Set
    End Property
    ''' <summary>
    ''' Report kinds accepted by BuildHTMLReport. Confirmation and Cancellation share one builder
    ''' and differ only by a flag. The other three each have their own builder. Any value outside
    ''' these five produces an empty string.
    ''' </summary>
    Public Enum ReportType
        Confirmation
        GroupConfirmation
        FullPageCheckInReceipt
        Cancellation
        ThankYouLetter
    End Enum


    ''' <summary>
    ''' Filled on first use by SiteNameToSiteType or SiteTypeToSiteName and then reused for the life
    ''' of this instance. Later edits to the rental space setup are not seen by an instance that has
    ''' already loaded it.
    ''' </summary>
    Private _RentalSpaceSetup As WebRes.BO.BusinessObjects.RentalSpaceSetup
    ''' <summary>
    ''' Set by each BuildHTMLReport call. Builders use only its directory part to find their
    ''' templates, so it must be assigned before any of them runs.
    ''' </summary>
    Private reportFolder As String

    ''' <summary>
    ''' Writes the global CID settings, stores reportPath, then selects a builder by reportType and
    ''' returns that builder's HTML. The ErrorMessage a builder fills stays inside this call.
    ''' Callers see only the returned string, which is empty for some failures and carries message
    ''' text for others. confirmationLink reaches only the confirmation and cancellation letters.
    ''' </summary>
    Public Function BuildHTMLReport(reportType As Reporting.ReportType, reservationNumber As Integer, showSiteNumber As Boolean, reportPath As String, Optional confirmationLink As String = "", Optional PrintOnly As Boolean = False) As String
        Dim ErrorMessage As String = ""
        ' The global constants are rewritten on every call. A call made while CID is still -1
        ' turns off the CID-install flag that an earlier call with a real CID turned on.
        ' CustomerID itself keeps its last value in that case.
        If CID <> -1 Then
            Globals.Constants.isCIDInstall = True
            Globals.Constants.CustomerID = CID
        Else
            Globals.Constants.isCIDInstall = False
        End If

        ' reportPath is read as a file path, and templates are looked up in its directory. For
        ' "C:\Reports\any.html" templates come from "C:\Reports". A bare "C:\Reports" with no
        ' trailing separator points at "C:\" instead.
        reportFolder = reportPath
        Select reportType
            ' The boolean argument selects the template and the notes: False gives the
            ' confirmation letter, True gives the cancellation letter.
            Case Reporting.ReportType.Confirmation
                Return GetCancelConfirmLetterHTML(reservationNumber, showSiteNumber, ErrorMessage, False, confirmationLink)
            Case Reporting.ReportType.GroupConfirmation
                Return GetGroupConfirmationHTML(reservationNumber, ErrorMessage)
            Case Reporting.ReportType.FullPageCheckInReceipt
                Return GetFullPageReceiptHTML(reservationNumber, ErrorMessage)
            Case Reporting.ReportType.Cancellation
                Return GetCancelConfirmLetterHTML(reservationNumber, showSiteNumber, ErrorMessage, True, confirmationLink)
            Case Reporting.ReportType.ThankYouLetter
                Return GetThankYouLetterHTML(reservationNumber, ErrorMessage)
            Case Else
                Return ""
        End Select


    End Function
    ''' <summary>
    ''' Builds the receipt from a given stored receipt number rather than the reservation's latest
    ''' receipt. Numbers below 1 return an empty string before any lookup. The reservation, charges
    ''' and setup are then loaded through the reservation number carried on that receipt.
    ''' </summary>
    Private Function GetFullPageReceiptByID(receiptNumber As Integer, ByRef ErrorMessage As String) As String
        If receiptNumber < 1 Then Return ""

        Dim receipt As CheckInReceipt = CheckInReceiptManager.GetReceipt(receiptNumber)
        Dim file As New FileInfo(Path.Combine(New FileInfo(reportFolder).DirectoryName, "\ChkInFullPage.html"))
        If Not file.Exists Then
            ErrorMessage = "Unable to locate " & file.FullName
            Return ""

        End If


        ' ReadTextFile is reached only after the existence check, because it opens the file
        ' without catching errors. An empty template is reported the same way as an unreadable
        ' one.
        Dim checkInTemplate As String = ReadTextFile(file.FullName)

        If String.IsNullOrEmpty(checkInTemplate) Then
            ErrorMessage = "Unable to read Check In template"
            Return ""
        End If
        'Load Objects
        Dim sysSetup As SystemSetup = SystemSetupManager.GetSystemSetup
        Dim reservation As Reservation = ReservationManager.GetReservation(receipt.ReservationNumber)
        Dim charges As CampChargeList = CampChargeManager.GetChargesByReservation(receipt.ReservationNumber)
        Dim debits As DebitList = DebitManager.GetDebitsByReservationNumber(receipt.ReservationNumber)
        Dim payments As CreditList = PaymentManager.GetPayments(receipt.ReservationNumber)
        Dim webResSetup As WebResSetup = WebResSetupManager.GetItem()
        Dim ss As SystemSetup = SystemSetupManager.GetSystemSetup()

        checkInTemplate = checkInTemplate.Replace("{ResNumber}", reservation.ReservationNumber)
        checkInTemplate = checkInTemplate.Replace("CheckOutTime", sysSetup.CheckOutTime)
        checkInTemplate = checkInTemplate.Replace("ReceiptNumber", receiptNumber)
        ' Guest values pass through HtmlText, so characters such as & or < in names and addresses
        ' show as text instead of altering the markup.
        checkInTemplate = checkInTemplate.Replace("{GuestName}", HtmlText(reservation.Guest.FullName))
        checkInTemplate = checkInTemplate.Replace("{GuestAddress}", HtmlText(reservation.Guest.Address))
        checkInTemplate = checkInTemplate.Replace("{GuestCityStateZip}", HtmlText(reservation.Guest.City + ", " + reservation.Guest.State + " " + reservation.Guest.ZipCode))

        checkInTemplate = checkInTemplate.Replace("{SiteNumber}", reservation.RentalSpace.SiteNumber)
        checkInTemplate = checkInTemplate.Replace("{CheckInDate}", reservation.CheckInDate.ToShortDateString)
        checkInTemplate = checkInTemplate.Replace("{CheckOutDate}", reservation.CheckOutDate.ToShortDateString)
        checkInTemplate = checkInTemplate.Replace("{LengthOfStay}", reservation.StayLength)
        checkInTemplate = checkInTemplate.Replace("{Employee}", reservation.EmployeeName)
        ' Here {CreatedDateTime} is the receipt's own date. The reservation-based receipt builder
        ' uses the reservation's DateMade instead.
        checkInTemplate = checkInTemplate.Replace("{CreatedDateTime}", receipt.DateTime.ToShortDateString)

        checkInTemplate = checkInTemplate.Replace("{HookupTypes}", reservation.RentalSpace.Hookups)
        checkInTemplate = checkInTemplate.Replace("{Adults}", CStr(reservation.Adults))
        checkInTemplate = checkInTemplate.Replace("{Children}", CStr(reservation.Children))
        checkInTemplate = checkInTemplate.Replace("{Pets}", CStr(reservation.Pets))
        checkInTemplate = checkInTemplate.Replace("{Free}", CStr(reservation.FreeChildren))

        checkInTemplate = checkInTemplate.Replace("{VehMake}", HtmlText(receipt.VehYearMake))
        checkInTemplate = checkInTemplate.Replace("{VehColor}", HtmlText(receipt.VehicleColor))
        checkInTemplate = checkInTemplate.Replace("{VehLicense}", HtmlText(receipt.LicPlateNum))
        checkInTemplate = checkInTemplate.Replace("{VehState}", HtmlText(receipt.VehState))


        ' season price details table
        Dim SeasonSubHTML As String = "<tr style='height:19pt'>
                    <td>
                        <p class='detailRow'>{SiteNumber}</p>
                    </td>
                    <td>
                        <p class='detailRow'>{StayDates}</p>
                    </td>
                    <td>
                        <p class='detailRow'>{StayLength}</p>
                    </td>
                    <td>
                        <p class='detailRow'>{Rate}</p>
                    </td>
                    <td>
                        <p class='detailRow'>{RateCode}</p>
                    </td>
                    <td>
                        <p class='detailRow'>{ExtraAdults}</p>
                    </td>
                    <td>
                        <p class='detailRow'>{ExtraAdultCharge}</p>
                    </td>
                    <td>
                        <p class='detailRow'>{ExtraChildren}</p>
                    </td>
                    <td>
                        <p class='detailRow'>{ExtraChildCharge}</p>
                    </td>
                    <td>
                        <p class='detailRow'>{PetCharge}</p>
                    </td>
                    <td>
                        <p class='detailRow'>{Subtotal}</p>
                    </td>
                </tr>"

        Dim SeasonRateString As String = ""
        ' Produces one table row per camp charge. Each copy of SeasonSubHTML gets its own
        ' placeholders replaced, and the rows are joined with CRLF and inserted at the
        ' Res-Charge-Detail-Rows marker.
        For Each c As CampCharge In charges
            Dim s As String = SeasonSubHTML
            s = s.Replace("{StayDates}", reservation.CheckInDate.ToShortDateString & " - " & reservation.CheckOutDate.ToShortDateString)
            s = s.Replace("{StayLength}", reservation.StayLength)
            ' Format with "currency" follows the current culture's currency symbol and decimal
            ' places.
            s = s.Replace("{Rate}", Format(c.Rate, "currency"))
            s = s.Replace("{RateCode}", c.RateCode)
            s = s.Replace("{ExtraAdults}", c.ExtraAdults)
            s = s.Replace("{ExtraAdultCharge}", Format(c.ExtraAdultCharge, "currency"))
            s = s.Replace("{ExtraChildren}", c.ExtraChildren)
            s = s.Replace("{ExtraChildCharge}", Format(c.ExtraChildCharge, "currency"))
            s = s.Replace("{PetCharge}", c.Pets)
            s = s.Replace("{Subtotal}", Format(c.Subtotal, "currency"))
            s += vbCrLf
            SeasonRateString += s
        Next
        ' The marker is an HTML comment in the template. If the template lacks it, Replace finds
        ' nothing and the rows are dropped without error.
        checkInTemplate = checkInTemplate.Replace("<!-- Res-Charge-Detail-Rows -->", SeasonRateString)
        checkInTemplate = checkInTemplate.Replace("{Disclaimer}", ss.DisclaimerText)
        Return checkInTemplate

    End Function
    ''' <summary>
    ''' Builds the full-page check-in receipt for a reservation from ChkInFullPage.html and the
    ''' reservation's most recent check-in receipt. Header placeholders are filled first. Rental
    ''' charge rows, payment rows and miscellaneous charge or discount rows are then inserted at
    ''' their markers, while running Single totals feed the summary block. Any exception in the body
    ''' comes back as text starting with "ResRequest Line:" instead of propagating.
    ''' </summary>
    Private Function GetFullPageReceiptHTML(reservationNumber As Integer, ByRef ErrorMessage As String) As String
        Dim file As New FileInfo(Path.Combine(New FileInfo(reportFolder).DirectoryName, "ChkInFullPage.html"))
        If Not file.Exists Then
            ErrorMessage = "Unable to locate " & file.FullName
            Return ""

        End If


        Dim checkInTemplate As String

        Try
            ' This latest receipt supplies the receipt number shown and the utility charge and
            ' deposit amounts used in the totals.
            Dim receipt As CheckInReceipt = CheckInReceiptManager.GetLastReceipt(reservationNumber)
            checkInTemplate = ReadTextFile(file.FullName)

            If String.IsNullOrEmpty(checkInTemplate) Then
                ErrorMessage = "Unable to read Check In template"
                Return ""
            End If
            'Load Objects
            Dim sysSetup As SystemSetup = SystemSetupManager.GetSystemSetup
            Dim reservation As Reservation = ReservationManager.GetReservation(reservationNumber)
            Dim charges As CampChargeList = CampChargeManager.GetChargesByReservation(reservationNumber)
            ' Sorting in place by DisplayLineID makes the rows render in display order rather than
            ' load order.
            charges.Sort(Function(x, y) x.DisplayLineID.CompareTo(y.DisplayLineID))
            Dim debits As DebitList = DebitManager.GetDebitsByReservationNumber(reservationNumber)
            Dim payments As CreditList = PaymentManager.GetPayments(reservationNumber)
            Dim webResSetup As WebResSetup = WebResSetupManager.GetItem()

            Dim ss As SystemSetup = SystemSetupManager.GetSystemSetup()

            checkInTemplate = checkInTemplate.Replace("{ResNumber}", reservation.ReservationNumber)
            checkInTemplate = checkInTemplate.Replace("{CheckOutTime}", sysSetup.CheckOutTime)
            ' The receipt number comes from the latest receipt, so a reservation with several
            ' receipts shows only the newest one.
            checkInTemplate = checkInTemplate.Replace("{ReceiptNumber}", receipt.ReceiptNum)
            checkInTemplate = checkInTemplate.Replace("{GuestName}", HtmlText(reservation.Guest.FullName))
            checkInTemplate = checkInTemplate.Replace("{GuestAddress}", HtmlText(reservation.Guest.Address))
            checkInTemplate = checkInTemplate.Replace("{GuestCityStateZip}", HtmlText(reservation.Guest.City + ", " + reservation.Guest.State + " " + reservation.Guest.ZipCode))

            checkInTemplate = checkInTemplate.Replace("{SiteNumber}", reservation.RentalSpace.SiteNumber)
            checkInTemplate = checkInTemplate.Replace("{CheckInDate}", reservation.CheckInDate.ToShortDateString)
            checkInTemplate = checkInTemplate.Replace("{CheckOutDate}", reservation.CheckOutDate.ToShortDateString)
            checkInTemplate = checkInTemplate.Replace("{StayLength}", reservation.StayLength)
            checkInTemplate = checkInTemplate.Replace("{Employee}", reservation.EmployeeName)
            ' {CreatedDateTime} here is the reservation's DateMade, not the receipt's date.
            checkInTemplate = checkInTemplate.Replace("{CreatedDateTime}", reservation.DateMade.ToShortDateString)

            ' Amps and hookups are joined with no separator, e.g. "30" and "W/E" give "30W/E".
            checkInTemplate = checkInTemplate.Replace("{HookupTypes}", reservation.RentalSpace.Amps & reservation.RentalSpace.Hookups)
            checkInTemplate = checkInTemplate.Replace("{Adults}", CStr(reservation.Adults))
            checkInTemplate = checkInTemplate.Replace("{Children}", CStr(reservation.Children))
            checkInTemplate = checkInTemplate.Replace("{Pets}", CStr(reservation.Pets))
            checkInTemplate = checkInTemplate.Replace("{FreePeople}", CStr(reservation.FreeChildren))
            ' Both branches replace the rig placeholders, so no literal "{...}" text is left when
            ' there is no camping unit. The rig license fields are always blank in this receipt.
            If Not reservation.CampingUnit Is Nothing Then
                checkInTemplate = checkInTemplate.Replace("{RigType}", HtmlText(reservation.CampingUnit.UnitType))
                checkInTemplate = checkInTemplate.Replace("{RigLength}", CStr(reservation.CampingUnit.UnitLength))
                checkInTemplate = checkInTemplate.Replace("{RigLicensePlate}", "")
                checkInTemplate = checkInTemplate.Replace("{RigLicenseState}", "")
            Else
                checkInTemplate = checkInTemplate.Replace("{RigType}", "")
                checkInTemplate = checkInTemplate.Replace("{RigLength}", "")
                checkInTemplate = checkInTemplate.Replace("{RigLicensePlate}", "")
                checkInTemplate = checkInTemplate.Replace("{RigLicenseState}", "")
            End If

            If Not reservation.Vehicles Is Nothing Then
                ' Only the first vehicle is printed. Year and MakeModel are joined and trimmed, so
                ' Year 2019 with an empty MakeModel gives "2019".
                If Not reservation.Vehicles.FirstOrDefault Is Nothing Then
                    checkInTemplate = checkInTemplate.Replace("{VehMake}", HtmlText((CStr(reservation.Vehicles(0).Year) & " " & reservation.Vehicles(0).MakeModel).Trim))
                    checkInTemplate = checkInTemplate.Replace("{VehColor}", HtmlText(reservation.Vehicles(0).Color))
                    checkInTemplate = checkInTemplate.Replace("{VehLicense}", HtmlText(reservation.Vehicles(0).License))
                    checkInTemplate = checkInTemplate.Replace("{VehState}", HtmlText(reservation.Vehicles(0).State))
                Else
                    checkInTemplate = checkInTemplate.Replace("{VehMake}", "")
                    checkInTemplate = checkInTemplate.Replace("{VehColor}", "")
                    checkInTemplate = checkInTemplate.Replace("{VehLicense}", "")
                    checkInTemplate = checkInTemplate.Replace("{VehState}", "")
                End If
            Else
                checkInTemplate = checkInTemplate.Replace("{VehMake}", "")
                checkInTemplate = checkInTemplate.Replace("{VehColor}", "")
                checkInTemplate = checkInTemplate.Replace("{VehLicense}", "")
                checkInTemplate = checkInTemplate.Replace("{VehLicenseState}", "")
            End If


            'now the charges
            Dim ChargeSubHTML As String = "<tr>
                    <td>{SiteNumber}</td>
                    <td>{StayDates}</td>
                    <td>{StayLength}</td>
                    <td>{Rate}</td>
                    <td>{RateCode}</td>
                    <td>{ExtraAdults}</td>
                    <td>{ExtraAdultCharge}</td>
                    <td>{ExtraChildren}</td>
                    <td>{ExtraChildCharge}</td>
                    <td>{PetCharge}</td>
                    <td>{Subtotal}</td>
                </tr>"

            ' Row strings and totals are built in one pass. Tax-coded charges add to taxCharges
            ' and show only site, code and subtotal. All other charges add to subCharges and show
            ' full detail.
            Dim ChargeString As String = ""
            Dim TaxChargeString As String = ""
            Dim subCharges As Single = 0
            Dim taxCharges As Single = 0
            For Each c As CampCharge In charges
                ' StartsWith here is case-sensitive. A code such as "TaxState" counts as tax, but
                ' "tax" or "Sales Tax" is treated as a rental charge.
                If c.RateCode.StartsWith("Tax") Then
                    Dim s As String = ChargeSubHTML
                    ' Each row fills its own {SiteNumber}, because rows are inserted after the
                    ' template's {SiteNumber} was already replaced.
                    s = s.Replace("{SiteNumber}", reservation.RentalSpace.SiteNumber)
                    s = s.Replace("{StayDates}", "")
                    s = s.Replace("{StayLength}", "")
                    s = s.Replace("{Rate}", "")
                    s = s.Replace("{RateCode}", c.RateCode)
                    s = s.Replace("{ExtraAdults}", "")
                    s = s.Replace("{ExtraAdultCharge}", "")
                    s = s.Replace("{ExtraChildren}", "")
                    s = s.Replace("{ExtraChildCharge}", "")
                    s = s.Replace("{PetCharge}", "")
                    s = s.Replace("{Subtotal}", Format(c.Subtotal, "currency"))
                    s += vbCrLf
                    taxCharges += c.Subtotal
                    ChargeString += s
                Else
                    Dim s As String = ChargeSubHTML
                    s = s.Replace("{SiteNumber}", reservation.RentalSpace.SiteNumber)
                    ' Each row shows its own charge's DateRange, while StayLength is always the
                    ' whole reservation's length.
                    s = s.Replace("{StayDates}", c.DateRange)
                    s = s.Replace("{StayLength}", reservation.StayLength)
                    s = s.Replace("{Rate}", Format(c.Rate, "currency"))
                    s = s.Replace("{RateCode}", c.RateCode)
                    s = s.Replace("{ExtraAdults}", c.ExtraAdults)
                    s = s.Replace("{ExtraAdultCharge}", Format(c.ExtraAdultCharge, "currency"))
                    s = s.Replace("{ExtraChildren}", c.ExtraChildren)
                    s = s.Replace("{ExtraChildCharge}", Format(c.ExtraChildCharge, "currency"))
                    s = s.Replace("{PetCharge}", c.Pets)
                    s = s.Replace("{Subtotal}", Format(c.Subtotal, "currency"))
                    s += vbCrLf
                    subCharges += c.Subtotal
                    ChargeString += s
                End If
            Next
            ' Tax rows are already mixed into the detail rows, so the separate tax marker is
            ' cleared rather than filled.
            checkInTemplate = checkInTemplate.Replace("<!-- Res-Charge-Detail-Rows -->", ChargeString)
            checkInTemplate = checkInTemplate.Replace("<!-- Res-Charge-Tax-Rows -->", "")

            'ok the payments here now.

            Dim PayCredSubHTML As String =
                "<tr> 
                    <td>{PayDate}</td>
                    <td>{PayType}</td>
                    <td>{CurrencyType}</td>
                    <td>{PayNumber}</td>
                    <td>{PaySubtotal}</td>
                    </tr>"

            Dim PaymentsString As String = ""

            Dim paymentTotal As Single = 0

            ' If payments is Nothing, paymentTotal stays 0 and the Payments-Rows marker is
            ' replaced with an empty string.
            If payments IsNot Nothing Then
                For Each c As WebRes.BO.BusinessObjects.Credit In payments
                    Dim s As String = PayCredSubHTML
                    s = s.Replace("{PayDate}", c.PayDate.ToShortDateString)
                    s = s.Replace("{PayType}", c.PayCredType)
                    s = s.Replace("{CurrencyType}", c.CurrencyType)
                    s = s.Replace("{PayNumber}", c.PaymentNumber)
                    s = s.Replace("{PaySubtotal}", Format(c.AmountApplied, "currency"))
                    s += vbCrLf
                    ' AmountApplied is what each row shows and what the balance below subtracts.
                    paymentTotal += c.AmountApplied
                    PaymentsString += s
                Next
            End If
            ' The marker is always replaced, so no payment HTML comment is left even when there
            ' are no payments.
            checkInTemplate = checkInTemplate.Replace("<!-- Payments-Rows -->", PaymentsString)
            'last of all the charges rows
            Dim ChargesSubHTML As String =
                "<tr>
                    <td>{chargeDate}</td>
                    <td>{chargeDesc}</td>
                    <td>{chargePrice}</td>
                    <td>{chargeQty}</td>
                    <td>{ChargeTax}</td>
                    <td>{ChargeTotal}</td>
                    </tr>"

            Dim DebitRowString As String = ""
            Dim DiscRowString As String = ""
            Dim debitAmount As Single = 0.0
            Dim discAmount As Single = 0.0
            Dim debitCharge As Single = 0.0
            ' Debits are split by exact Category text. "Misc Additional Charges" rows feed
            ' debitCharge and "Misc Discount" rows feed discAmount. Every debit, whatever its
            ' category, adds its TotalItemTax to taxCharges after the If.
            If debits IsNot Nothing Then
                For Each c In debits
                    If c.Category = "Misc Additional Charges" Then
                        Dim s As String = ChargesSubHTML
                        s = s.Replace("{chargeDate}", c.ChargeDate.ToShortDateString)
                        s = s.Replace("{chargeDesc}", c.Description)
                        s = s.Replace("{chargePrice}", Format(c.ChargeAmount, "currency"))
                        s = s.Replace("{chargeQty}", CStr(c.Quantity))
                        s = s.Replace("{ChargeTax}", Format(c.TotalItemTax, "currency"))
                        s = s.Replace("{ChargeTotal}", Format(c.SubTotal, "currency"))
                        s += vbCrLf
                        debitCharge += c.SubTotal
                        DebitRowString += s
                    ElseIf c.Category = "Misc Discount" Then
                        Dim s As String = ChargesSubHTML
                        s = s.Replace("{chargeDate}", c.ChargeDate.ToShortDateString)
                        s = s.Replace("{chargeDesc}", c.Description)
                        s = s.Replace("{chargePrice}", Format(c.ChargeAmount, "currency"))
                        s = s.Replace("{chargeQty}", "")
                        s = s.Replace("{ChargeTax}", Format(c.TotalItemTax, "currency"))
                        ' A discount row's total shows subtotal plus item tax. Only SubTotal goes
                        ' into discAmount, because the tax part is added to taxCharges separately.
                        s = s.Replace("{ChargeTotal}", Format(c.SubTotal + c.TotalItemTax, "currency"))
                        s += vbCrLf
                        debitAmount = c.TotalItemTax
                        discAmount += c.SubTotal
                        DiscRowString += s
                    End If
                    taxCharges += c.TotalItemTax
                Next
            End If

            ' A six-column header row is added only when a section has rows. An empty section
            ' leaves its marker, an HTML comment, which the browser does not display.
            If Not String.IsNullOrEmpty(DebitRowString) Then
                DebitRowString = "<tr><th colspan=""6""><strong>Additional Charges</strong></th></tr>" & vbCrLf & DebitRowString
                checkInTemplate = checkInTemplate.Replace("<!-- Misc-Charges-Rows -->", DebitRowString)
            End If
            If Not String.IsNullOrEmpty(DiscRowString) Then
                DiscRowString = "<tr><th colspan=""6""><strong>Discounts</strong></th></tr>" & vbCrLf & DiscRowString
                checkInTemplate = checkInTemplate.Replace("<!-- Misc-Discount-Rows -->", DiscRowString)
            End If
            ' Worked example: rental 100, additional 20, discounts -10, tax 8, utility charges 5
            ' and deposit 25 give 148. With 50 paid the balance is 98. discAmount is added, so
            ' discounts lower the total only when their SubTotal values are negative.
            Dim ReservationTotal As Single = subCharges + debitCharge + discAmount + taxCharges + receipt.UtilityCharges + receipt.UtilityDeposit
            checkInTemplate = checkInTemplate.Replace("{RentalSpaceCharges}", Format(subCharges, "currency"))
            checkInTemplate = checkInTemplate.Replace("{AdditionalCharges}", Format(debitCharge, "currency"))
            checkInTemplate = checkInTemplate.Replace("{Discounts}", Format(discAmount, "currency"))
            ' Utility amounts come only from the latest receipt.
            checkInTemplate = checkInTemplate.Replace("{UtilityDeposit}", Format(receipt.UtilityDeposit, "currency"))
            checkInTemplate = checkInTemplate.Replace("{UtilityCharges}", Format(receipt.UtilityCharges, "currency"))
            checkInTemplate = checkInTemplate.Replace("{TotalTax}", Format(taxCharges, "currency"))
            checkInTemplate = checkInTemplate.Replace("{Payments}", Format(paymentTotal, "currency"))

            checkInTemplate = checkInTemplate.Replace("{TotalTax}", Format(taxCharges, "currency"))
            checkInTemplate = checkInTemplate.Replace("{Total}", Format(ReservationTotal, "currency"))
            ' Balance is the reservation total minus the applied payment total computed above.
            checkInTemplate = checkInTemplate.Replace("{Balance}", Format(ReservationTotal - paymentTotal, "currency"))

            ' Disclaimer and business fields are taken from system setup without encoding, so any
            ' markup stored there is rendered as HTML.
            checkInTemplate = checkInTemplate.Replace("{Disclaimer}", ss.DisclaimerText)
            checkInTemplate = checkInTemplate.Replace("{Business Name}", ss.CGName)
            ' GetCGAddress supplies the comma-joined address, followed by " - " and the setup
            ' phone number.
            checkInTemplate = checkInTemplate.Replace("{BusinessAddressWithPhone}", GetCGAddress(ss) + " - " + ss.Phone)
            checkInTemplate = checkInTemplate.Replace("{CGEmail}", ss.ContactEmail)
            ' Both email placeholders receive the same ContactEmail.
            checkInTemplate = checkInTemplate.Replace("{CGEmail2}", ss.ContactEmail)

            Return checkInTemplate

        Catch ex As Exception
            ' StackTrace with file info reports the failing frame's line when debugging symbols
            ' are available and 0 otherwise. The message becomes the returned document, so callers
            ' get text rather than an exception.
            Dim st As New StackTrace(ex, True)
            Dim sf As StackFrame = st.GetFrame(0)
            Return "ResRequest Line: " & st.GetFrame(0).GetFileLineNumber().ToString() & " - " & ex.Message

        End Try

    End Function
    ''' <summary>
    ''' Sorts the given list in place by DisplayLineID and returns the same instance, so a caller
    ''' holding the original list sees the new order too.
    ''' </summary>
    Private Function SortCampCharges(campCharges As WebRes.BO.BusinessObjects.CampChargeList) As WebRes.BO.BusinessObjects.CampChargeList
        campCharges.Sort(Function(x, y) x.DisplayLineID.CompareTo(y.DisplayLineID))
        Return campCharges
    End Function

    ''' <summary>
    ''' Joins the non-empty address parts of system setup, skipping a missing part together with its
    ''' separator. For Address "A", City "B", State "C" and Zip "D" the result is "A, B, C D".
    ''' </summary>
    Private Function GetCGAddress(ss As SystemSetup) As String
        Dim CustAddress As String = ""
        If Not String.IsNullOrEmpty(ss.Address) Then
            CustAddress = CustAddress & ss.Address & ", "
        End If
        If Not String.IsNullOrEmpty(ss.City) Then
            CustAddress = CustAddress & ss.City & ", "
        End If
        If Not String.IsNullOrEmpty(ss.State) Then
            CustAddress = CustAddress & ss.State & " "
        End If
        If Not String.IsNullOrEmpty(ss.Zip) Then
            CustAddress = CustAddress & ss.Zip
        End If

        ' TrimEnd removes comma characters only at the very end of the string.
        Return New String(CustAddress.TrimEnd(",").ToCharArray)
    End Function
    ''' <summary>
    ''' Builds the group confirmation letter from GroupConfirmLetter.html for the given reservation,
    ''' using every reservation that shares its group reservation number. It has no line-item rows.
    ''' The number of spaces is the count of group reservations, and the notes come from the group
    ''' member numbered 1.
    ''' </summary>
    Private Function GetGroupConfirmationHTML(ReservationNumber As Integer, ByRef ErrorMessage As String) As String
        Dim file As New FileInfo(Path.Combine(New FileInfo(reportFolder).DirectoryName, "GroupConfirmLetter.html"))
        If Not file.Exists Then
            ErrorMessage = "Unable to locate " & file.FullName
            Return ""
        End If

        Dim confirmLetterTemplate As String = ReadTextFile(file.FullName)

        If String.IsNullOrEmpty(confirmLetterTemplate) Then
            ErrorMessage = "Unable to read confirmation template"
            Return ""
        End If

        Dim sysSetup As SystemSetup = SystemSetupManager.GetSystemSetup
        Dim Reservation As Reservation = ReservationManager.GetReservation(ReservationNumber)
        Dim ResNotes As String
        'assume the first one is group Number 1, first res notes take precedence.
        Dim resList As ReservationList = ReservationManager.GetReservations("WHERE GroupResNum = " & Reservation.GroupReservationNumber)

        ResNotes = ""
        ' Notes are taken only from the member whose GroupNumber is 1, and Exit For stops at the
        ' first one found. If no member has that number, ResNotes stays empty and {Additional
        ' Notes} is blanked.
        For Each groupRes As Reservation In resList
            If groupRes.GroupNumber = 1 Then
                'assume it exists
                ResNotes = groupRes.ConfirmationLetterNotes
                If String.IsNullOrEmpty(ResNotes) Then
                    ResNotes = ""
                End If
                Exit For
            End If
        Next
        confirmLetterTemplate = confirmLetterTemplate.Replace("{Business Name}", sysSetup.CGName)
        ' Address parts are joined with Environment.NewLine, which HTML shows as ordinary
        ' whitespace unless the template preserves line breaks.
        confirmLetterTemplate = confirmLetterTemplate.Replace("{Business Address}", sysSetup.Address & Environment.NewLine & sysSetup.City & ", " & sysSetup.State & ", " & sysSetup.Zip)
        confirmLetterTemplate = confirmLetterTemplate.Replace("{Business Phone}", sysSetup.Phone)

        confirmLetterTemplate = confirmLetterTemplate.Replace("{Guest Name}", HtmlText(Reservation.Guest.FullName))
        confirmLetterTemplate = confirmLetterTemplate.Replace("{Guest Address}", HtmlText(Reservation.Guest.FullAddress))
        confirmLetterTemplate = confirmLetterTemplate.Replace("{Guest FirstName}", HtmlText(Reservation.Guest.FirstName))

        ' Setup texts such as WebGroupConfirmText go in without HtmlText and can carry markup.
        ' Guest and group names are encoded.
        confirmLetterTemplate = confirmLetterTemplate.Replace("{Note to Guest}", sysSetup.WebGroupConfirmText)
        confirmLetterTemplate = confirmLetterTemplate.Replace("{ResNumber}", Reservation.ReservationNumber)
        confirmLetterTemplate = confirmLetterTemplate.Replace("{Taken By}", Reservation.EmployeeName)
        confirmLetterTemplate = confirmLetterTemplate.Replace("{Taken Date}", Reservation.DateMade.ToShortDateString)
        confirmLetterTemplate = confirmLetterTemplate.Replace("{Check In Date}", Reservation.CheckInDate.ToShortDateString)
        confirmLetterTemplate = confirmLetterTemplate.Replace("{Check Out Date}", Reservation.CheckOutDate.ToShortDateString)
        confirmLetterTemplate = confirmLetterTemplate.Replace("{Length of Stay}", CStr(Reservation.StayLength))
        confirmLetterTemplate = confirmLetterTemplate.Replace("{Number of Spaces}", CStr(resList.Count))
        confirmLetterTemplate = confirmLetterTemplate.Replace("{Space Type}", Reservation.RentalSpace.SiteType)
        ' BookingURL is inserted exactly as stored in system setup.
        confirmLetterTemplate = confirmLetterTemplate.Replace("{Reservation URL}", sysSetup.BookingURL)
        confirmLetterTemplate = confirmLetterTemplate.Replace("{Group Name}", HtmlText(Reservation.GroupName))
        confirmLetterTemplate = confirmLetterTemplate.Replace("{Group ResNum}", Reservation.GroupReservationNumber)
        confirmLetterTemplate = confirmLetterTemplate.Replace("{Additional Notes}", HtmlText(ResNotes))
        Return confirmLetterTemplate

    End Function

    ''' <summary>
    ''' Builds the thank-you letter from ThankYouLetter.html. If the template cannot be found or
    ''' read, the error is returned as the document text as well as through errorMessage. A failed
    ''' system setup load returns the exception text. Nothing after that is caught.
    ''' </summary>
    Private Function GetThankYouLetterHTML(reservationNumber As Integer, ByRef errorMessage As String) As String
        Dim file As New FileInfo(Path.Combine(New FileInfo(reportFolder).DirectoryName, "ThankYouLetter.html"))

        If Not file.Exists Then
            errorMessage = "Unable to locate " & file.FullName
            Return reportFolder & " - Unable to locate " & file.FullName
        End If

        Dim thankYouTemplate As String = ReadTextFile(file.FullName)

        If String.IsNullOrEmpty(thankYouTemplate) Then
            errorMessage = "Unable to read thank you letter template"
            Return "Unable to read thank you letter template"
        End If

        Dim sysSetup As SystemSetup = Nothing
        Dim Reservation As Reservation = Nothing

        Try
            sysSetup = SystemSetupManager.GetSystemSetup
        Catch ex As Exception
            Return "Failed to load sysSetup: " & ex.ToString
        End Try


        Reservation = ReservationManager.GetReservation(reservationNumber)

        ' {Date} is today's date in the current culture's short format, not a reservation date.
        thankYouTemplate = thankYouTemplate.Replace("{Date}", DateAndTime.Now.ToShortDateString)
        thankYouTemplate = thankYouTemplate.Replace("{Business Name}", sysSetup.CGName)
        ' The business-name placeholder and both campground placeholders draw on the same setup
        ' values, so a template may use either spelling.
        thankYouTemplate = thankYouTemplate.Replace("{Campgroud Name}", sysSetup.CGName)
        thankYouTemplate = thankYouTemplate.Replace("{Campgroud Address}", sysSetup.Address & Environment.NewLine & sysSetup.City & ", " & sysSetup.State & ", " & sysSetup.Zip)

        thankYouTemplate = thankYouTemplate.Replace("{Guest Name}", HtmlText(Reservation.Guest.FullName))
        thankYouTemplate = thankYouTemplate.Replace("{Guest Address}", HtmlText(Reservation.Guest.Address))
        thankYouTemplate = thankYouTemplate.Replace("{Guest CityStateZip}", HtmlText(Reservation.Guest.City & ", " & Reservation.Guest.State & ", " & Reservation.Guest.ZipCode))
        thankYouTemplate = thankYouTemplate.Replace("{GuestFirstName}", HtmlText(Reservation.Guest.FirstName))


        thankYouTemplate = thankYouTemplate.Replace("{Note to Guest}", sysSetup.ThankYouText)
        ' Empty or Nothing notes blank the placeholder, so "{Special Notes}" never appears
        ' literally.
        If Not String.IsNullOrEmpty(Reservation.ThankYouLetterNotes) Then
            thankYouTemplate = thankYouTemplate.Replace("{Special Notes}", HtmlText(Reservation.ThankYouLetterNotes))
        Else
            thankYouTemplate = thankYouTemplate.Replace("{Special Notes}", "")
        End If

        Return thankYouTemplate
    End Function

    ''' <summary>
    ''' Builds the confirmation letter from Confirm.html, or the cancellation letter from
    ''' CancelLetter.html when cancelLetter is True. Single-value placeholders are filled first.
    ''' Rental charges, additional charges, discounts and payments then each fill the template's
    ''' first row directly and add further rows at their HTML-comment markers. Every error inside
    ''' the body comes back as "ResRequest Line:" text rather than an exception.
    ''' </summary>
    Private Function GetCancelConfirmLetterHTML(reservationNumber As Integer, showSiteNumber As Boolean, ByRef errorMessage As String, cancelLetter As Boolean, Optional confirmationLink As String = "") As String
        Try
            Dim templateName As String = "Confirm.html"
            If cancelLetter Then
                templateName = "CancelLetter.html"
            End If

            Dim file As New FileInfo(Path.Combine(New FileInfo(reportFolder).DirectoryName, templateName))

            If Not file.Exists Then
                errorMessage = "Unable to locate " & file.FullName
                ' When the template is missing, errorMessage is set and the returned text names
                ' the path as well, so the message appears in the output.
                Return reportFolder & " - Unable to locate " & file.FullName
            End If

            Dim confirmLetterTemplate As String = ReadTextFile(file.FullName)

            If String.IsNullOrEmpty(confirmLetterTemplate) Then
                errorMessage = "Unable to read confirmation template"
                Return "Unable to read confirmation template"
            End If

            Dim sysSetup As SystemSetup = Nothing
            Dim Reservation As Reservation = Nothing
            Dim Charges As CampChargeList = Nothing
            Dim Debits As DebitList = Nothing
            Dim Payments As CreditList = Nothing
            Dim webResSetup As WebResSetup = Nothing
            Dim confirmDataItem As SystemData = Nothing
            ' Optional overrides for the confirmation note, read from system data by key. An empty
            ' value falls back to ConfirmText below. These reads sit inside the outer Try, so a
            ' failure ends up in the returned error text.
            Dim siteText As String = SystemDataManager.GetItem("ConfirmLetterSiteText").BigData
            Dim cabinText As String = SystemDataManager.GetItem("ConfirmLetterCabinText").BigData


            Try
                sysSetup = SystemSetupManager.GetSystemSetup
            Catch ex As Exception
                Return "Failed to load sysSetup: " & ex.ToString
            End Try

            ' Reservation, charges, debits, payments and web setup are loaded once here and read
            ' by every section below. Debits and Payments are checked for Nothing where they are
            ' used.
            Reservation = ReservationManager.GetReservation(reservationNumber)
            Charges = CampChargeManager.GetChargesByReservation(reservationNumber)
            Debits = DebitManager.GetDebitsByReservationNumber(reservationNumber)
            Payments = PaymentManager.GetPayments(reservationNumber)
            webResSetup = WebResSetupManager.GetItem()


            ' Cancellations always use CancelText. Confirmations choose cabin or campsite text by
            ' site type, and any other type or an empty override uses ConfirmText. For example, a
            ' cabin with an empty ConfirmLetterCabinText gets ConfirmText.
            If cancelLetter Then
                confirmLetterTemplate = confirmLetterTemplate.Replace("{Note to Guest}", sysSetup.CancelText)
            Else
                Select Case SiteNameToSiteType(Reservation.RentalSpace.SiteType)
                    Case WebRes.Util.Globals.ENUMS.SiteType.Cabin
                        If Not String.IsNullOrEmpty(cabinText) Then
                            confirmLetterTemplate = confirmLetterTemplate.Replace("{Note to Guest}", cabinText)
                        Else
                            confirmLetterTemplate = confirmLetterTemplate.Replace("{Note to Guest}", sysSetup.ConfirmText)
                        End If

                    Case WebRes.Util.Globals.ENUMS.SiteType.Campsite
                        If Not String.IsNullOrEmpty(siteText) Then
                            confirmLetterTemplate = confirmLetterTemplate.Replace("{Note to Guest}", siteText)
                        Else
                            confirmLetterTemplate = confirmLetterTemplate.Replace("{Note to Guest}", sysSetup.ConfirmText)
                        End If
                    Case Else
                        confirmLetterTemplate = confirmLetterTemplate.Replace("{Note to Guest}", sysSetup.ConfirmText)
                End Select
            End If
            ' The link is inserted as given and defaults to an empty string.
            confirmLetterTemplate = confirmLetterTemplate.Replace("{Confirmation Link}", confirmationLink)
            confirmLetterTemplate = confirmLetterTemplate.Replace("{Business Name}", sysSetup.CGName)
            confirmLetterTemplate = confirmLetterTemplate.Replace("{Business Address}", sysSetup.Address & Environment.NewLine & sysSetup.City & ", " & sysSetup.State & ", " & sysSetup.Zip)
            confirmLetterTemplate = confirmLetterTemplate.Replace("{Business Phone}", sysSetup.Phone)

            ' Dates in this letter use a fixed month/day/year pattern. The "/" is still replaced
            ' by the current culture's date separator.
            confirmLetterTemplate = confirmLetterTemplate.Replace("{Date}", DateTime.Now.ToString("MM/dd/yyyy"))
            ' {Guest ID} is blanked because the ID is appended to the name instead: GuestID 42
            ' gives the full name followed by " - #42".
            confirmLetterTemplate = confirmLetterTemplate.Replace("{Guest ID}", "")
            confirmLetterTemplate = confirmLetterTemplate.Replace("{Guest Name}", HtmlText(Reservation.Guest.FullName & " - #" & Reservation.Guest.GuestID))
            confirmLetterTemplate = confirmLetterTemplate.Replace("{Guest Address}", HtmlText(Reservation.Guest.Address))
            confirmLetterTemplate = confirmLetterTemplate.Replace("{Guest CityStateZip}", HtmlText(Reservation.Guest.City & ", " & Reservation.Guest.State & ", " & Reservation.Guest.ZipCode))

            confirmLetterTemplate = confirmLetterTemplate.Replace("{Reservation Number}", Reservation.ReservationNumber)
            confirmLetterTemplate = confirmLetterTemplate.Replace("{Taken by}", Reservation.EmployeeName)
            confirmLetterTemplate = confirmLetterTemplate.Replace("{Date Taken}", Reservation.DateMade.ToString("MM/dd/yyyy"))
            confirmLetterTemplate = confirmLetterTemplate.Replace("{Check In Date}", Reservation.CheckInDate.ToString("MM/dd/yyyy"))
            confirmLetterTemplate = confirmLetterTemplate.Replace("{Check Out Date}", Reservation.CheckOutDate.ToString("MM/dd/yyyy"))
            confirmLetterTemplate = confirmLetterTemplate.Replace("{Length of Stay}", CStr(Reservation.StayLength))
            confirmLetterTemplate = confirmLetterTemplate.Replace("{Adults}", CStr(Reservation.Adults))
            confirmLetterTemplate = confirmLetterTemplate.Replace("{Children}", CStr(Reservation.Children))
            confirmLetterTemplate = confirmLetterTemplate.Replace("{Free Children}", CStr(Reservation.FreeChildren))
            ' Converts the stored name to the enum and back to the configured label. With an empty
            ' CampsiteLabel and no other matching label, "Camp/RV Site" maps to Campsite and
            ' prints as "Campsite".
            confirmLetterTemplate = confirmLetterTemplate.Replace("{Rental Space Type}", SiteTypeToSiteName(SiteNameToSiteType(Reservation.RentalSpace.SiteType)))
            confirmLetterTemplate = confirmLetterTemplate.Replace("{Hookups}", Reservation.RentalSpace.Hookups)
            If Not Reservation.CampingUnit Is Nothing Then
                confirmLetterTemplate = confirmLetterTemplate.Replace("{Rig Type}", HtmlText(Reservation.CampingUnit.UnitType))
                confirmLetterTemplate = confirmLetterTemplate.Replace("{Rig Length}", CStr(Reservation.CampingUnit.UnitLength))
            Else
                confirmLetterTemplate = confirmLetterTemplate.Replace("{Rig Type}", "")
                confirmLetterTemplate = confirmLetterTemplate.Replace("{Rig Length}", "")
            End If

            ' Rental fees exclude tax. A Total of 120 with TotalTaxes of 10 shows $110.00, and the
            ' tax appears under {Tax}.
            confirmLetterTemplate = confirmLetterTemplate.Replace("{Rental Space Fees Billed}", Format(Charges.Total - Charges.TotalTaxes, "currency"))
            ' "$#0.00" always prints a literal dollar sign, e.g. 12.5 gives "$12.50". The
            ' "currency" format used elsewhere follows the current culture.
            confirmLetterTemplate = confirmLetterTemplate.Replace("{Additional Person Charge}", Charges.TotalPeopleCharges.ToString("$#0.00"))
            '{Pet Charges}		
            If Debits IsNot Nothing Then
                confirmLetterTemplate = confirmLetterTemplate.Replace("{Discounts}", Format(Debits.TotalDiscounts, "currency"))
            Else
                confirmLetterTemplate = confirmLetterTemplate.Replace("{Discounts}", Format(0, "currency"))
            End If
            confirmLetterTemplate = confirmLetterTemplate.Replace("{Pet Charges}", Format(Charges.TotalPetCharges, "currency"))

            Dim totalItemTax As Single = 0

            If Debits IsNot Nothing Then
                totalItemTax = Debits.TotalChargeTax
            End If
            ' {Tax} combines debit item tax with camp charge tax, e.g. 1.50 plus 10 gives
            ' "$11.50".
            confirmLetterTemplate = confirmLetterTemplate.Replace("{Tax}", (totalItemTax + Charges.TotalTaxes).ToString("$#0.00"))

            If Payments Is Nothing Then
                confirmLetterTemplate = confirmLetterTemplate.Replace("{Payments Received}", Format(0, "currency"))
            Else
                confirmLetterTemplate = confirmLetterTemplate.Replace("{Payments Received}", Format(Payments.Total, "currency"))
            End If

            Dim ReservationFeeDescription As String


            ' Web reservations (WebReservationNumber above 0) look up the fee item through the web
            ' booking fee setting and the reservation-fee category. Other reservations use the
            ' item applied to "ResFee". If no item is found, the description stays empty.
            If Reservation.WebReservationNumber > 0 Then
                Dim cdi As ChargeDiscountItem = ChargeDiscountItemManager.GetItem(webResSetup.BookingFeeCharge, Globals.ENUMS.CWCategory.ReservationFee)
                If cdi IsNot Nothing Then
                    ReservationFeeDescription = cdi.Description
                Else
                    ReservationFeeDescription = ""
                End If
            Else
                Dim cdi As ChargeDiscountItem = ChargeDiscountItemManager.GetItemByApplyTo("ResFee")
                If cdi IsNot Nothing Then
                    ReservationFeeDescription = cdi.Description
                Else
                    ReservationFeeDescription = ""
                End If
            End If

            Dim ReservationFeeValue As Single = 0
            ' The fee amount is the ChargeAmount of the first debit whose Description matches
            ' exactly. With no description or no match it stays 0.
            If Not String.IsNullOrEmpty(ReservationFeeDescription) Then
                If Debits IsNot Nothing Then
                    For Each c In Debits
                        If c.Description = ReservationFeeDescription Then
                            ReservationFeeValue = c.ChargeAmount
                            Exit For
                        End If
                    Next
                End If
            End If
            confirmLetterTemplate = confirmLetterTemplate.Replace("{Reservation Fee Description}", ReservationFeeDescription)
            confirmLetterTemplate = confirmLetterTemplate.Replace("{Reservation Fee}", Format(ReservationFeeValue, "currency"))
            ' {Balance} comes from the reservation's own Balance property, not from the amounts
            ' shown above.
            confirmLetterTemplate = confirmLetterTemplate.Replace("{Balance}", Format(Reservation.Balance, "currency"))

            ' Additional Charges subtract the reservation fee so it is not shown twice.
            ' TotalCharges of 45 with a 5 fee show $40.00 beside a $5.00 {Reservation Fee}.
            If Debits Is Nothing Then
                '{Additional Charges}
                confirmLetterTemplate = confirmLetterTemplate.Replace("{Additional Charges}", Format(0, "currency"))
                '{Discounts}
                confirmLetterTemplate = confirmLetterTemplate.Replace("{Discounts}", Format(0, "currency"))
            Else
                '{Additional Charges}
                confirmLetterTemplate = confirmLetterTemplate.Replace("{Additional Charges}", Format(Debits.TotalCharges - ReservationFeeValue, "currency"))
                '{Discounts}
                confirmLetterTemplate = confirmLetterTemplate.Replace("{Discounts}", Format(Debits.TotalDiscounts, "currency"))
            End If

            ' Cancellation letters use the cancellation notes and confirmations use
            ' ConfirmationLetterNotes. Either one is HTML-encoded, and a blank value clears the
            ' placeholder.
            If cancelLetter Then
                If Not String.IsNullOrEmpty(Reservation.CancelationNotes) Then
                    confirmLetterTemplate = confirmLetterTemplate.Replace("{Addl Notes}", HtmlText(Reservation.CancelationNotes))
                Else
                    confirmLetterTemplate = confirmLetterTemplate.Replace("{Addl Notes}", "")
                End If
            Else
                If Not String.IsNullOrEmpty(Reservation.ConfirmationLetterNotes) Then
                    confirmLetterTemplate = confirmLetterTemplate.Replace("{Addl Notes}", HtmlText(Reservation.ConfirmationLetterNotes))
                Else
                    confirmLetterTemplate = confirmLetterTemplate.Replace("{Addl Notes}", "")
                End If
            End If

            'so do the charges now
            Dim tempCharges As String = ""
            ' Non-tax charges fill the template's single row placeholders, and once the first
            ' replacement uses them up, later template Replace calls find nothing. Extra rows are
            ' built only when numChargeRows is above 0. That counter includes tax charges, which
            ' are not displayed. Extra rows are joined with CRLF at the Addl-RS-Detail-Rows
            ' marker.
            Dim numChargeRows As Integer = 0
            Dim chargeTotalValue As Single = 0
            For Each c In Charges
                If Not c.RateCode.StartsWith("Tax") Then
                    chargeTotalValue += c.Subtotal
                    ' When showSiteNumber is False, "TBD" is printed instead of the site number,
                    ' in the template row and in added rows alike.
                    If showSiteNumber Then
                        confirmLetterTemplate = confirmLetterTemplate.Replace("{Rental Space}", c.SiteNum)
                    Else
                        confirmLetterTemplate = confirmLetterTemplate.Replace("{Rental Space}", "TBD")
                    End If

                    confirmLetterTemplate = confirmLetterTemplate.Replace("{Stay Dates}", c.DateRange)
                    confirmLetterTemplate = confirmLetterTemplate.Replace("{Stay Length}", c.StayLength)

                    confirmLetterTemplate = confirmLetterTemplate.Replace("{Rate}", Format(c.Rate, "currency"))


                    confirmLetterTemplate = confirmLetterTemplate.Replace("{Rate Code}", c.RateCode)
                    confirmLetterTemplate = confirmLetterTemplate.Replace("{Extra Adults}", c.ExtraAdults)
                    confirmLetterTemplate = confirmLetterTemplate.Replace("{Adult Fee}", Format(c.ExtraAdultCharge, "currency"))
                    confirmLetterTemplate = confirmLetterTemplate.Replace("{Extra Children}", c.ExtraChildren)
                    confirmLetterTemplate = confirmLetterTemplate.Replace("{Child Fee}", Format(c.ExtraChildCharge, "currency"))
                    confirmLetterTemplate = confirmLetterTemplate.Replace("{Pet Fee}", Format(c.Pets, "currency"))
                    confirmLetterTemplate = confirmLetterTemplate.Replace("{SubTotal}", Format(c.Subtotal, "currency"))

                    If numChargeRows > 0 Then

                        Dim tChargeRows As String = "<tr>
                        <td>{Rental Space}</td>
        				<td>{Stay Dates}</td>
        				<td>{Stay Length}</td>
        				<td>{Rate}</td>
        				<td>{Rate Code}</td>
        				<td class='hide-on-small-screen'>{Extra Adults}</td>
        				<td>{Adult Fee}</td>
        				<td class='hide-on-small-screen'>{Extra Children}</td>
        				<td>{Child Fee}</td>
        				<td>{Pet Fee}</td>
        				<td>{SubTotal}</td>
        			</tr>"

                        If showSiteNumber Then
                            tChargeRows = tChargeRows.Replace("{Rental Space}", c.SiteNum)
                        Else
                            tChargeRows = tChargeRows.Replace("{Rental Space}", "TBD")
                        End If
                        tChargeRows = tChargeRows.Replace("{Stay Dates}", c.DateRange)
                        tChargeRows = tChargeRows.Replace("{Stay Length}", c.StayLength)
                        tChargeRows = tChargeRows.Replace("{Rate}", Format(c.Rate, "currency"))
                        tChargeRows = tChargeRows.Replace("{Rate Code}", c.RateCode)
                        tChargeRows = tChargeRows.Replace("{Extra Adults}", c.ExtraAdults)
                        tChargeRows = tChargeRows.Replace("{Adult Fee}", Format(c.ExtraAdultCharge, "currency"))
                        tChargeRows = tChargeRows.Replace("{Extra Children}", c.ExtraChildren)
                        tChargeRows = tChargeRows.Replace("{Child Fee}", Format(c.ExtraChildCharge, "currency"))
                        tChargeRows = tChargeRows.Replace("{Pet Fee}", Format(c.Pets, "currency"))
                        tChargeRows = tChargeRows.Replace("{SubTotal}", Format(c.Subtotal, "currency"))

                        If String.IsNullOrEmpty(tempCharges) Then
                            tempCharges &= tChargeRows
                        Else
                            tempCharges &= vbCrLf & tChargeRows
                        End If
                    End If
                Else
                End If

                numChargeRows += 1
            Next
            ' The marker is always replaced, so no row-marker comment is left in the output.
            If Not String.IsNullOrEmpty(tempCharges) Then
                confirmLetterTemplate = confirmLetterTemplate.Replace("<!-- Addl-RS-Detail-Rows -->", tempCharges)
            Else
                confirmLetterTemplate = confirmLetterTemplate.Replace("<!-- Addl-RS-Detail-Rows -->", "")
            End If
            '<!-- AddlChrg--Rows -->
            Dim strAddlChargeRows As String = "" 'this sub string contains additional charges rows (everything between first and last row)
            Dim strAddlDiscRows As String = "" 'this sub string contains addl discount rows
            Dim numChargeDebit As Integer = 0
            Dim numDiscRows As Integer = 0
            ' Debits are split on ChargeType "Charge" or "Disc", and other types are skipped. The
            ' first of each kind fills the template's own row. Later ones become extra rows
            ' collected in strAddlChargeRows or strAddlDiscRows.
            If Not Debits Is Nothing Then
                For Each c As Debit In Debits
                    If c.ChargeType = "Charge" Then
                        'additional charges
                        If numChargeDebit = 0 Then
                            'use first row of template, so we know we have at least ONE row
                            confirmLetterTemplate = confirmLetterTemplate.Replace("{Chrg Date}", c.ChargeDate.ToShortDateString)
                            confirmLetterTemplate = confirmLetterTemplate.Replace("{Chrg Description}", c.Description)
                            confirmLetterTemplate = confirmLetterTemplate.Replace("{Chrg Price Each}", Format(c.ChargeAmount, "currency"))
                            confirmLetterTemplate = confirmLetterTemplate.Replace("{Chrg Qty}", CStr(c.Quantity))
                            confirmLetterTemplate = confirmLetterTemplate.Replace("{Chrg total}", Format(c.SubTotal, "currency"))

                        Else
                            ' Added charge rows have five cells: date, description, price,
                            ' quantity and total.
                            Dim tAddlChargeRow As String = "
<tr>
        				<td>{Chrg Date}</td>
        				<td>{Chrg Description}</td>
        				<td>{Chrg Price Each}</td>
        				<td>{Chrg Qty}</td>
        				<td>{Chrg total}</td>
        			</tr>"
                            tAddlChargeRow = tAddlChargeRow.Replace("{Chrg Date}", c.ChargeDate.ToShortDateString)
                            tAddlChargeRow = tAddlChargeRow.Replace("{Chrg Description}", c.Description)
                            tAddlChargeRow = tAddlChargeRow.Replace("{Chrg Price Each}", Format(c.ChargeAmount, "currency"))
                            tAddlChargeRow = tAddlChargeRow.Replace("{Chrg Qty}", CStr(c.Quantity))
                            tAddlChargeRow = tAddlChargeRow.Replace("{Chrg total}", Format(c.SubTotal, "currency"))
                            strAddlChargeRows &= tAddlChargeRow
                        End If
                        numChargeDebit += 1

                    ElseIf c.ChargeType = "Disc" Then
                        'additional discounts
                        If numDiscRows = 0 Then
                            'use first row of template, so we know we have at least ONE row
                            confirmLetterTemplate = confirmLetterTemplate.Replace("{Disc Date}", c.ChargeDate.ToShortDateString)
                            confirmLetterTemplate = confirmLetterTemplate.Replace("{Disc Description}", c.Description)
                            confirmLetterTemplate = confirmLetterTemplate.Replace("{Disc Price Each}", Format(c.ChargeAmount, "currency"))
                            confirmLetterTemplate = confirmLetterTemplate.Replace("{Disc Qty}", CStr(c.Quantity))
                            confirmLetterTemplate = confirmLetterTemplate.Replace("{Disc total}", Format(c.Total, "currency"))
                            ' {Disc tax} is the sum of Tax1, Tax2 and Tax3, e.g. 0.50 + 0.25 + 0
                            ' gives $0.75.
                            confirmLetterTemplate = confirmLetterTemplate.Replace("{Disc tax}", Format(c.Tax1 + c.Tax2 + c.Tax3, "currency"))

                        Else
                            Dim tAddlDiscRow As String = "
<tr>
        				<td>{Disc Date}</td>
        				<td>{Disc Description}</td>
        				<td>{Disc Price Each}</td>
        				<td>{Disc Qty}</td>
        				<td>{Disc total}</td>
        			</tr>"
                            tAddlDiscRow = tAddlDiscRow.Replace("{Disc Date}", c.ChargeDate.ToShortDateString)
                            tAddlDiscRow = tAddlDiscRow.Replace("{Disc Description}", c.Description)
                            tAddlDiscRow = tAddlDiscRow.Replace("{Disc Price Each}", Format(c.ChargeAmount, "currency"))
                            tAddlDiscRow = tAddlDiscRow.Replace("{Disc Qty}", CStr(c.Quantity))
                            tAddlDiscRow = tAddlDiscRow.Replace("{Disc total}", Format(c.Total, "currency"))
                            tAddlDiscRow = tAddlDiscRow.Replace("{Disc tax}", Format(c.Tax1 + c.Tax2 + c.Tax3, "currency"))
                            strAddlDiscRows &= tAddlDiscRow
                        End If
                        numDiscRows += 1

                    End If
                Next
            End If

            ' When a kind has no rows, the template row shows "N/A" with zero amounts instead of
            ' raw placeholders.
            If numChargeDebit = 0 Then
                confirmLetterTemplate = confirmLetterTemplate.Replace("{Chrg Date}", "")
                confirmLetterTemplate = confirmLetterTemplate.Replace("{Chrg Description}", "N/A")
                confirmLetterTemplate = confirmLetterTemplate.Replace("{Chrg Price Each}", "0")
                confirmLetterTemplate = confirmLetterTemplate.Replace("{Chrg Qty}", "0")
                confirmLetterTemplate = confirmLetterTemplate.Replace("{Chrg total}", "$0.00")
                confirmLetterTemplate = confirmLetterTemplate.Replace("{Chrg tax}", "$0.00")
            End If
            If numDiscRows = 0 Then
                confirmLetterTemplate = confirmLetterTemplate.Replace("{Disc Date}", "")
                confirmLetterTemplate = confirmLetterTemplate.Replace("{Disc Description}", "N/A")
                confirmLetterTemplate = confirmLetterTemplate.Replace("{Disc Price Each}", "")
                confirmLetterTemplate = confirmLetterTemplate.Replace("{Disc Qty}", "")
                confirmLetterTemplate = confirmLetterTemplate.Replace("{Disc total}", "$0.00")
            End If

            If Not String.IsNullOrEmpty(strAddlChargeRows) Then
                confirmLetterTemplate = confirmLetterTemplate.Replace("<!-- AddlChrg--Rows -->", strAddlChargeRows)
            Else
                confirmLetterTemplate = confirmLetterTemplate.Replace("<!-- AddlChrg--Rows -->", "")
            End If

            ' The discount section, with its own header and first row, is inserted only when there
            ' are at least two Disc debits. The extra rows follow that first row inside the same
            ' table.
            If Not String.IsNullOrEmpty(strAddlDiscRows) Then
                Dim strAddlDiscSection As String = "<tr></tr>
            <tr>
                <td><strong>Discounts</strong></td>
            </tr>
            <tr>
                <td>
                    <table class='ResData'>
                        <tr>
                            <th style='width: 30%'>Date</th>
                            <th style='width: 40%'>Description</th>
                            <th style='width: 10%'>Amount</th>
                            <th style='width: 10%'>Qty</th>
                            <th style='width: 10%'>Total</th>
                        </tr>
                        <tr>
                            <td>{Disc Date}</td>
                            <td>{Disc Description}</td>
                            <td>{Disc Price Each}</td>
                            <td>{Disc Qty}</td>
                            <td>{Disc total}</td>
                        </tr>
                " & strAddlDiscRows & "</table>
                </td>
            </tr>"
                confirmLetterTemplate = confirmLetterTemplate.Replace("<!-- AddlDisc-Section -->", strAddlDiscSection)
            Else
                confirmLetterTemplate = confirmLetterTemplate.Replace("<!-- AddlDisc-Section -->", "")
            End If
            '<!-- AddlPmt-Rows -->
            Dim strAddlPmtRows As String

            strAddlPmtRows = ""
            Dim numPayments As Integer = 0
            ' If Payments is Nothing, the first payment row is blanked and shows a zero amount.
            If Payments Is Nothing Then
                confirmLetterTemplate = confirmLetterTemplate.Replace("{Pmt PaymentDate}", "")
                confirmLetterTemplate = confirmLetterTemplate.Replace("{Pmt Payment Type}", "")
                confirmLetterTemplate = confirmLetterTemplate.Replace("{Pmt Currency Type}", "")
                confirmLetterTemplate = confirmLetterTemplate.Replace("{Pmt Number}", "")
                confirmLetterTemplate = confirmLetterTemplate.Replace("{Pmt Amount}", Format(0, "currency"))
            Else
                For Each c As Credit In Payments
                    If numPayments = 0 Then
                        confirmLetterTemplate = confirmLetterTemplate.Replace("{Pmt PaymentDate}", c.PayDate.ToShortDateString)
                        confirmLetterTemplate = confirmLetterTemplate.Replace("{Pmt Payment Type}", c.PayCredType)
                        confirmLetterTemplate = confirmLetterTemplate.Replace("{Pmt Currency Type}", c.CurrencyType)
                        confirmLetterTemplate = confirmLetterTemplate.Replace("{Pmt Number}", CStr(c.PaymentNumber))
                        ' Payment rows show AmountTendered, while {Payments Received} above uses
                        ' Payments.Total.
                        confirmLetterTemplate = confirmLetterTemplate.Replace("{Pmt Amount}", Format(c.AmountTendered, "currency"))
                    Else
                        ' Each later payment appends a fresh row template and then runs Replace
                        ' over the whole accumulated string. Earlier rows are already filled, so
                        ' only the new row's placeholders match.
                        strAddlPmtRows = strAddlPmtRows & "
<tr>
        				<td>{Pmt PaymentDate}</td>
        				<td>{Pmt Payment Type}</td>
        				<td>{Pmt Currency Type}</td>
        				<td>{Pmt Number}</td>
        				<td>{Pmt Amount}</td>
        			</tr>"
                        strAddlPmtRows = strAddlPmtRows.Replace("{Pmt PaymentDate}", c.PayDate.ToShortDateString)
                        strAddlPmtRows = strAddlPmtRows.Replace("{Pmt Payment Type}", c.PayCredType)
                        strAddlPmtRows = strAddlPmtRows.Replace("{Pmt Currency Type}", c.CurrencyType)
                        strAddlPmtRows = strAddlPmtRows.Replace("{Pmt Number}", CStr(c.PaymentNumber))
                        strAddlPmtRows = strAddlPmtRows.Replace("{Pmt Amount}", Format(c.AmountTendered, "currency"))

                    End If

                    numPayments += 1
                Next
            End If

            ' The marker is replaced in both branches, so no payment-marker comment is left
            ' behind.
            If Not String.IsNullOrEmpty(strAddlPmtRows) Then
                confirmLetterTemplate = confirmLetterTemplate.Replace("<!-- AddlPmt-Rows -->", strAddlPmtRows)
            Else
                confirmLetterTemplate = confirmLetterTemplate.Replace("<!-- AddlPmt-Rows -->", "")
            End If
            Return confirmLetterTemplate
        Catch ex As Exception
            Dim st As New StackTrace(ex, True)
            Dim sf As StackFrame = st.GetFrame(0)
            Return "ResRequest Line: " & st.GetFrame(0).GetFileLineNumber().ToString() & " - " & ex.Message

        End Try

    End Function
    ''' <summary>
    ''' Reads the whole file with StreamReader's default UTF-8 decoding, which also honours a
    ''' byte-order mark. A missing file throws, so every caller checks existence first.
    ''' </summary>
    Private Function ReadTextFile(strFileName As String) As String
        Dim oStreamReader As StreamReader
        oStreamReader = New StreamReader(strFileName)
        ReadTextFile = oStreamReader.ReadToEnd()
        oStreamReader.Close()
    End Function
    ''' <summary>
    ''' HtmlEncode turns characters such as &amp;, &lt; and quotes into entities, so "A &amp; B"
    ''' becomes "A &amp;amp; B". It is used for guest-entered values.
    ''' </summary>
    Private Function HtmlText(value As String) As String
        Return WebUtility.HtmlEncode(value)
    End Function
    ''' <summary>
    ''' Compares the name case-insensitively with the configured labels in a fixed order: campsite,
    ''' room, cabin, slip, storage, bed. The first equal label wins. A name matching no label falls
    ''' back to a list of built-in names, and anything else becomes Campsite. ToLower is called on
    ''' the name and on each label it reaches, so these must not be Nothing.
    ''' </summary>
    Private Function SiteNameToSiteType(siteTypeName As String) As WebRes.Util.Globals.ENUMS.SiteType
        If _RentalSpaceSetup Is Nothing Then
            _RentalSpaceSetup = SiteManager.GetRentalSpaceSetup
        End If
        If siteTypeName.ToLower = _RentalSpaceSetup.CampsiteLabel.ToLower Then
            Return WebRes.Util.Globals.ENUMS.SiteType.Campsite
        ElseIf siteTypeName.ToLower = _RentalSpaceSetup.RoomLabel.ToLower Then
            Return WebRes.Util.Globals.ENUMS.SiteType.Room
        ElseIf siteTypeName.ToLower = _RentalSpaceSetup.CabinLabel.ToLower Then
            Return WebRes.Util.Globals.ENUMS.SiteType.Cabin
        ElseIf siteTypeName.ToLower = _RentalSpaceSetup.SlipLabel.ToLower Then
            Return WebRes.Util.Globals.ENUMS.SiteType.BoatSlip
        ElseIf siteTypeName.ToLower = _RentalSpaceSetup.StorageLabel.ToLower Then
            Return WebRes.Util.Globals.ENUMS.SiteType.StorageUnit
        ElseIf siteTypeName.ToLower = _RentalSpaceSetup.BedLabel.ToLower Then
            Return WebRes.Util.Globals.ENUMS.SiteType.Bed
        Else
            Select Case siteTypeName.ToLower
                Case "camp/rv site", "camp/rv", "Campsite"
                    Return WebRes.Util.Globals.ENUMS.SiteType.Campsite
                Case "cabin"
                    Return WebRes.Util.Globals.ENUMS.SiteType.Cabin
                Case "boatslip"
                    Return WebRes.Util.Globals.ENUMS.SiteType.BoatSlip
                Case "room"
                    Return WebRes.Util.Globals.ENUMS.SiteType.Room
                Case "storage unit"
                    Return WebRes.Util.Globals.ENUMS.SiteType.StorageUnit
                Case "bed"
                    Return WebRes.Util.Globals.ENUMS.SiteType.Bed
                Case Else
                    Return WebRes.Util.Globals.ENUMS.SiteType.Campsite
            End Select
        End If

    End Function
    ''' <summary>
    ''' Does the reverse of SiteNameToSiteType and returns the configured label for the type. An
    ''' empty label is replaced by a built-in default, and any unlisted type returns the campsite
    ''' label.
    ''' </summary>
    Private Function SiteTypeToSiteName(ByVal siteType As WebRes.Util.Globals.ENUMS.SiteType) As String
        If _RentalSpaceSetup Is Nothing Then
            _RentalSpaceSetup = SiteManager.GetRentalSpaceSetup
        End If
        Dim campLabel As String = If(String.IsNullOrEmpty(_RentalSpaceSetup.CampsiteLabel), "Campsite", _RentalSpaceSetup.CampsiteLabel)
        Dim cabinLabel As String = If(String.IsNullOrEmpty(_RentalSpaceSetup.CabinLabel), "cabin", _RentalSpaceSetup.CabinLabel)
        Dim slipLabel As String = If(String.IsNullOrEmpty(_RentalSpaceSetup.SlipLabel), "boatslip", _RentalSpaceSetup.SlipLabel)
        Dim roomLabel As String = If(String.IsNullOrEmpty(_RentalSpaceSetup.RoomLabel), "room", _RentalSpaceSetup.RoomLabel)
        Dim storageLabel As String = If(String.IsNullOrEmpty(_RentalSpaceSetup.StorageLabel), "storage unit", _RentalSpaceSetup.StorageLabel)
        Dim bedLabel As String = If(String.IsNullOrEmpty(_RentalSpaceSetup.BedLabel), "bed", _RentalSpaceSetup.BedLabel)

        Select Case siteType
            Case WebRes.Util.Globals.ENUMS.SiteType.Campsite
                Return campLabel
            Case WebRes.Util.Globals.ENUMS.SiteType.Cabin
                Return cabinLabel
            Case WebRes.Util.Globals.ENUMS.SiteType.BoatSlip
                Return slipLabel
            Case WebRes.Util.Globals.ENUMS.SiteType.Room
                Return roomLabel
            Case WebRes.Util.Globals.ENUMS.SiteType.StorageUnit
                Return storageLabel
            Case WebRes.Util.Globals.ENUMS.SiteType.Bed
                Return bedLabel
            Case Else
                Return campLabel
        End Select
    End Function

End Class
