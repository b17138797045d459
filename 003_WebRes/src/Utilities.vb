' Shared helpers for the reservation service. They turn form-style request bodies into search
' criteria, reservations, guests and payments, and they write charge, discount and surcharge lines
' with their taxes. They also build the management search clause and exchange data with the web
' host: the key hand-over, encryption, posts and reservation counts. The remaining helpers run the
' nightly backup, send mail and render reports to PDF letters. The public fields hold state that
' the rest of the service sets and reads. systemSetup must be loaded before the footer and letter
' helpers run, and all logging goes to errorLog.txt beside the database under one lock.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Mail
Imports System.Text
Imports WebRes.BO.BusinessObjects
Imports WebRes.BLL.BusinessLogic
Imports WebRes.DB.Gateway
Imports WebRes.Util

Public Module Utilities

#Region "State"

    ''' <summary>
    ''' The loaded system settings. Payment, count, backup, mail and report code check it for
    ''' Nothing where they can do without it, but GetCampgroundEmailFooter and PrintReport read it
    ''' directly.
    ''' </summary>
    Public systemSetup As SystemSetup
    Public OpsDataEnabled As Boolean
    Public OnlineBackupEnabled As Boolean
    Public OpsDataPostRunning As Boolean
    ''' <summary>
    ''' Set only while DoDatabaseBackup runs, and cleared in its Finally even when the backup fails.
    ''' </summary>
    Public BackupRunning As Boolean
    Public debugLog As Boolean

    ''' <summary>
    ''' Serializes log writes coming from the listener's worker threads and from timers.
    ''' </summary>
    Private ReadOnly logLock As New Object
    ''' <summary>
    ''' One client is shared by every SendRequest call; the 30-second timeout bounds each post.
    ''' </summary>
    Private ReadOnly httpClient As New Http.HttpClient With {.Timeout = TimeSpan.FromSeconds(30)}

    ''' <summary>
    ''' The url on the web host named by the registry value WebRequestURL under HKLM_Node (scheme and
    ''' host, e.g. http://127.0.0.1:8080), defaulting to the host the url names.
    ''' </summary>
    Public Function WebHostURL(ByVal url As String) As String
        Dim address As New Uri(url)
        Return Globals.Tools.GetHKLMRegistryValue(Globals.Constants.HKLM_Node, "WebRequestURL", address.GetLeftPart(UriPartial.Authority)).TrimEnd("/"c) & address.AbsolutePath
    End Function

    ''' <summary>
    ''' The web host's address for the key hand-over and the reservation count.
    ''' </summary>
    Private Function WebRequestURLStart() As String
        ' The path of this address is kept whatever host the registry names.
        Return WebHostURL("https://online.reshost.example/CWFTP")
    End Function

#End Region

#Region "Logging"

    Private Function GetDatabaseFolder() As String
        Try
            ' Falls back to the program's folder when the database path cannot be read, so logging
            ' always has somewhere to write.
            Return New FileInfo(Globals.Tools.GetDatabasePath()).DirectoryName
        Catch ex As Exception
            Return AppDomain.CurrentDomain.BaseDirectory
        End Try
    End Function

    Public Sub LogException(ByVal message As String)
        SyncLock logLock
            ' Each entry is stamped with local time in the current culture's format. The folder is
            ' looked up again on every call.
            Globals.FileSystemTools.WriteTextFile(Path.Combine(GetDatabaseFolder(), "errorLog.txt"), Now.ToString & " - " & message)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Written to errorLog.txt only while debugLog is set (start argument 1 or 2) or the registry value DebugLogging is 1.
    ''' </summary>
    Public Sub DebugLogging(ByVal message As String)
        ' When debugLog is off, the registry is read on each call, so DebugLogging can be switched
        ' on without a restart.
        If debugLog OrElse Globals.Tools.GetHKLMRegistryValue(Globals.Constants.HKLM_Node, "DebugLogging", "0") = "1" Then LogException(message)
    End Sub

    ''' <summary>
    ''' Logs a message once; while the same message repeats it is counted and logged again only
    ''' every 60th time, so a failing timer does not fill the log.
    ''' </summary>
    Public Sub LogError(ByRef lastMessage As String, ByVal message As String, ByRef tryCount As Integer)
        ' Example: the first "X" is logged and tryCount becomes 0. Repeats 1 to 59 are only
        ' counted, and the 60th repeat logs "X (repeated 60 times)". Any different message is
        ' logged at once and resets the count. Each caller keeps its own lastMessage and tryCount.
        If message = lastMessage Then
            tryCount += 1
            If tryCount Mod 60 = 0 Then LogException(message & " (repeated " & tryCount & " times)")
        Else
            lastMessage = message
            tryCount = 0
            LogException(message)
        End If
    End Sub

#End Region

#Region "Request parsing"

    Private Function ParseRequest(ByVal request As String) As Dictionary(Of String, String)
        Dim values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ' Splits on &, taking the key before the first = and the value after it. Pairs with no =
        ' or an empty key are dropped, and a repeated key keeps its last value. Keys match
        ' case-insensitively, and values are not URL-decoded.
        For Each pair As String In Split(request, "&")
            Dim pos As Integer = pair.IndexOf("="c)
            If pos > 0 Then values(pair.Substring(0, pos).Trim) = pair.Substring(pos + 1).Trim
        Next
        Return values
    End Function

    Private Function GetValue(ByVal values As Dictionary(Of String, String), ByVal key As String) As String
        Dim value As String = ""
        ' A missing key gives "" rather than Nothing, so callers can use ToLower and comparisons
        ' directly.
        If values.TryGetValue(key, value) Then Return value
        Return ""
    End Function

    Private Function GetNumber(ByVal values As Dictionary(Of String, String), ByVal key As String) As Double
        ' Strips $ and commas, then Val reads the leading number, so "$1,234.50" gives 1234.5,
        ' "12abc" gives 12, and "" gives 0.
        Return Val(GetValue(values, key).Replace("$", "").Replace(",", ""))
    End Function

    Private Function IsYes(ByVal value As String) As Boolean
        ' Case-insensitive; any other text, including "", counts as no.
        Select Case value.ToLower
            Case "1", "y", "yes", "true", "on"
                Return True
            Case Else
                Return False
        End Select
    End Function

    Private Sub FillCampingUnit(ByVal unit As CampingUnit, ByVal values As Dictionary(Of String, String))
        unit.UnitType = GetValue(values, "rigtype")
        ' CInt rounds to the nearest even integer on a half, so "24.5" gives 24 and "25.5" gives
        ' 26. A value too large for Integer throws.
        unit.UnitLength = CInt(GetNumber(values, "riglength"))
        unit.UnitWidth = CInt(GetNumber(values, "rigwidth"))
        unit.Amps = CInt(GetNumber(values, "rigamps"))
        unit.SecondAC = CInt(GetNumber(values, "2ndAC"))
        unit.NumberOfSlideouts = CInt(GetNumber(values, "slides"))
        unit.UnitYear = CInt(GetNumber(values, "year"))
        unit.PlateInfo = GetValue(values, "plateinfo")
    End Sub

    Private Sub FillGuest(ByVal guest As Guest, ByVal values As Dictionary(Of String, String))
        ' Only fields whose key is present are written, so a partial request leaves the guest's
        ' other values in place; a key that is present but empty clears its field.
        If values.ContainsKey("firstname") Then guest.FirstName = GetValue(values, "firstname")
        If values.ContainsKey("lastname") Then guest.LastName = GetValue(values, "lastname")
        If values.ContainsKey("address") Then guest.Address = GetValue(values, "address")
        If values.ContainsKey("city") Then guest.City = GetValue(values, "city")
        If values.ContainsKey("state") Then guest.State = GetValue(values, "state")
        If values.ContainsKey("country") Then guest.Country = GetValue(values, "country")
        If values.ContainsKey("postalcode") Then guest.ZipCode = GetValue(values, "postalcode")
        If values.ContainsKey("phone") Then guest.Phone = Globals.Tools.ParsePhone(GetValue(values, "phone"))
        If values.ContainsKey("email") Then guest.Email = GetValue(values, "email")
    End Sub

    ''' <summary>
    ''' Search request, e.g. SiteType=Campsite&amp;InDate=10/10/2024&amp;OutDate=10/11/2024&amp;Elec=&amp;...&amp;WONum=2076074
    ''' </summary>
    Public Function ParseAvailabilityCriteria(ByVal request As String) As SearchCriteria
        Dim values As Dictionary(Of String, String) = ParseRequest(request)
        Dim criteria As New SearchCriteria
        ' Criteria keep the raw strings; dates are not checked here.
        criteria.ID = GetValue(values, "WONum")
        criteria.SiteNumber = GetValue(values, "Site")
        criteria.StartDate = GetValue(values, "InDate")
        criteria.EndDate = GetValue(values, "OutDate")
        criteria.SpaceType = GetValue(values, "SiteType")
        Dim setup As RentalSpaceSetup = SiteManager.GetRentalSpaceSetup()
        Dim subTypeKey As String
        ' SiteType is matched case-insensitively against the configured labels. If the cabin label
        ' is "Cabin", a SiteType of cabin reads cabintype. Anything unmatched, including "", reads
        ' campsitetype, and the first matching label wins.
        Select Case criteria.SpaceType.ToLower
            Case setup.CabinLabel.ToLower
                subTypeKey = "cabintype"
            Case setup.RoomLabel.ToLower
                subTypeKey = "roomtype"
            Case setup.SlipLabel.ToLower
                subTypeKey = "sliptype"
            Case Else
                subTypeKey = "campsitetype"
        End Select
        criteria.SubType = GetValue(values, subTypeKey)
        ' "any" in any case means no subtype filter.
        If criteria.SubType.ToLower = "any" Then criteria.SubType = ""
        criteria.HookUps.Electric = IsYes(GetValue(values, "Elec"))
        criteria.HookUps.Water = IsYes(GetValue(values, "Wat"))
        criteria.HookUps.Sewer = IsYes(GetValue(values, "Sew"))
        criteria.HookUps.Cable = IsYes(GetValue(values, "Cab"))
        criteria.HookUps.Phone = IsYes(GetValue(values, "Phone"))
        criteria.HookUps.Amps = GetValue(values, "Amps")
        criteria.HookUps.ShowAll = IsYes(GetValue(values, "showall"))
        FillCampingUnit(criteria.RigInfo, values)
        ' Any pets count above 0 sets the flag.
        criteria.Pets = GetNumber(values, "pets") > 0
        criteria.GroupName = GetValue(values, "groupname")
        criteria.GroupResNumber = GetValue(values, "groupresnum")
        criteria.ReserveByType = IsYes(GetValue(values, "reservebytype"))
        Return criteria
    End Function

    ''' <summary>
    ''' Hold request (Site=49&amp;SiteType=Campsite&amp;InDate=...&amp;groupblocksitelist=...&amp;tents=) or
    ''' confirmation (mode=confirmres&amp;WONum=...&amp;lastname=...&amp;resnum=...). groupblocksitelist is a
    ''' comma separated list of sites, or of "type|count" when reserving by type.
    ''' </summary>
    Public Function ParseTempWebResFile(ByVal request As String, ByRef requestType As String, ByRef groupSiteList As String(), ByRef reserveByType As Boolean, ByRef saveCardData As Boolean, ByVal vehicle As Vehicle) As WebReservation
        Dim values As Dictionary(Of String, String) = ParseRequest(request)
        Dim res As New WebReservation
        ' mode is "confirmres" for a confirmation and absent, so "", for a hold.
        requestType = GetValue(values, "mode")
        reserveByType = IsYes(GetValue(values, "reservebytype"))
        ' Only Y or y counts here, unlike the wider IsYes set.
        saveCardData = GetValue(values, "savecard").ToUpper = "Y"

        res.WebReservationNumber = CInt(GetNumber(values, "WONum"))
        ' Set only when resnum is present, so a hold keeps the reservation's starting number.
        If values.ContainsKey("resnum") Then res.ReservationNumber = CInt(GetNumber(values, "resnum"))
        ' Notes is created when the new reservation does not provide one, so AddNote has a target.
        If res.Notes Is Nothing Then res.Notes = New ReservationNote
        If GetValue(values, "notes") <> "" Then res.Notes.AddNote(GetValue(values, "notes"))

        Dim siteNumber As String = GetValue(values, "Site")
        Dim siteType As String = GetValue(values, "SiteType")
        ' The site is looked up only for a named site when not reserving by type. Otherwise, or
        ' when the lookup finds nothing, a bare Site carrying the given number and type is used,
        ' so RentalSpace is never Nothing afterwards.
        If siteNumber <> "" And Not reserveByType Then res.RentalSpace = SiteManager.GetSite(siteNumber, siteType)
        If res.RentalSpace Is Nothing Then res.RentalSpace = New Site With {.SiteNumber = siteNumber, .SiteType = siteType}
        ' Dates that do not parse leave the reservation's defaults; CDate reads them in the
        ' current culture.
        If IsDate(GetValue(values, "InDate")) Then res.CheckInDate = CDate(GetValue(values, "InDate"))
        If IsDate(GetValue(values, "OutDate")) Then res.CheckOutDate = CDate(GetValue(values, "OutDate"))
        res.Adults = CInt(GetNumber(values, "Adults"))
        res.Children = CInt(GetNumber(values, "Children"))
        res.FreeChildren = CInt(GetNumber(values, "FreeChildren"))
        res.Pets = CInt(GetNumber(values, "Pets"))
        res.Tents = CInt(GetNumber(values, "tents"))
        res.VehicleCount = CInt(GetNumber(values, "vehicles"))
        res.SiteRequestFee = CInt(GetNumber(values, "sitefee"))
        ' An empty groupname keeps whatever GroupName the new reservation starts with.
        If GetValue(values, "groupname") <> "" Then res.GroupName = GetValue(values, "groupname")
        res.GroupReservationNumber = CInt(GetNumber(values, "groupresnum"))
        ' "none" in any case leaves DiscountName alone, but a missing discount key sets it to "".
        If GetValue(values, "discount").ToLower <> "none" Then res.DiscountName = GetValue(values, "discount")
        If values.ContainsKey("tow") Then res.Tow = GetValue(values, "tow")
        res.EmployeeName = GetValue(values, "employee")

        res.CampingUnit = New CampingUnit
        FillCampingUnit(res.CampingUnit, values)
        res.Guest = New Guest
        FillGuest(res.Guest, values)

        res.Payment = GetNumber(values, "payamount")
        res.WebResCharge = GetNumber(values, "webrescharge")
        res.TestMode = IsYes(GetValue(values, "testmode"))
        res.CreditCardType = GetValue(values, "cardtype")
        res.CreditCardNumber = GetValue(values, "cardnum")
        res.CreditCardApprovalCode = GetValue(values, "approvalcode")
        res.CreditCardTransactionID = GetValue(values, "transactionid")

        ' The caller's vehicle object is filled in place.
        vehicle.Year = CInt(GetNumber(values, "vehyear"))
        vehicle.MakeModel = GetValue(values, "vehmake")
        vehicle.License = GetValue(values, "vehplate")
        vehicle.State = GetValue(values, "vehstate")
        vehicle.Color = GetValue(values, "vehcolor")

        Dim siteList As String = GetValue(values, "groupblocksitelist")
        ' By type, the list is always split, and "" gives one empty entry. Entries such as
        ' "Cabin|2" are left for the caller to split on |. Otherwise a list like "12,14" gives two
        ' sites only for a named group with a non-empty list; else groupSiteList is Nothing.
        If reserveByType Then
            groupSiteList = Split(siteList, ",")
        ElseIf res.GroupName <> "N/A" And siteList <> "" Then
            groupSiteList = Split(siteList, ",")
        Else
            groupSiteList = Nothing
        End If
        Return res
    End Function

    ''' <summary>
    ''' The payment of a confirmation request. amount is what was charged; when payamount is less,
    ''' the difference is the card surcharge.
    ''' </summary>
    Public Function ParsePayment(ByVal request As String) As Credit
        Dim values As Dictionary(Of String, String) = ParseRequest(request)
        ' Example: amount 103 and payamount 100 give a payment of 103 with a 3.00 surcharge. debit
        ' is read as an integer flag.
        Return NewPayment(GetNumber(values, "amount"), GetNumber(values, "payamount"), GetValue(values, "transactionid"), GetValue(values, "cardtype"),
                          GetValue(values, "cardnum"), GetValue(values, "alias"), GetValue(values, "expdate"), CInt(GetNumber(values, "debit")),
                          GetValue(values, "NameOnCard"), GetValue(values, "employee"), CInt(GetNumber(values, "resnum")), GetValue(values, "profileid"),
                          CInt(GetNumber(values, "groupresnum")))
    End Function

    Public Function ParsePayment(ByVal request As AppWebRequest) As Credit
        ' This form carries no debit flag, profile ID or group number, and a missing ResNum
        ' becomes 0.
        Return NewPayment(request.Amount, request.PayAmount, request.TransactionID, request.CardType, request.CardNum, request.Token, request.ExpDate, 0,
                          request.NameOnCard, request.Employee, If(request.ResNum, 0), Nothing, 0)
    End Function

    Private Function NewPayment(ByVal amount As Single, ByVal payAmount As Single, ByVal transactionID As String, ByVal cardType As String, ByVal cardNumber As String,
                                ByVal token As String, ByVal expireDate As String, ByVal isDebit As Integer, ByVal nameOnCard As String, ByVal employee As String,
                                ByVal reservationNumber As Integer, ByVal profileID As String, ByVal groupResNumber As Integer) As Credit
        Dim payment As New Credit
        payment.ReservationNumber = reservationNumber
        payment.GroupResNum = groupResNumber
        payment.PayDate = Now
        ' Tendered and applied are both the full charged amount, surcharge included.
        payment.AmountTendered = amount
        payment.AmountApplied = amount
        ' The surcharge is set only when payAmount is above 0 and the amount exceeds it, and it is
        ' rounded to cents, e.g. 102.456 against 100 gives 2.46.
        If payAmount > 0 And amount > payAmount Then payment.CCSurcharge = CSng(Format(amount - payAmount, "#0.00"))
        payment.Status = "Applied"
        payment.PayCredType = "Deposit"
        ' Missing card fields are stored as "" rather than Nothing.
        payment.CurrencyType = If(cardType, "")
        payment.PayDocNumber = If(cardNumber, "")
        payment.XCTransID = If(transactionID, "")
        payment.XCToken = If(token, "")
        payment.CCExpireDate = If(expireDate, "")
        payment.IsDebit = isDebit
        payment.NameOnCard = nameOnCard
        ' With no employee given, the payment is attributed to "WebReservation".
        payment.Employee = If(String.IsNullOrEmpty(employee), "WebReservation", employee)
        payment.ProfileID = profileID
        ' SplitPay is left at its default when the settings are not loaded.
        If systemSetup IsNot Nothing Then payment.SplitPay = systemSetup.SplitPay = 1
        Return payment
    End Function

    Public Function ParseNewGuestRequest(ByVal request As String) As Guest
        Dim newGuest As New Guest
        FillGuest(newGuest, ParseRequest(request))
        Return newGuest
    End Function

#End Region

#Region "Charges"

    Private Function FindItem(ByVal items As ChargeDiscountItemList, ByVal name As String) As ChargeDiscountItem
        For Each item As ChargeDiscountItem In items
            ' Either the item code or the description may match, case-insensitively; the first
            ' match in list order wins.
            If String.Equals(item.ItemCode, name, StringComparison.OrdinalIgnoreCase) Or String.Equals(item.Description, name, StringComparison.OrdinalIgnoreCase) Then Return item
        Next
        Return Nothing
    End Function

    Private Function NewDebitLine(ByVal reservationNumber As Integer, ByVal siteNumber As String, ByVal item As ChargeDiscountItem, ByVal chargeType As String, ByVal category As String,
                                  ByVal description As String, ByVal unitAmount As Single, ByVal quantity As Integer, ByVal chargeDate As Date) As Debit
        Dim line As New Debit
        line.ReservationNumber = reservationNumber
        line.SiteNumber = If(siteNumber, "")
        line.ChargeDate = chargeDate
        line.ChargeType = chargeType
        line.Category = category
        line.Description = description
        line.ChargeAmount = unitAmount
        line.Quantity = quantity
        ' The subtotal is rounded to cents, e.g. 12.5 × 3 gives 37.50.
        line.SubTotal = CSng(Format(unitAmount * quantity, "#0.00"))
        If item IsNot Nothing Then
            line.ItemCode = If(item.ItemCode, "")
            line.Daily = item.ApplyDaily
            line.DiscountPercentage = item.DiscPercent
            line.IsTaxable = item.Taxable
            If item.Taxable Then
                ' Taxes are those in force on the charge date. Tax n applies only when the item
                ' flags it and the list has at least n entries. Each tax is rounded separately,
                ' e.g. 37.50 at a rate of 0.06 gives 2.25.
                Dim taxes As TaxList = CostManager.GetTaxes(chargeDate)
                If taxes IsNot Nothing Then
                    If item.Tax1 And taxes.Count > 0 Then line.Tax1 = CSng(Format(line.SubTotal * taxes(0).Rate, "#0.00"))
                    If item.Tax2 And taxes.Count > 1 Then line.Tax2 = CSng(Format(line.SubTotal * taxes(1).Rate, "#0.00"))
                    If item.Tax3 And taxes.Count > 2 Then line.Tax3 = CSng(Format(line.SubTotal * taxes(2).Rate, "#0.00"))
                End If
            End If
        End If
        ' Lines without an item carry no tax, so their total equals their subtotal.
        line.Total = line.SubTotal + line.Tax1 + line.Tax2 + line.Tax3
        Return line
    End Function

    ''' <summary>
    ''' Adds the charge item (by item code or description, or by its Apply value when applyTo is
    ''' given) to the reservation's debits; returns the line's total with tax, 0 when there is no
    ''' such item.
    ''' </summary>
    Public Function AddCharge(ByVal description As String, ByVal booking As WebReservation, ByRef chargeName As String, ByVal quantity As Integer, ByVal chargeDate As Date, ByVal amount As Single, ByVal applyTo As String) As Single
        Dim item As ChargeDiscountItem
        ' applyTo takes precedence. Otherwise the item is looked up as a charge item, then by code
        ' or description among all charge items.
        If Not String.IsNullOrEmpty(applyTo) Then
            item = ChargeDiscountItemManager.GetItemByApplyTo(applyTo)
        Else
            item = ChargeDiscountItemManager.GetItem(description, Globals.ENUMS.CWCategory.ChargeItem)
            If item Is Nothing Then item = FindItem(ChargeDiscountItemDB.GetChargeItems(), description)
        End If
        ' Nothing is saved and chargeName is left unchanged when no item is found or the quantity
        ' is below 1.
        If item Is Nothing Or quantity < 1 Then Return 0
        ' An amount of 0 means the item's own price; if that is also 0, nothing is charged.
        If amount = 0 Then amount = item.Amount
        If amount = 0 Then Return 0
        ' Daily items are multiplied by the stay length, taken as at least 1: quantity 2 over a
        ' 3-night stay gives 6.
        If item.ApplyDaily Then quantity *= Math.Max(1, booking.StayLength())
        ' booking.RentalSpace must be set; ParseTempWebResFile always fills it.
        Dim line As Debit = NewDebitLine(booking.ReservationNumber, booking.RentalSpace.SiteNumber, item, "Charge", "Misc Additional Charges", item.Description, amount, quantity, chargeDate)
        DebitManager.Save(line)
        chargeName = item.Description
        Return line.Total
    End Function

    ''' <summary>
    ''' Adds the named discount to the reservation's debits as a negative line: DiscPercent percent
    ''' of the site charges (taxes excluded), or the item's fixed Amount.
    ''' </summary>
    Public Function AddDiscount(ByVal discountName As String, ByVal booking As WebReservation, ByRef label As String) As Single
        Dim item As ChargeDiscountItem = FindItem(ChargeDiscountItemDB.GetDiscountItems(), discountName)
        If item Is Nothing Then Return 0
        Dim amount As Single
        If item.DiscPercent <> 0 Then
            Dim charges As CampChargeList = CampChargeManager.GetChargesByReservation(booking.ReservationNumber)
            ' The percentage is taken on the site charges without their taxes: charges of 220 that
            ' include 20 of tax at 10 percent give 20.
            amount = (charges.Total - charges.TotalTaxes) * item.DiscPercent / 100
        Else
            amount = item.Amount
        End If
        If amount = 0 Then Return 0
        ' The line is forced negative whatever the item's sign, is dated at check-in, and for a
        ' taxable item its taxes come out negative too.
        Dim line As Debit = NewDebitLine(booking.ReservationNumber, booking.RentalSpace.SiteNumber, item, "Disc", "Misc Discount", item.Description, -Math.Abs(amount), 1, booking.CheckInDate)
        DebitManager.Save(line)
        label = item.Description
        Return line.Total
    End Function

    ''' <summary>
    ''' Adds the card surcharge line to the reservation and logs it; the caller adds the surcharge
    ''' to the balance itself.
    ''' </summary>
    Public Sub AddCCSurcharge(ByVal reservationNumber As Integer, ByVal description As String, ByVal amount As Single, ByVal balance As Single)
        Dim surchargeLog As ResLog = Nothing
        ' This overload always saves the log line.
        AddCCSurcharge(reservationNumber, description, amount, balance, True, surchargeLog)
    End Sub

    ''' <summary>
    ''' As above; with saveLog False the log line is handed back unsaved in surchargeLog.
    ''' </summary>
    Public Sub AddCCSurcharge(ByVal reservationNumber As Integer, ByVal description As String, ByVal amount As Single, ByVal balance As Single, ByVal saveLog As Boolean, ByRef surchargeLog As ResLog)
        Dim item As ChargeDiscountItem = ChargeDiscountItemManager.GetItemByApplyTo("Credit")
        ' With no item passed, the surcharge carries no tax and no site; only the item code is
        ' borrowed from the Credit apply-to item when one exists.
        Dim line As Debit = NewDebitLine(reservationNumber, "", Nothing, "Charge", "Misc Additional Charges", description, amount, 1, Now)
        If item IsNot Nothing Then line.ItemCode = If(item.ItemCode, "")
        DebitManager.Save(line)
        ' The log records the balance after the surcharge, e.g. a balance of 100 plus 3 gives
        ' 103.00.
        surchargeLog = New ResLog(reservationNumber, description, amount, CSng(Format(balance + amount, "#0.00")))
        If saveLog Then ResLogManager.saveItem(surchargeLog)
    End Sub

    Public Sub CountAdultsChildren(ByVal res As WebReservation, ByRef adults As Integer, ByRef children As Integer)
        adults = res.Adults
        ' Free children are included in the children count.
        children = res.Children + res.FreeChildren
    End Sub

    ''' <summary>
    ''' The site type name as stored with the sites (the rental space labels).
    ''' </summary>
    Public Function SiteTypeToSiteName(ByVal siteType As Globals.ENUMS.SiteType) As String
        Dim setup As RentalSpaceSetup = SiteManager.GetRentalSpaceSetup()
        ' Any type not listed, campsites included, gets the campsite label.
        Select Case siteType
            Case Globals.ENUMS.SiteType.Cabin
                Return setup.CabinLabel
            Case Globals.ENUMS.SiteType.BoatSlip
                Return setup.SlipLabel
            Case Globals.ENUMS.SiteType.Room
                Return setup.RoomLabel
            Case Globals.ENUMS.SiteType.StorageUnit
                Return setup.StorageLabel
            Case Globals.ENUMS.SiteType.Bed
                Return setup.BedLabel
            Case Else
                Return setup.CampsiteLabel
        End Select
    End Function

#End Region

#Region "Management"

    ''' <summary>
    ''' Adds the value to the list and returns the ? that stands for it in the SQL text.
    ''' </summary>
    Private Function SqlValue(ByVal values As DBParamList, ByVal name As String, ByVal value As Object) As String
        ' The ? placeholders are positional, so values must be added in the order the placeholders
        ' appear in the text.
        values.Add(New ColumnNameValuePair(name, value))
        Return "?"
    End Function

    ''' <summary>
    ''' WHERE clause on ReservTbl for a MgmtReservations search, with a ? for each value; the
    ''' values go into values in the same order. Searches without a reservation number or
    ''' dates are marked truncated (the caller keeps the first 20, newest first).
    ''' </summary>
    Public Function BuildResSearchWhereClause(ByVal request As AppWebRequest, ByRef truncated As Boolean, ByRef errorMessage As String, ByRef values As DBParamList) As String
        Dim conditions As New List(Of String)
        Dim guestConditions As New List(Of String)
        Dim dated As Boolean
        If request.ResNum.HasValue Then conditions.Add("ResNum = " & SqlValue(values, "ResNum", request.ResNum.Value))
        If Not String.IsNullOrEmpty(request.SiteNum) Then conditions.Add("SiteNum = " & SqlValue(values, "SiteNum", request.SiteNum))
        If Not String.IsNullOrEmpty(request.SiteType) Then conditions.Add("ResType = " & SqlValue(values, "ResType", request.SiteType))
        ' Group names match anywhere in the name, last and first names match as prefixes, and
        ' email must match exactly.
        If Not String.IsNullOrEmpty(request.GroupName) Then conditions.Add("GroupName Like " & SqlValue(values, "GroupName", "%" & request.GroupName & "%"))
        If Not String.IsNullOrEmpty(request.LastName) Then guestConditions.Add("LastName Like " & SqlValue(values, "LastName", request.LastName & "%"))
        If Not String.IsNullOrEmpty(request.FirstName) Then guestConditions.Add("FirstName Like " & SqlValue(values, "FirstName", request.FirstName & "%"))
        If Not String.IsNullOrEmpty(request.Email) Then guestConditions.Add("Email = " & SqlValue(values, "Email", request.Email))
        ' All guest conditions go into one subquery on GuestHistoryTbl, so a reservation matches
        ' only a guest meeting all of them.
        If guestConditions.Count > 0 Then conditions.Add("GuestID IN (Select GuestID FROM GuestHistoryTbl WHERE " & String.Join(" AND ", guestConditions) & ")")
        ' StartDate and EndDate find stays that overlap the range: StartDate 6/1 and EndDate 6/7
        ' match CheckOut on or after 6/1 and CheckIn on or before 6/7.
        For Each d In {New With {.Value = request.CheckIn, .Condition = "CheckIn = "}, New With {.Value = request.CheckOut, .Condition = "CheckOut = "},
                       New With {.Value = request.StartDate, .Condition = "CheckOut >= "}, New With {.Value = request.EndDate, .Condition = "CheckIn <= "}}
            If Not String.IsNullOrEmpty(d.Value) Then
                ' The first bad date stops the build, returning "" with errorMessage set.
                If Not IsDate(d.Value) Then
                    errorMessage = "Invalid date: " & d.Value
                    Return ""
                End If
                conditions.Add(d.Condition & SqlValue(values, "Date", CDate(d.Value)))
                dated = True
            End If
        Next
        ' No criteria gives "" with no error message, which the caller can tell apart from a bad
        ' date.
        If conditions.Count = 0 Then Return ""
        ' Example: a last-name-only search is truncated, while one with a ResNum or any date is
        ' not.
        truncated = Not request.ResNum.HasValue And Not dated
        Return "WHERE " & String.Join(" AND ", conditions) & " ORDER BY CheckIn DESC"
    End Function

#End Region

#Region "Web host exchange"

    Private Function GetEncryptionKey() As Byte()
        ' The key is kept as base64 in the registry; with none stored, Nothing is returned.
        Dim key As String = Globals.Tools.GetHKLMRegistryValue(Globals.Constants.HKLM_Node, "EncryptionKey", "")
        If String.IsNullOrEmpty(key) Then Return Nothing
        Return Convert.FromBase64String(key)
    End Function

    ''' <summary>
    ''' Makes a new secret key (libsodium secretbox) when none exists or when forced, keeps it in
    ''' the registry and hands it to the web host.
    ''' </summary>
    Public Sub GenerateNewEncryptionKey(Optional ByVal force As Boolean = False)
        ' An existing key is kept unless the caller forces a new one.
        If Not force AndAlso GetEncryptionKey() IsNot Nothing Then Exit Sub
        ' Initializes the sodium library before a key is generated.
        Sodium.SodiumCore.Init()
        Dim key As String = Convert.ToBase64String(Sodium.SecretBox.GenerateKey())
        Globals.Tools.SetHKLMRegistryValue(Globals.Constants.HKLM_Node, "EncryptionKey", key)
        Try
            ' The customer ID comes from the loaded settings, or from SystemTbl2 when they are not
            ' loaded.
            Dim custID As String = If(systemSetup IsNot Nothing, CStr(systemSetup.CustID), CStr(DatabaseManager.GetSingleNumberValue("Select CustID FROM SystemTbl2", "CustID")))
            ' The JSON is concatenated by hand: CID goes in unquoted as a number, and base64 has
            ' no quote or backslash characters, so the key needs no escaping.
            Dim response As String = WebRequestPost(WebRequestURLStart() & "/KeyIn.php", "{""CID"":" & custID & ", ""Key"":""" & key & """}")
            ' WebRequestPost returns "" on failure, so a failed hand-over is logged here with an
            ' empty answer. The new key stays in the registry either way.
            LogException("New encryption key made, web host answered: " & response)
        Catch ex As Exception
            LogException("New encryption key made, not handed to the web host: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Base64 of the 24-byte nonce followed by the secretbox of the UTF-8 text.
    ''' </summary>
    Public Function EncryptData(ByVal data As String) As String
        ' Makes sure a key exists before encrypting, so the first call creates and hands over one.
        GenerateNewEncryptionKey()
        Dim nonce As Byte() = Sodium.SecretBox.GenerateNonce()
        Dim cipher As Byte() = Sodium.SecretBox.Create(Encoding.UTF8.GetBytes(If(data, "")), nonce, GetEncryptionKey())
        ' The result is the 24-byte nonce followed by the ciphertext, which carries the
        ' secretbox's authentication tag.
        Return Convert.ToBase64String(nonce.Concat(cipher).ToArray())
    End Function

    ''' <summary>
    ''' Opens what EncryptData made; text that does not open with the key is handed back as it came.
    ''' </summary>
    Public Function DecryptData(ByVal data As String) As String
        Try
            Dim bytes As Byte() = Convert.FromBase64String(data.Trim)
            ' Splits at 24 bytes to match EncryptData; Open throws if the key is wrong or the
            ' bytes were altered.
            Dim plain As Byte() = Sodium.SecretBox.Open(bytes.Skip(24).ToArray(), bytes.Take(24).ToArray(), GetEncryptionKey())
            Return Encoding.UTF8.GetString(plain)
        Catch ex As Exception
            DebugLogging("DecryptData: " & ex.Message)
            ' Any failure, such as text that is not base64, returns the input unchanged, so
            ' unencrypted values pass through.
            Return data
        End Try
    End Function

    ''' <summary>
    ''' Posts the body to the URL and returns the answer, trimmed.
    ''' </summary>
    Private Function PostBody(ByVal url As String, ByVal contentType As String, ByVal body As Byte()) As String
        ' Throws on failure; GetResponse raises WebException for HTTP error statuses as well as
        ' for network errors.
        Dim request As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
        request.Method = "POST"
        request.ContentType = contentType
        request.Timeout = 30000
        request.ContentLength = body.Length
        Using stream As Stream = request.GetRequestStream()
            stream.Write(body, 0, body.Length)
        End Using
        Using response As WebResponse = request.GetResponse()
            Using reader As New StreamReader(response.GetResponseStream())
                Return reader.ReadToEnd().Trim
            End Using
        End Using
    End Function

    Public Function WebRequestPost(ByVal url As String, ByVal postData As String) As String
        Try
            ' Failures become "", noted only in the debug log.
            Return PostBody(url, "application/json", Encoding.UTF8.GetBytes(postData))
        Catch ex As Exception
            DebugLogging("WebRequestPost " & url & ": " & ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Posts the URL's query string as form data to the URL and returns the answer.
    ''' </summary>
    Public Function PostURLSource(ByVal url As String) As String
        Dim postBytes As Byte() = Nothing
        ' The URL is split at the first ?. With no query, an empty form body is posted.
        Dim queryPos As Integer = url.IndexOf("?"c)
        Dim baseURL As String = url
        If queryPos >= 0 Then
            baseURL = url.Substring(0, queryPos)
            BuildPostData(postBytes, url.Substring(queryPos + 1))
        Else
            BuildPostData(postBytes, "")
        End If
        Try
            Return PostBody(baseURL, "application/x-www-form-urlencoded", postBytes)
        Catch ex As Exception
            DebugLogging("PostURLSource " & baseURL & ": " & ex.Message)
            Return ""
        End Try
    End Function

    Public Function SendRequest(ByVal url As String, ByVal json As String) As String
        Try
            Using content As New Http.StringContent(json, Encoding.UTF8, "application/json")
                ' Blocks on the async calls. An HTTP error status does not throw here, so its body
                ' is returned; timeouts and network errors give "".
                Using response As Http.HttpResponseMessage = httpClient.PostAsync(url, content).Result
                    Return response.Content.ReadAsStringAsync().Result
                End Using
            End Using
        Catch ex As Exception
            DebugLogging("SendRequest " & url & ": " & ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Form-encodes a query string (a=b&amp;c=d) into the bytes of a POST body.
    ''' </summary>
    Public Sub BuildPostData(ByRef postBytes As Byte(), ByVal queryString As String)
        Dim fields As New List(Of String)
        ' Each name and value is escaped separately, so "a=b c&d" gives "a=b%20c&d". Empty pairs
        ' are skipped, and a pair without = is escaped whole.
        For Each pair As String In Split(queryString, "&")
            If pair = "" Then Continue For
            Dim pos As Integer = pair.IndexOf("="c)
            If pos < 0 Then
                fields.Add(Uri.EscapeDataString(pair))
            Else
                fields.Add(Uri.EscapeDataString(pair.Substring(0, pos)) & "=" & Uri.EscapeDataString(pair.Substring(pos + 1)))
            End If
        Next
        postBytes = Encoding.UTF8.GetBytes(String.Join("&", fields))
    End Sub

    ''' <summary>
    ''' True when the network is up and the web host answers at all (an HTTP error still counts).
    ''' </summary>
    Public Function CheckForInternetConnection() As Boolean
        ' Checking the network first avoids waiting out the 10-second request when no interface is
        ' up.
        If Not NetworkInformation.NetworkInterface.GetIsNetworkAvailable() Then Return False
        Try
            Dim request As WebRequest = WebRequest.Create(WebRequestURLStart())
            request.Timeout = 10000
            Using response As WebResponse = request.GetResponse()
                Return True
            End Using
        Catch ex As WebException
            ' A WebException with a Response means the host answered with an error status, which
            ' still counts as reachable. Timeouts and name failures carry no response and give
            ' False.
            Return ex.Response IsNot Nothing
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Once a day: counts the reservations made on each day from the last count (or PPRStartDate)
    ''' through yesterday, reports the count to the web host and moves PPRLastCounted to today.
    ''' </summary>
    Public Sub CountNewReservations(ByVal custID As String)
        If systemSetup Is Nothing OrElse Not IsNumeric(custID) Then Exit Sub
        Dim fromDate As Date = Date.MinValue
        If systemSetup.PPRStartDate.HasValue Then fromDate = systemSetup.PPRStartDate.Value.Date
        ' With no PPRStartDate the date stays at MinValue, so counting is off until a start date
        ' is set.
        If fromDate.Year < 1900 Then Exit Sub
        ' Counting resumes from the last counted date when that is later than the start date.
        If systemSetup.PPRLastCounted.HasValue AndAlso systemSetup.PPRLastCounted.Value.Date > fromDate Then fromDate = systemSetup.PPRLastCounted.Value.Date
        If fromDate >= Now.Date Then Exit Sub
        Try
            Dim count As Integer = 0
            Dim da As New DB.Database.DataAccess
            Dim countDate As Date = fromDate
            ' Every day from fromDate up to yesterday is counted: fromDate three days ago covers
            ' three days. Only rows with a GuestID above 0 count.
            Do While countDate < Now.Date
                For Each row As DataRow In da.GetTable("ReservTbl", "DateMade", countDate).Rows
                    If Not IsDBNull(row("GuestID")) AndAlso CInt(row("GuestID")) > 0 Then count += 1
                Next
                countDate = countDate.AddDays(1)
            Loop
            Dim response As String = PostURLSource(WebRequestURLStart() & "/ResCount.php?clientid=" & custID & "&count=" & count & "&from=" & fromDate.ToString("yyyy-MM-dd") & "&to=" & Now.Date.AddDays(-1).ToString("yyyy-MM-dd"))
            ' An empty answer, from a failed post, leaves PPRLastCounted as it was, so the same
            ' range is reported again next time.
            If String.IsNullOrEmpty(response) Then Exit Sub
            ' The date is written as MM/dd/yyyy in the invariant culture, whatever the machine's
            ' culture.
            DatabaseManager.UpdateColumnIDIsNumeric("SystemTbl2", "CustID", CInt(custID), "PPRLastCounted", Now.Date.ToString("MM/dd/yyyy", CultureInfo.InvariantCulture))
            systemSetup.PPRLastCounted = Now.Date
            DebugLogging("Reservation count " & count & " reported: " & response)
        Catch ex As Exception
            LogException("CountNewReservations: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The nightly backup (before 5 am, once a day): copies the database to Backup\ beside it,
    ''' one copy per weekday, and uploads the copy when online backup is enabled. Requests are
    ''' turned away while BackupRunning is set.
    ''' </summary>
    Public Sub DoDatabaseBackup()
        Dim lastBackup As String = Globals.Tools.GetHKLMRegistryValue(Globals.Constants.HKLM_Node, "LastBackup", "")
        ' The LastBackup registry value allows one backup per day; it is stored in the local
        ' culture's format and read back with IsDate.
        If IsDate(lastBackup) AndAlso CDate(lastBackup).Date = Now.Date Then Exit Sub
        ' Runs only between midnight and 5 am.
        If Now.Hour >= 5 Then Exit Sub
        BackupRunning = True
        Try
            Dim dbPath As String = Globals.Tools.GetDatabasePath()
            Dim backupFolder As String = Path.Combine(GetDatabaseFolder(), "Backup")
            Directory.CreateDirectory(backupFolder)
            ' Named by weekday, e.g. name_Monday plus the database's extension, so each weekday's
            ' copy is overwritten a week later and at most seven copies exist.
            Dim backupFile As String = Path.Combine(backupFolder, Path.GetFileNameWithoutExtension(dbPath) & "_" & Now.DayOfWeek.ToString & Path.GetExtension(dbPath))
            File.Copy(dbPath, backupFile, True)
            If OnlineBackupEnabled And systemSetup IsNot Nothing Then Globals.Tools.FTPUpload(backupFile, systemSetup.CustID)
            ' LastBackup is recorded only after the copy and upload succeed, so a failure is
            ' retried on a later call before 5 am.
            Globals.Tools.SetHKLMRegistryValue(Globals.Constants.HKLM_Node, "LastBackup", Now.ToString)
            LogException("Nightly backup done: " & backupFile)
        Catch ex As Exception
            LogException("Nightly backup failed: " & ex.Message)
        Finally
            BackupRunning = False
        End Try
    End Sub

#End Region

#Region "Mail and letters"

    ''' <summary>
    ''' Sends through the SMTP server of the .exe.config's system.net/mailSettings; the
    ''' campground's address is the sender when the settings name none, the reply-to, and a copy
    ''' when ccCampground.
    ''' </summary>
    Public Function SendEmail(ByVal mail As Email, ByRef errorMessage As String, ByVal ccCampground As Boolean, Optional ByVal isHtml As Boolean = False) As Boolean
        If Not mail.IsValid Then
            errorMessage = "Missing recipient or subject"
            Return False
        End If
        Try
            Dim settings As Configuration.SmtpSection = CType(System.Configuration.ConfigurationManager.GetSection("system.net/mailSettings/smtp"), Configuration.SmtpSection)
            Dim campgroundEmail As String = If(systemSetup IsNot Nothing, systemSetup.Email, "")
            ' The sender is the From of the mail settings when one is set, and otherwise the
            ' campground's address.
            Dim from As String = If(settings IsNot Nothing AndAlso Not String.IsNullOrEmpty(settings.From), settings.From, campgroundEmail)
            Using message As New MailMessage()
                ' The campground name, or "" without settings, is the sender's display name.
                message.From = New MailAddress(from, If(systemSetup IsNot Nothing, systemSetup.CGName, ""))
                message.To.Add(mail.ToAddress)
                If Not String.IsNullOrEmpty(campgroundEmail) Then
                    message.ReplyToList.Add(campgroundEmail)
                    If ccCampground Then message.CC.Add(campgroundEmail)
                End If
                message.Subject = mail.Subject
                message.Body = mail.Body
                message.IsBodyHtml = isHtml
                If mail.Attachments IsNot Nothing Then
                    For Each fileName As String In mail.Attachments
                        ' Attachments are file paths; disposing the message releases the files.
                        message.Attachments.Add(New Attachment(fileName))
                    Next
                End If
                ' SmtpClient takes its host, port and credentials from the same mail settings.
                Using client As New SmtpClient()
                    client.Send(message)
                End Using
            End Using
            Return True
        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try
    End Function

    Public Function GetCampgroundEmailFooter() As String
        Dim lines As New List(Of String)
        ' Empty parts are skipped, so missing settings leave no blank lines.
        For Each line As String In {systemSetup.CGName, systemSetup.FullAddress, systemSetup.Phone, systemSetup.Email, systemSetup.Website}
            If Not String.IsNullOrEmpty(line) Then lines.Add(line)
        Next
        Return String.Join(Environment.NewLine, lines)
    End Function

    Private Function BuildReport(ByVal reportType As TorriNor.Reporting.ReportType, ByVal reservationNumber As Integer, ByVal showSiteNumber As Boolean, ByVal link As String) As String
        Dim report As New TorriNor.Reporting
        ' The CID is set only for CID installs.
        If Globals.Constants.isCIDInstall Then report.CID = CInt(Globals.Constants.CustomerID)
        ' The template is found beside the assembly, not in the working directory.
        Return report.BuildHTMLReport(reportType, reservationNumber, showSiteNumber, Path.Combine(Path.GetDirectoryName(GetType(Utilities).Assembly.Location), "Reports", "report.html"), link)
    End Function

    ''' <summary>
    ''' Makes a PDF of the report under Letters\ beside the database and returns its path; "" with
    ''' errorMessage set when the report could not be made.
    ''' </summary>
    Private Function PrintReport(ByVal reportType As TorriNor.Reporting.ReportType, ByVal reservationNumber As Integer, ByVal fileSuffix As String, ByRef errorMessage As String) As String
        Try
            Dim html As String = BuildReport(reportType, reservationNumber, systemSetup.ShowRSNum <> 0, "")
            ' Output without any "<" is taken as a message from the report builder and handed back
            ' as the error.
            If String.IsNullOrEmpty(html) OrElse Not html.Contains("<") Then
                errorMessage = If(String.IsNullOrEmpty(html), "Unable to build the " & reportType.ToString & " report", html)
                Return ""
            End If
            Dim letterFolder As String = Path.Combine(GetDatabaseFolder(), "Letters")
            Directory.CreateDirectory(letterFolder)
            ' The file is named after the reservation, e.g. 1234confirmation.pdf.
            Dim pdfPath As String = Path.Combine(letterFolder, reservationNumber & fileSuffix)
            ' The font resolver is a global PdfSharp setting, so it is installed once, only on
            ' Unix, and only when none is set.
            If Environment.OSVersion.Platform = PlatformID.Unix AndAlso PdfSharp.Fonts.GlobalFontSettings.FontResolver Is Nothing Then
                PdfSharp.Fonts.GlobalFontSettings.FontResolver = New DejaVuFontResolver
            End If
            Using pdf As PdfSharp.Pdf.PdfDocument = TheArtOfDev.HtmlRenderer.PdfSharp.PdfGenerator.GeneratePdf(html, PdfSharp.PageSize.Letter)
                pdf.Save(pdfPath)
            End Using
            Return pdfPath
        Catch ex As Exception
            errorMessage = ex.Message
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' PdfSharp reads font files through Windows GDI; elsewhere every family is set in DejaVu Sans
    ''' (Debian's fonts-dejavu-core).
    ''' </summary>
    Private Class DejaVuFontResolver
        Implements PdfSharp.Fonts.IFontResolver

        Public Function ResolveTypeface(ByVal familyName As String, ByVal isBold As Boolean, ByVal isItalic As Boolean) As PdfSharp.Fonts.FontResolverInfo Implements PdfSharp.Fonts.IFontResolver.ResolveTypeface
            ' familyName is ignored: bold and italic together map to DejaVuSans-BoldOblique, bold
            ' alone to -Bold, and italic alone to -Oblique.
            Dim face As String = "DejaVuSans"
            If isBold And isItalic Then
                face &= "-BoldOblique"
            ElseIf isBold Then
                face &= "-Bold"
            ElseIf isItalic Then
                face &= "-Oblique"
            End If
            Return New PdfSharp.Fonts.FontResolverInfo(face)
        End Function

        Public Function GetFont(ByVal faceName As String) As Byte() Implements PdfSharp.Fonts.IFontResolver.GetFont
            ' A missing font file throws here, and PrintReport reports that as its error message.
            Return File.ReadAllBytes(Path.Combine("/usr/share/fonts/truetype/dejavu", faceName & ".ttf"))
        End Function
    End Class

    Public Function PrintCheckinReceipt(ByVal res As WebReservation, ByRef errorMessage As String) As String
        ' Saved as the reservation number followed by receipt.pdf.
        Return PrintReport(TorriNor.Reporting.ReportType.FullPageCheckInReceipt, res.ReservationNumber, "receipt.pdf", errorMessage)
    End Function

    Public Function PrintConfirmationLetter(ByVal reservationNumber As Integer, ByRef errorMessage As String) As String
        Return PrintReport(TorriNor.Reporting.ReportType.Confirmation, reservationNumber, "confirmation.pdf", errorMessage)
    End Function

    Public Function GetConfirmationLetterHTML(ByVal reservationNumber As Integer, ByVal showSiteNumber As Boolean, ByVal link As String) As String
        ' Returns the HTML only; no PDF is made.
        Return BuildReport(TorriNor.Reporting.ReportType.Confirmation, reservationNumber, showSiteNumber, link)
    End Function

#End Region

End Module
