' Provides shared entry points for web reservations. Reads go straight to the WebReservationDB
' gateway (GetItems, GetItem, GetGroupItem, Add, Save). ConfirmWebReservation merges a web booking
' into the stored Reservation, resolves or creates the guest, and saves the camping unit, logs and
' payment, and SaveSplitPay then spreads that payment over accounting categories. The maintenance
' routines work on ReservTbl rows through their GuestID marker. Confirmed groups and expired -3
' holds become -2 slots, and -1 rows older than 15 minutes with no payments are deleted along with
' their child rows.
Imports WebRes.BO.BusinessObjects
Imports WebRes.DB.Gateway.WebReservationDB
Imports WebRes.Util.Globals.ENUMS
Public Class WebReservationManager

#Region " Methods, Public  "

    ''' <summary>
    ''' Gets the reservations.
    ''' </summary>
    ''' <returns>ReservationList.</returns>
    Public Shared Function GetReservationList(ByVal whereClause As String, ByVal fullQuery As Boolean, Optional ByVal values As DBParamList = Nothing) As GuestReservationList
        ' Passes whereClause to the gateway unchanged, so the caller decides the filter; values
        ' optionally carries query parameters.
        Return GetItems(whereClause, fullQuery, values)
    End Function
    ''' <summary>
    ''' These wrappers forward straight to the gateway and add no validation or caching of their
    ''' own.
    ''' </summary>
    Public Shared Function GetReservationsForGuestByDate(ByVal GuestID As Integer, ByVal searchStartDate As Date, ByVal searchEndDate As Date, ByVal reservationSearch As ReservationSearch, ByVal includeNotes As Boolean) As GuestReservationList
        Return GetGuestReservationList(GuestID, searchStartDate, searchEndDate, reservationSearch, includeNotes)
    End Function
    Public Shared Function GetReservation(ByVal reservationNumber As Integer) As WebReservation
        Return GetItem(reservationNumber)
    End Function
    Public Shared Function GetReservationForGuest(ByVal reservationNumber As Integer, ByVal includeNotes As Boolean) As GuestReservation
        Return GetGuestReservation(reservationNumber, includeNotes)
    End Function
    Public Shared Function GetGroupResByGroupNumSiteNum(ByVal groupResNumber As Integer, ByVal SiteNumber As String, ByVal siteType As String) As WebReservation
        Return GetGroupItem(groupResNumber, SiteNumber, siteType)
    End Function
    ''' <summary>
    ''' Picks the group slot of the same site type whose site has the same unit type. For example,
    ''' if the group has free slots on sites A and B and only B's unit type matches, B is loaded. If
    ''' no slot matches, siteNum stays Nothing and GetGroupItem is still called with it.
    ''' </summary>
    Public Shared Function GetNextGroupResByType(ByVal groupResNumber As Integer, ByVal rentalSpace As Site) As WebReservation
        Dim siteNum As String
        ' Only rows with GuestID -2 in this group and of this ResType are candidates; single
        ' quotes in the site type are doubled so the text stays one SQL literal.
        Dim dt As DataTable = DatabaseManager.GetTable("Select siteNum FROM ReservTbl WHERE GroupResNum = " & groupResNumber & " AND GuestID = -2 AND  ResType = '" & Replace(rentalSpace.SiteType, "'", "''") & "'")
        For Each dr As DataRow In dt.Rows
            ' Each candidate row costs one SiteManager lookup, and the loop stops at the first
            ' match, so row order decides which slot wins.
            Dim rs As Site = SiteManager.GetSite(dr("SiteNum"), rentalSpace.SiteType)
            If rs.UnitType = rentalSpace.UnitType Then
                siteNum = rs.SiteNumber
                Exit For
            End If
        Next
        Return GetGroupItem(groupResNumber, siteNum, rentalSpace.SiteType)
    End Function

    ''' <summary>
    ''' Returns True only when the reservation and the payment have both been saved. Otherwise
    ''' errorMsg explains why, and the stored reservation is usually left with AttentionRequired set
    ''' to 1. WebReservation is ByRef and gets the final reservation number and dates copied back
    ''' into it.
    ''' </summary>
    Public Shared Function ConfirmWebReservation(ByRef WebReservation As WebReservation, ByVal Payment As Credit, ByRef Exists As Boolean, ByRef errorMsg As String, ByVal PaymentType As Integer, ByVal reslog As ResLog, ByVal SaveCCData As Boolean) As Boolean
        ' lineNum holds the last step reached, and the outer Catch puts it in front of the
        ' exception message (for example "13: ..."). When you add steps, keep the markers distinct
        ' so an error still shows where it happened.
        Dim lineNum As String = "1a"
        '''   if guest exists then save guest information
        '''   Select reservation then save Guest data and any other information necessary
        '''   Select payment then save payment info and any other information necessary
        Dim r As Reservation = ReservationManager.GetReservation(WebReservation.ReservationNumber)
        lineNum = "1b"
        If r Is Nothing Then
            ' When the stored reservation is missing, the marker carries the requested number, so
            ' the error text names the reservation that failed.
            lineNum = "-z, " & WebReservation.ReservationNumber
        End If
        Try
            Dim gid As Integer = -1
            If r.Guest IsNot Nothing Then
                ' A negative GuestID (a hold -1 or -3, or -2, the value this class gives to open
                ' group slots) has no guest row, so such a guest is treated as no guest and
                ' replaced below.
                If r.Guest.GuestID < 0 Then
                    r.Guest = Nothing
                End If
            End If

            lineNum = "2"
            If r Is Nothing Then
                errorMsg = "Unable to locate reservation"
                Return False
            End If

            lineNum = "3"
            ' Web notes replace the stored ones when the stored reservation has none or when the
            ' web note text is non-empty. Otherwise the stored notes stay.
            If r.Notes Is Nothing Then
                r.Notes = WebReservation.Notes
            Else
                If Not String.IsNullOrEmpty(WebReservation.Notes.Note) Then
                    r.Notes = WebReservation.Notes
                End If
            End If
            ' The typed name and email are captured before the guest is resolved, so they can be
            ' written into the notes if the generic fallback guest is used below.
            Dim gn As String = "unknown"
            If WebReservation.Guest IsNot Nothing Then
                gn = WebReservation.Guest.FirstName & " " & WebReservation.Guest.LastName & " " & WebReservation.Guest.Email
                ' The discount and membership ID go onto the guest object before the guest is
                ' saved or updated, so they are stored with the guest record.
                If Not String.IsNullOrEmpty(WebReservation.DiscountName) Then
                    WebReservation.Guest.Discount = WebReservation.DiscountName
                    WebReservation.Guest.DiscountMembershipID = WebReservation.MemberNumber
                End If
            End If
            lineNum = "4"
            ' Runs only when the stored reservation has no real guest. GuestExists returns an ID,
            ' and a value below 1 means no match, so a new guest is saved and given the returned
            ' ID. Otherwise the existing guest is updated and the returned guest is attached.
            If r.Guest Is Nothing Then
                ' The prefix is applied before the existence check, so a test booking is matched
                ' and saved under the prefixed last name.
                If WebReservation.TestMode Then
                    WebReservation.Guest.LastName = "Test - " & WebReservation.Guest.LastName
                End If
                lineNum = "5"
                gid = GuestManager.GuestExists(WebReservation.Guest)
                If gid < 1 Then
                    lineNum = "6"
                    gid = GuestManager.Save(WebReservation.Guest)
                    r.Guest = WebReservation.Guest
                    r.Guest.GuestID = gid
                    lineNum = "7"
                Else
                    r.Guest = GuestManager.UpdateGuestInfo(WebReservation.Guest, gid)
                    lineNum = "8"
                End If
                lineNum = "9"
            End If
            ' Both dates get today's date with no time part.
            r.DateMade = Now.Date
            r.WebTransDate = Now.Date
            lineNum = "10"
            ' Used only when no guest could be resolved. A shared placeholder guest is loaded by
            ' its fixed email, or built in memory if it does not exist, and the real name and
            ' email go into the notes.
            If r.Guest Is Nothing Then
                r.Guest = GuestManager.GetGuestByEmail("webreservation@email.com")
                lineNum = "11"
                If r.Guest Is Nothing Then
                    r.Guest = New Guest
                    r.Guest.FirstName = "Web"
                    r.Guest.LastName = "Reservation"
                    r.Guest.Phone = "(111) 111-1111"
                    r.Guest.Email = "webreservation@email.com"
                End If
                lineNum = "12"
                r.Notes.AddNote("Guest Name: " & gn)
            End If
            ' First save, flagged for attention. If it throws, a direct UPDATE stamps the row with
            ' an error note, a minimum WebTransDate and NeedsAttention, and processing carries on
            ' to the second save.
            Try
                lineNum = "13"
                r.AttentionRequired = 1
                ReservationManager.SaveReservation(r, True)
            Catch ex As Exception
                Dim sql As String = "Update ReservTbl set DateMade = #" & Now.Date.ToString & "#, WebTransDate = #" & Date.MinValue.ToString & "#, Notes = 'Web Reservation Error', NeedsAttention = 1 WHERE ResNum = " & r.ReservationNumber
                Dim tda As DB.Database.DataAccess = New DB.Database.DataAccess()
                tda.ExecuteNonQuery(sql)
            End Try
            lineNum = "14"
            If r.Guest Is Nothing Then lineNum = "16 Guest is nothing"
            If WebReservation.CampingUnit IsNot Nothing Then
                If r.Guest IsNot Nothing Then
                    lineNum = "15"
                    WebReservation.CampingUnit.GuestID = r.Guest.GuestID
                End If
            End If
            lineNum = "17"
            If WebReservation.Guest IsNot Nothing Then
                lineNum = "17 (GuestID:" & WebReservation.Guest.GuestID & ")"
            End If
            ' An existing unit for the web guest's ID is reused; otherwise the unit supplied with
            ' the web booking is attached.
            r.CampingUnit = CampingUnitManager.FindUnit(WebReservation.Guest.GuestID, WebReservation.CampingUnit)
            If r.CampingUnit Is Nothing Then r.CampingUnit = WebReservation.CampingUnit
            ' Second save. Logs, the camping unit and the payment are handled only when it
            ' succeeds; a failure returns False before any payment is recorded.
            If ReservationManager.SaveReservation(r, False) Then
                lineNum = "18"
                ' These values are copied back so the caller's ByRef object reflects what was
                ' stored.
                WebReservation.ReservationNumber = r.ReservationNumber
                WebReservation.CheckInDate = r.CheckInDate
                WebReservation.CheckOutDate = r.CheckOutDate
                Dim wrl As WebResLog = New WebResLog(WebReservation, WebReservation.WebResCharge)
                lineNum = "19"
                WebResLogManager.SaveItem(wrl)
                If WebReservation.CampingUnit IsNot Nothing Then
                    ' A failure to save the camping unit is swallowed so it cannot block the
                    ' payment steps that follow.
                    Try
                        CampingUnitManager.Save(WebReservation.CampingUnit, r.ReservationNumber, True)
                    Catch ex As Exception

                    End Try
                End If
                lineNum = "20"
                ' The creation entry is logged first, with the current balance as both amount and
                ' balance, and then the caller's log entry if one was given.
                ResLogManager.saveItem(New ResLog(r.ReservationNumber, "New Web Reservation created", r.Balance, r.Balance, "WebReservation"))
                If reslog IsNot Nothing Then
                    ResLogManager.saveItem(reslog)
                End If
                ' The payment is tied to the reservation and its group before it is saved, so its
                ' rows point at the stored reservation.
                Payment.ReservationNumber = r.ReservationNumber
                Payment.GroupResNum = r.GroupReservationNumber
                If PaymentManager.SavePayment(Payment) Then
                    ' Card data is stored only after the payment itself was saved, and only when
                    ' the caller asks for it.
                    If SaveCCData Then
                        Dim cc As CreditCard = CreateCreditCardData(Payment, r.Guest.GuestID)
                        CreditCardManager.SaveItem(cc)
                    End If
                    If Payment.SplitPay Then
                        SaveSplitPay(Payment, r)
                    End If

                    ' The surcharge raises the balance and the applied amount lowers it, and the
                    ' result is formatted to two decimals. For example, 100.00 + 3.00 - 103.00
                    ' gives 0.00.
                    r.Balance = Format(r.Balance + Payment.CCSurcharge - Payment.AmountApplied, "#0.00")
                    ResLogManager.saveItem(New ResLog(r.ReservationNumber, "New Web Reservation Payment", Payment.AmountApplied, r.Balance, "WebReservation"))
                    lineNum = "22"
                    ' Third save, which persists the new balance.
                    ReservationManager.SaveReservation(r, False)
                Else
                    ' The reservation is already stored at this point. The failure text, with
                    ' amount, currency, document number and transaction ID, goes into its notes,
                    ' the reservation is flagged, and False is returned.
                    errorMsg = "Unable to save payment information"
                    errorMsg = errorMsg & System.Environment.NewLine & "Details: $" & Payment.AmountApplied & ", " & Payment.CurrencyType & ":" & Payment.PayDocNumber & ", ID:" & Payment.XCTransID
                    r.Notes.AddNote(errorMsg)
                    lineNum = "23"
                    r.AttentionRequired = 1
                    ReservationManager.SaveReservation(r, False)
                    Return False
                End If
            Else
                errorMsg = "Unable to save reservation"
                Return False
            End If

            lineNum = "24"
            ' For a group (GroupName other than "N/A"), sibling rows still marked -1 become -2
            ' with a null WebTransDate. They then drop out of DeleteIncompleteReservations and
            ' become visible to GetNextGroupResByType.
            If r.GroupName <> "N/A" Then
                Dim sql As String = "Update ReservTbl Set DateMade = #" & Now.Date.ToString & "#, WebTransDate = Null, GuestID = -2 WHERE GroupResNum = " & r.GroupReservationNumber & " AND GuestID = -1"
                DatabaseManager.ExecuteActionQuery(sql)
            End If
            lineNum = "25"
            Return True
        Catch ex As Exception
            errorMsg = lineNum & ": " & ex.Message
            Try
                If r IsNot Nothing Then
                    r.Notes.AddNote(errorMsg)
                    r.AttentionRequired = 1
                    ReservationManager.SaveReservation(r, False)
                End If
            Catch exx As Exception

            End Try
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Splits payment.AmountApplied into a site row, one row per applicable tax, and one row for
    ''' debits. Debits are taken off first, and the rest is divided by one plus the summed tax rates
    ''' to get the pre-tax site amount. For example, 118.00 applied with 10.00 in debits and rates
    ''' 0.05 and 0.03 gives (108.00)/1.08 = 100.00 for the site, 5.00 and 3.00 in tax, and 10.00 for
    ''' debits.
    ''' </summary>
    Public Shared Function SaveSplitPay(payment As Credit, reservation As Reservation) As Boolean
        Dim dl As DebitList = DebitManager.GetDebitsByReservationNumber(reservation.ReservationNumber)
        Dim ta As Accounting = AccountingManager.GetItemByCWCategory(reservation.RentalSpace.SiteType)
        ' SystemTbl's Tax1, Tax2 and Tax3 columns hold the tax names, which are matched against
        ' each Tax.Name to find which slot a dated tax fills.
        Dim taxexempt As String = DatabaseManager.GetSingleStringValue("Select Tax1 FROM SystemTbl", "Tax1")
        Dim overnight As String = DatabaseManager.GetSingleStringValue("Select Tax2 FROM SystemTbl", "Tax2")
        Dim tslc As String = DatabaseManager.GetSingleStringValue("Select Tax3 FROM SystemTbl", "Tax3")
        Dim sp As SplitPay = New SplitPay

        Dim taxes As TaxList = CostManager.GetTaxes(payment.PayDate)
        Dim applyToStr As String = ""
        Dim tax1P, tax2P, tax3P As Single
        Dim totalTaxRate As Single = 0
        ' When no taxes exist for the payment date, NoTax is set to -1 on the passed reservation.
        ' This skips both the rate collection and the tax rows below.
        If taxes Is Nothing Then
            reservation.NoTax = -1
        End If
        If (reservation.NoTax <> -1) Then
            For Each tx As Tax In taxes
                ' A rate counts only when the site's matching Tax flag is 1. Select Case takes the
                ' first matching Case, so if two configured names are equal, only the earlier slot
                ' gets the rate.
                Select Case tx.Name
                    Case taxexempt
                        If reservation.RentalSpace.Tax1 = 1 Then
                            tax1P = tx.Rate
                            totalTaxRate += tx.Rate
                        End If
                    Case overnight
                        If reservation.RentalSpace.Tax2 = 1 Then
                            tax2P = tx.Rate
                            totalTaxRate += tx.Rate
                        End If
                    Case tslc
                        If reservation.RentalSpace.Tax3 = 1 Then
                            tax3P = tx.Rate
                            totalTaxRate += tx.Rate
                        End If
                End Select
            Next
        End If
        Dim debitTotal As Single = 0
        If dl IsNot Nothing Then
            For Each db As Debit In dl
                debitTotal += db.SubTotal
            Next
        End If

        ' With no applicable taxes the divisor is 1, so the site amount is just the payment minus
        ' debits; the formatted text is converted back to a Single.
        Dim sitePay As Single = Format((payment.AmountApplied - debitTotal) / (1 + totalTaxRate), "#.00")
        sp = New SplitPay
        sp.PaymentNumber = payment.PaymentNumber
        sp.ReservationNumber = reservation.ReservationNumber

        ' Campsites post to the "Camping" category; every other site type posts to a category
        ' named after the type.
        If reservation.RentalSpace.SiteType = "Campsite" Then
            ta = AccountingManager.GetItemByCWCategory("Camping")
            sp.ApplyTo = "Camping"
            sp.Amount = sitePay
            applyToStr &= "Camping, "
            sp.AccountingCategory = ta.AccountingCategory
            sp.Status = "Applied"
            SplitPayManager.SaveSplitPay(sp)
        Else
            ta = AccountingManager.GetItemByCWCategory(reservation.RentalSpace.SiteType)
            sp.ApplyTo = reservation.RentalSpace.SiteType
            sp.Amount = sitePay
            applyToStr &= reservation.RentalSpace.SiteType & ", "
            sp.AccountingCategory = ta.AccountingCategory
            sp.Status = "Applied"
            SplitPayManager.SaveSplitPay(sp)
        End If

        ' A tax row is written whenever the site flag is 1. If that tax's name was not found among
        ' the dated taxes, its rate stayed 0 and the row amount is 0.
        If reservation.NoTax <> -1 Then
            If reservation.RentalSpace.Tax1 = 1 Then
                sp = New SplitPay
                sp.PaymentNumber = payment.PaymentNumber
                sp.ReservationNumber = reservation.ReservationNumber
                ta = AccountingManager.GetItemByCWCategory("Tax1")
                sp.ApplyTo = "Tax1"
                sp.Amount = Format(sitePay * tax1P, "#.00")
                applyToStr &= "Tax1, "
                sp.AccountingCategory = ta.AccountingCategory
                sp.Status = "Applied"
                SplitPayManager.SaveSplitPay(sp)
            End If
            If reservation.RentalSpace.Tax2 = 1 Then
                sp = New SplitPay
                sp.PaymentNumber = payment.PaymentNumber
                sp.ReservationNumber = reservation.ReservationNumber
                ta = AccountingManager.GetItemByCWCategory("Tax2")
                sp.ApplyTo = "Tax2"
                sp.Amount = Format(sitePay * tax2P, "#.00")
                applyToStr &= "Tax2, "
                sp.AccountingCategory = ta.AccountingCategory
                sp.Status = "Applied"
                SplitPayManager.SaveSplitPay(sp)
            End If
            If reservation.RentalSpace.Tax3 = 1 Then
                sp = New SplitPay
                sp.PaymentNumber = payment.PaymentNumber
                sp.ReservationNumber = reservation.ReservationNumber
                ta = AccountingManager.GetItemByCWCategory("Tax3")
                sp.ApplyTo = "Tax3"
                sp.Amount = Format(sitePay * tax3P, "#.00")
                applyToStr &= "Tax3, "
                sp.AccountingCategory = ta.AccountingCategory
                sp.Status = "Applied"
                SplitPayManager.SaveSplitPay(sp)
            End If
        End If

        ' A debit row is written only when the summed debit subtotals are positive.
        If debitTotal > 0 Then
            sp = New SplitPay
            sp.ReservationNumber = reservation.ReservationNumber
            sp.PaymentNumber = payment.PaymentNumber
            sp.Amount = debitTotal
            ta = AccountingManager.GetItemByCWCategory("Misc. Additional")
            sp.AccountingCategory = ta.AccountingCategory
            sp.Status = "Applied"
            sp.ApplyTo = "Misc. Additional"
            applyToStr &= "Misc. Additional"
            SplitPayManager.SaveSplitPay(sp)
        End If
        If Not String.IsNullOrEmpty(applyToStr) Then
            ' Trailing commas and spaces are removed, so "Camping, Tax1, " becomes "Camping,
            ' Tax1".
            applyToStr = applyToStr.TrimEnd(", ".ToCharArray)
        End If
        payment.AppliedTo = applyToStr
        ' The payment is re-saved with its AppliedTo list. The method returns True
        ' unconditionally, and exceptions propagate to the caller, whose Catch in
        ' ConfirmWebReservation handles them.
        PaymentManager.EditPayment(payment)
        Return True
    End Function

    ''' <summary>
    ''' Writes one split row per camp charge, classified by rate code, all under payment number 1.
    ''' Debits are written as one "Misc. Additional" row whenever the debit list exists, even when
    ''' the total is 0. applyToString lists only the charge categories, and any exception makes the
    ''' method return False.
    ''' </summary>
    Public Shared Function SaveSplitPay2(ByVal reservation As WebReservation, ByRef applyToString As String) As Boolean
        Try
            Dim cl As CampChargeList = CampChargeManager.GetChargesByReservation(reservation.ReservationNumber)
            Dim dl As DebitList = DebitManager.GetDebitsByReservationNumber(reservation.ReservationNumber)
            Dim ta As Accounting = AccountingManager.GetItemByCWCategory(reservation.RentalSpace.SiteType)

            Dim taxexempt As String = DatabaseManager.GetSingleStringValue("Select Tax1 FROM SystemTbl", "Tax1")
            Dim overnight As String = DatabaseManager.GetSingleStringValue("Select Tax2 FROM SystemTbl", "Tax2")
            Dim tslc As String = DatabaseManager.GetSingleStringValue("Select Tax3 FROM SystemTbl", "Tax3")
            applyToString = ""
            If cl IsNot Nothing Then
                For Each cc As CampCharge In cl
                    Dim sp As SplitPay = New SplitPay
                    sp.ReservationNumber = reservation.ReservationNumber
                    sp.PaymentNumber = 1
                    sp.Amount = cc.Subtotal
                    ' A rate code equal to the configured tax name or to the literal slot name is
                    ' routed to that tax. Checks run Tax1, then Tax2, then Tax3, and anything else
                    ' goes to the site category.
                    If cc.RateCode = taxexempt Or cc.RateCode = "Tax1" Then
                        ta = AccountingManager.GetItemByCWCategory("Tax1")
                        sp.ApplyTo = "Tax1"
                        applyToString &= "Tax1, "
                    ElseIf cc.RateCode = overnight Or cc.RateCode = "Tax2" Then
                        ta = AccountingManager.GetItemByCWCategory("Tax2")
                        sp.ApplyTo = "Tax2"
                        applyToString &= "Tax2, "
                    ElseIf cc.RateCode = tslc Or cc.RateCode = "Tax3" Then
                        ta = AccountingManager.GetItemByCWCategory("Tax3")
                        sp.ApplyTo = "Tax3"
                        applyToString &= "Tax3, "
                    Else
                        If Not reservation.RentalSpace.SiteType = "Campsite" Then
                            ta = AccountingManager.GetItemByCWCategory(reservation.RentalSpace.SiteType)
                            sp.ApplyTo = reservation.RentalSpace.SiteType
                            applyToString &= reservation.RentalSpace.SiteType & ", "
                        Else
                            ta = AccountingManager.GetItemByCWCategory("Camping")
                            sp.ApplyTo = "Camping"
                            applyToString &= "Camping, "
                        End If
                    End If
                    sp.AccountingCategory = ta.AccountingCategory
                    sp.Status = "Applied"
                    SplitPayManager.SaveSplitPay(sp)
                Next
            End If
            ' The list is trimmed before the debit row is added, and debits never add to
            ' applyToString.
            If Not String.IsNullOrEmpty(applyToString) Then
                applyToString = applyToString.TrimEnd(", ".ToCharArray)
            End If

            Dim debitTotal As Single = 0
            If dl IsNot Nothing Then
                For Each db As Debit In dl
                    debitTotal += db.SubTotal
                Next
                Dim sp As SplitPay = New SplitPay
                sp.ReservationNumber = reservation.ReservationNumber
                sp.PaymentNumber = 1
                sp.Amount = debitTotal
                ta = AccountingManager.GetItemByCWCategory("Misc. Additional")
                sp.AccountingCategory = ta.AccountingCategory
                sp.Status = "Applied"
                sp.ApplyTo = "Misc. Additional"
                SplitPayManager.SaveSplitPay(sp)
            End If

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Builds a stored card record from the payment token. The display and number fields both hold
    ''' "XXXX" plus the token's last four characters, so the token must have at least four
    ''' characters.
    ''' </summary>
    Public Shared Function CreateCreditCardData(ByVal credit As Credit, ByVal guestID As Integer) As CreditCard
        Dim cc As CreditCard = New CreditCard
        Dim wc As Credit = credit
        cc.GuestID = guestID
        cc.XCToken = wc.XCToken
        ' The expiry is copied only when it reads as numeric; otherwise CCExpire keeps its
        ' default.
        If IsNumeric(wc.CCExpireDate) Then
            cc.CCExpire = wc.CCExpireDate
        End If
        cc.CCDisplay = "XXXX" & wc.XCToken.Substring(wc.XCToken.Length - 4, 4)
        cc.CCNumber = cc.CCDisplay.ToString
        ' The token's second character selects the card brand.
        cc.CCType = GetCreditCardType(credit.XCToken.Substring(1, 1))
        cc.Debit = credit.IsDebit
        If cc.Debit = 0 Then cc.Debit = 0
        ' A missing name is stored as "hidden", and a missing ProfileID is stored as an empty
        ' string.
        If wc.NameOnCard IsNot Nothing Then
            cc.Name = wc.NameOnCard
        Else
            cc.Name = "hidden"
        End If
        If wc.ProfileID IsNot Nothing Then
            cc.ProfileID = wc.ProfileID
        Else
            cc.ProfileID = ""
        End If
        wc = Nothing
        Return cc
    End Function
    ''' <summary>
    ''' Maps the character to a brand: 2 or 5 gives MASTERCARD, 3 AMEX, 4 VISA and 6 DISCOVER. Any
    ''' other value returns an empty string.
    ''' </summary>
    Private Shared Function GetCreditCardType(ByVal ID As String) As String
        Select Case ID
            Case 2, 5
                Return "MASTERCARD"
            Case 3
                Return "AMEX"
            Case 4
                Return "VISA"
            Case 6
                Return "DISCOVER"
            Case Else
                Return ""
        End Select
    End Function
    ''' <summary>
    ''' Removes every reservation in the group that has a positive ResNum and no payments, along
    ''' with its charges, debits and notes. Members that have payments are left in place.
    ''' </summary>
    Public Shared Sub DeleteGroupReservation(ByVal groupResNumber As Integer)
        Dim sql As String = "Select ResNum FROM ReservTbl WHERE GroupResNum = " & groupResNumber
        Dim dt As DataTable = DatabaseManager.GetTable(sql)
        If dt IsNot Nothing Then
            For Each dr As DataRow In dt.Rows
                If dr("ResNum") > 0 Then
                    If PaymentManager.GetPayments(dr("ResNum")) Is Nothing Then
                        sql = "Delete FROM CampChargesTbl WHERE ResNum = " & dr("ResNum")
                        DatabaseManager.ExecuteActionQuery(sql)
                        sql = "Delete FROM DebitsTbl WHERE ResNum = " & dr("ResNum")
                        DatabaseManager.ExecuteActionQuery(sql)
                        sql = "Delete FROM ReservTbl WHERE ResNum = " & dr("ResNum")
                        DatabaseManager.ExecuteActionQuery(sql)
                        sql = "Delete FROM ResNotesTbl WHERE ResNum = " & dr("ResNum")
                        DatabaseManager.ExecuteActionQuery(sql)

                    End If
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Text that does not parse as a Long returns False without a query. Only the parsed number is
    ''' placed in the SQL, and any matching row with a non-empty ResNum returns True.
    ''' </summary>
    Public Shared Function WebOrderNumberExists(ByVal wo As String) As Boolean
        Dim orderNumber As Long
        If Not Long.TryParse(wo, orderNumber) Then Return False
        Dim resNum As String = DatabaseManager.GetSingleStringValue("Select ResNum FROM ReservTbl WHERE WebOrderNumber = " & orderNumber, "ResNum")
        If Not String.IsNullOrEmpty(resNum) Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' -1 selects the time-based mode of the overload.
    ''' </summary>
    Public Shared Sub UnHoldExpiredGroupReservations()
        UnHoldExpiredGroupReservations(-1)
    End Sub
    ''' <summary>
    ''' With -1, every -3 row whose WebTransDate is more than 15 minutes old is released; for
    ''' example, at 10:30 rows stamped before 10:15 qualify. With an order number, all -3 rows of
    ''' that order are released regardless of age. Released rows become -2 with a null WebTransDate.
    ''' </summary>
    Public Shared Sub UnHoldExpiredGroupReservations(ByVal webOrderNumber As Integer)
        Dim expDate As Date = DateAdd("n", -15, Now)
        Dim sql As String = "Update ReservTbl Set GuestID = -2, WebTransDate = Null WHERE GuestID = -3 AND WebTransDate < #" & expDate.ToString & "#"
        If webOrderNumber <> -1 Then sql = "Update ReservTbl Set GuestID = -2, WebTransDate = Null WHERE GuestID = -3 AND WebOrderNumber = " & webOrderNumber
        DatabaseManager.ExecuteActionQuery(sql)
    End Sub
    Public Shared Sub DeleteIncompleteReservations()
        DeleteIncompleteReservations(-1)
    End Sub
    ''' <summary>
    ''' Any order number of 1 or less, not just -1, uses the 15-minute age test on -1 rows. A larger
    ''' number selects that order's -1 rows regardless of age.
    ''' </summary>
    Public Shared Sub DeleteIncompleteReservations(ByVal webOrderNumber As Integer)
        Dim expDate As Date = DateAdd("n", -15, Now)
        Dim sql As String = "Select ResNum FROM ReservTbl WHERE GuestID = -1 and WebTransDate < #" & expDate.ToString & "#"
        If webOrderNumber > 1 Then sql = "Select ResNum FROM ReservTbl WHERE GuestID = -1 and WebOrderNumber = " & webOrderNumber
        Dim dt As DataTable = DatabaseManager.GetTable(sql)
        For Each dr As DataRow In dt.Rows
            If dr("ResNum") > 0 Then
                ' Rows that have payments are skipped. For the others, charges, debits, logs and
                ' notes are deleted before the reservation row itself.
                If PaymentManager.GetPayments(dr("ResNum")) Is Nothing Then
                    sql = "Delete FROM CampChargesTbl WHERE ResNum = " & dr("ResNum")
                    DatabaseManager.ExecuteActionQuery(sql)
                    sql = "Delete FROM DebitsTbl WHERE ResNum = " & dr("ResNum")
                    DatabaseManager.ExecuteActionQuery(sql)
                    sql = "Delete FROM ResLogTbl WHERE ResNum = " & dr("ResNum")
                    DatabaseManager.ExecuteActionQuery(sql)
                    sql = "Delete FROM ResNotesTbl WHERE ResNum = " & dr("ResNum")
                    DatabaseManager.ExecuteActionQuery(sql)
                    sql = "Delete FROM ReservTbl WHERE ResNum = " & dr("ResNum")
                    DatabaseManager.ExecuteActionQuery(sql)
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Deletes nothing unless the number is positive and the reservation has no payments. The web
    ''' log rows are removed along with charges, debits, the reservation and notes.
    ''' </summary>
    Public Shared Sub DeleteReservation(ByVal reservationNumber As Integer)
        If reservationNumber > 0 Then
            If PaymentManager.GetPayments(reservationNumber) Is Nothing Then
                Dim sql As String = "Delete FROM CampChargesTbl WHERE ResNum = " & reservationNumber
                DatabaseManager.ExecuteActionQuery(sql)
                sql = "Delete FROM DebitsTbl WHERE ResNum = " & reservationNumber
                DatabaseManager.ExecuteActionQuery(sql)
                sql = "Delete FROM ReservTbl WHERE ResNum =  " & reservationNumber
                DatabaseManager.ExecuteActionQuery(sql)
                sql = "Delete FROM ResNotesTbl WHERE ResNum =  " & reservationNumber
                DatabaseManager.ExecuteActionQuery(sql)
                sql = "Delete FROM WebResLogTbl WHERE ResNum =  " & reservationNumber
                DatabaseManager.ExecuteActionQuery(sql)
            End If
        End If
    End Sub
    ''' <summary>
    ''' A ReservationNumber of -1 means a fresh number is drawn, and a GroupReservationNumber of -1
    ''' is set to that number, making the reservation its own group. Each failed Add resets the
    ''' number to -1 so the next pass draws a new one, with three attempts in total.
    ''' </summary>
    Public Shared Function CreateReservation(ByVal webReservation As WebReservation) As Boolean
        If ValidateReservation(webReservation) Then
            Dim msg As String = ""
            Dim trys As Integer
            Do
                If webReservation.ReservationNumber = -1 Then
                    webReservation.ReservationNumber = ReservationManager.GetNextReservationNumber()
                    If webReservation.GroupReservationNumber = -1 Then
                        webReservation.GroupReservationNumber = webReservation.ReservationNumber
                    End If
                End If
                If WebRes.DB.Gateway.WebReservationDB.Add(webReservation, msg) Then
                    Exit Do
                Else
                    trys += 1
                    If trys >= 3 Then
                        Return False
                    Else
                        ' Only the reservation number is reset; the group number keeps the value
                        ' set on the first pass.
                        webReservation.ReservationNumber = -1
                    End If
                End If
            Loop
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Returns True once Save has run without throwing.
    ''' </summary>
    Public Shared Function SaveReservation(ByVal webReservation As WebReservation) As Boolean
        If ValidateReservation(webReservation) Then
            Save(webReservation)
            Return True
        Else
            Return False
        End If
    End Function
    Private Shared Function ValidateReservation(ByVal reservation As WebReservation) As Boolean
        Return True
    End Function
#End Region
End Class
