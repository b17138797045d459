' Prices site reservations and checks the rules that govern them. GetCosts picks a calculator from
' the reservation's charge rate. The daily and weekly calculators load the site from SiteManager
' and clone it for each evaluation. They let ApplyRules adjust the base rate and the site's adders
' from comma-separated rule conditions, then turn the result into CostObject lines grouped by date
' range, followed by one line per enabled tax from GetTaxes. When the weekly calculator finds a
' leftover period with no weekly rate it returns Nothing, and GetCosts switches the reservation to
' Daily and reprices it. Separate entry points validate rate-period coverage, date rules, discount
' eligibility and deposit terms, all reading the same setup held in sysSetup.
Imports WebRes.BO.BusinessObjects
Imports WebRes.DB.Gateway
Imports WebRes.Util.Globals.ENUMS
Imports WebRes.Util.Globals

''' <summary>
''' Every member except GetChargeRate is Shared, so callers use the class through its name and all
''' calls share the one setup reference below.
''' </summary>
Public Class CostManager

    ''' <summary>
    ''' Loaded once by the shared initializer the first time the class is used. Every shared method
    ''' then reads weekend days, dynamic pricing, weekly pro-rate, weekly amperage and monthly
    ''' billing options from this same reference.
    ''' </summary>
    Private Shared sysSetup As SystemSetup = SystemSetupManager.GetSystemSetup

    ''' <summary>
    ''' Works out the first statement date for a long stay. With MonthlyDateOpt = 1 it aims for the
    ''' configured MonthlyBillDate day: in the check-in month when that day is still ahead,
    ''' otherwise in the following month, but never later than checkout. With any other option it is
    ''' one calendar month after check-in, or checkout when the stay ends sooner.
    ''' </summary>
    Private Shared Function FirstStatementDate(ByVal CheckIn As Date, ByVal Checkout As Date) As Date

        ' Example with MonthlyBillDate 15: a check-in on the 10th comes before the bill day, so
        ' the statement falls on the 15th of the check-in month.
        If sysSetup.MonthlyDateOpt = 1 And sysSetup.MonthlyBillDate > Day(CheckIn) Then
            Return Format(CStr(Month(CheckIn)) + "/" + sysSetup.MonthlyBillDate + "/" + CStr(Year(CheckIn)), "mm/dd/yyyy")
        ElseIf sysSetup.MonthlyDateOpt = 1 And sysSetup.MonthlyBillDate <= Day(CheckIn) Then
            Dim Mn As Integer
            ' December check-ins roll the month over to 1. The next test then sees 1 < 12 and
            ' moves the year forward, so a check-in on the 20th of December with bill day 15
            ' targets the 15th of January in the following year.
            If Month(CheckIn) + 1 = 13 Then
                Mn = "1"
            Else
                Mn = Month(CheckIn) + 1
            End If
            Dim yr As Integer
            If Val(Format(Mn, "#")) < Month(CheckIn) Then
                yr = Year(CheckIn) + 1
            Else
                yr = Year(CheckIn)
            End If
            ' A checkout earlier than the computed bill date ends the stay before any statement is
            ' due, so checkout itself is returned.
            If Format(Checkout, "#") < Format(Mn & "/" & sysSetup.MonthlyBillDate & "/" & yr, "#") Then
                Return Checkout
            Else
                Return CDate(Mn & "/" & sysSetup.MonthlyBillDate & "/" & yr)
            End If
        Else
            ' One month after check-in is compared with the day after checkout, so a stay that
            ' ends the night before the monthly anniversary still counts as a full month. Example:
            ' check-in 3/10 and checkout 4/9 give 4/10 <= 4/10, so 4/10 is returned; checkout 4/8
            ' gives 4/10 > 4/9, so 4/8 is returned.
            If DateAdd(DateInterval.Month, 1, CheckIn) <= DateAdd(DateInterval.Day, 1, Checkout) Then
                Return DateAdd("m", 1, CheckIn)
            Else
                Return Checkout
            End If
        End If
    End Function

    ''' <summary>
    ''' Builds a summary of a reservation for display. Guest, counts and dates are copied from the
    ''' reservation. The charge, debit and payment lists are fetched from their managers by
    ''' reservation number, so the summary reflects stored records rather than anything computed by
    ''' GetCosts.
    ''' </summary>
    Public Shared Function GetCostSummary(ByVal Reservation As WebRes.BO.BusinessObjects.Reservation, ByVal includeNotes As Boolean) As CostSummary
        Dim summary As New CostSummary
        With summary
            .Guest = Reservation.Guest
            .ReservationNumber = Reservation.ReservationNumber
            .CheckInDate = Reservation.CheckInDate.ToShortDateString
            .CheckOutDate = Reservation.CheckOutDate.ToShortDateString
            .Charges = CampChargeManager.GetChargesByReservation(Reservation.ReservationNumber)
            .Debits = DebitManager.GetDebitsByReservationNumber(Reservation.ReservationNumber)
            .Credits = PaymentManager.GetPayments(Reservation.ReservationNumber)
            .Adults = Reservation.Adults
            .Children = Reservation.Children
            .FreeChildren = Reservation.FreeChildren
            .Pets = Reservation.Pets
            ' Site type and unit type joined by a hyphen; for example, site type RV with unit type
            ' Cabin gives 'RV-Cabin'.
            .SpaceType = Reservation.RentalSpace.SiteType & "-" & Reservation.RentalSpace.UnitType
            .Status = Reservation.ReservationStatus
            .NeedsAttention = Reservation.AttentionRequired
            ' Notes default to an empty string, so callers get a non-null value when notes are
            ' excluded or the reservation has none.
            .Notes = ""
            ' Rig details are filled only when a camping unit is attached. Otherwise those fields
            ' keep whatever defaults CostSummary gives them.
            If Reservation.CampingUnit IsNot Nothing Then
                .RigAmps = CStr(Reservation.CampingUnit.Amps)
                .RigType = Reservation.CampingUnit.UnitType
                .RigLength = Reservation.CampingUnit.UnitLength
                .RigWidth = Reservation.CampingUnit.UnitWidth
            End If

        End With

        ' Notes are included only on request and only when a Notes object exists; its Note text
        ' then replaces the empty default.
        If includeNotes Then
            If Reservation.Notes IsNot Nothing Then summary.Notes = Reservation.Notes.Note
        End If

        Return summary

    End Function

    ''' <summary>
    ''' Totals the stored site charges for a reservation, counting only charge rows whose Rate is
    ''' above zero. The SUM query without grouping yields one aggregate row, so the loop returns on
    ''' its first pass. With IncludeXPerson the full subtotal is returned; otherwise the extra adult
    ''' and extra child sums are taken off. Example: subtotal 300, extra adults 20 and extra
    ''' children 10 give 300 with IncludeXPerson and 270 without.
    ''' </summary>
    Public Shared Function GetSiteCostByReservation(ByVal reservationNumber As Integer, ByVal IncludeXPerson As Boolean) As Single
        Dim SQL As String = "SELECT SUM(ExtraAdultCharge) as xAdult, SUM(ExtraChildCharge) as xChild, SUM(SubTotal) as campCharge FROM CampChargesTbl Where ResNum = " & reservationNumber & " AND Rate > 0"
        Dim dtCharges As DataTable = DatabaseManager.GetTable(SQL)
        Dim xAdult As Integer
        Dim xChild As Integer
        If dtCharges IsNot Nothing Then
            For Each row As DataRow In dtCharges.Rows
                ' SUM over no matching rows yields DBNull, which is how a reservation with no
                ' positive-rate charges comes back as 0.
                If IsDBNull(row("CampCharge")) Then
                    Return 0
                End If
                If IncludeXPerson Then
                    Return CSng(row("CampCharge"))
                Else
                    ' Either extra-person sum can be null on its own, so each is treated as 0
                    ' before the subtraction.
                    If IsDBNull(row("xAdult")) Then
                        xAdult = 0
                    Else
                        xAdult = CInt(row("xAdult"))
                    End If
                    If IsDBNull(row("xChild")) Then
                        xChild = 0
                    Else
                        xChild = CInt(row("xChild"))
                    End If
                    Return row("CampCharge") - xAdult - xChild
                End If
            Next
        End If
        ' Reached when the query produced no table.
        Return 0
    End Function

    ''' <summary>
    ''' Confirms that both ends of a stay fall inside a Standard rate period for the site type: the
    ''' check-in date and the last night, the day before checkout. A gap at either end raises a
    ''' ValidationException with the NoRatePeriods message; on success nothing is returned. Example:
    ''' in 7/1 and out 7/8 check 7/1 and 7/7, so a period ending 7/7 is enough.
    ''' </summary>
    Public Shared Sub ValidateRatePeriods(ByVal inDate As String, ByVal outDate As String, ByVal siteType As String)
        Dim SQL As String
        Dim blnValid As Boolean
        Dim checkDate As String
        Dim dt As DataTable

        ' The checkout night is not billed, so the last date that needs coverage is checkout minus
        ' one day.
        checkDate = CStr(DateAdd("d", -1, DateValue(outDate)))
        Dim sysDate As String = Format(Now, "short date")
        ' Dates are embedded between # delimiters, so any # already in inDate is stripped first.
        ' Single quotes in the site type are doubled so the value stays inside its string literal.
        SQL = "Select [RPID] FROM RatePeriods WHERE ([Start] <= #" & Replace(inDate, "#", "") & "# and [End] >= #" & Replace(inDate, "#", "") & "#) and [ResType] = '" & Replace(siteType, "'", "''") & "' AND [RateType] = 'Standard'"
        dt = DatabaseManager.GetTable(SQL)
        ' A missing table is treated the same as finding no matching period.
        If dt IsNot Nothing Then
            If dt.Rows.Count = 0 Then
                blnValid = False
            Else
                blnValid = True
            End If
        Else
            blnValid = False
        End If
        ' The last-night query runs only when check-in is covered, so a failure on check-in skips
        ' the second lookup.
        If blnValid Then
            SQL = "Select [RPID] FROM RatePeriods WHERE ([Start] <= #" & checkDate & "# and [End] >= #" & checkDate & "#) and [ResType] = '" & Replace(siteType, "'", "''") & "' AND [RateType] = 'Standard'"
            dt = DatabaseManager.GetTable(SQL)
            If dt IsNot Nothing Then
                If dt.Rows.Count = 0 Then
                    blnValid = False
                Else
                    blnValid = True
                End If
            Else
                blnValid = False
            End If
        End If
        ' One exception covers both ends; the message does not say which date lacked a period.
        If Not blnValid Then
            Throw New ValidationException(Vocab.Validation.Reservation.NoRatePeriods)
        End If
    End Sub

    ''' <summary>
    ''' Entry point for pricing a reservation. Maintenance holds get a single zero-cost line;
    ''' everything else is routed by ChargeRate. The reservation is ByRef because the weekly path
    ''' may change its ChargeRate to Daily. The calculators also replace its RentalSpace with a
    ''' freshly loaded site, so the caller sees both changes afterwards.
    ''' </summary>
    Public Shared Function GetCosts(ByRef reservation As BO.BusinessObjects.WebReservation, ByVal taxSite As Boolean, ByVal billToReservationNumber As Integer) As BO.BusinessObjects.CostObjectList

        If reservation.Maintenance = 1 Then
            Return FillMaintGridData(reservation.ReservationNumber, reservation.RentalSpace.SiteNumber, reservation.CheckInDate, reservation.CheckOutDate)
        Else
            ' -1 means the stay bills to itself. Any other value puts that reservation's number on
            ' every cost line as the billing reservation.
            If billToReservationNumber = -1 Then billToReservationNumber = reservation.ReservationNumber
            Select Case reservation.ChargeRate
                Case ChargeRate.Daily               'Daily
                    Return GetDailyCost(reservation, taxSite, billToReservationNumber)
                Case ChargeRate.Weekly               'Weekly
                    ' GetWeeklyCost returns Nothing when a leftover period has no weekly rate. The
                    ' reservation is then switched to Daily, a change the caller keeps, and the
                    ' whole stay is repriced night by night.
                    Dim weeklyList As BO.BusinessObjects.CostObjectList = GetWeeklyCost(reservation, taxSite, billToReservationNumber)
                    If weeklyList Is Nothing Then
                        reservation.ChargeRate = ChargeRate.Daily
                        Return GetDailyCost(reservation, taxSite, billToReservationNumber)
                    Else
                        Return weeklyList
                    End If
                Case ChargeRate.Monthly               'Monthly
                    Return GetMonthlyCost(reservation, taxSite, billToReservationNumber)
                Case ChargeRate.Seasonal               'Seasonal
                    Return GetSeasonalCost(reservation)
                Case ChargeRate.Annual               'Annual
                    Return GetAnnualCost(reservation, taxSite, billToReservationNumber)
                Case ChargeRate.RateCode               'Rate Code
                    Return GetRateCodeCost(reservation)
                ' Charge rates outside the listed cases produce no cost list, so callers must
                ' handle Nothing.
                Case Else
                    Return Nothing
            End Select
        End If

    End Function

    ''' <summary>
    ''' Produces the single line used for maintenance blocks. It has one day, zero site and
    ''' extra-person cost, the code 'Maintenance', and the in and out dates shown only as an MM/dd
    ''' range label. StartDate is the current time rather than the check-in date.
    ''' </summary>
    Private Shared Function FillMaintGridData(ByVal ResNumber As Long, ByVal SiteNumber As String, ByVal InDate As DateTime, ByVal OutDate As DateTime) As BO.BusinessObjects.CostObjectList
        Dim costList As New BO.BusinessObjects.CostObjectList
        Dim DateRange As String = Format(InDate, "MM/dd") & " - " & Format(OutDate, "MM/dd")
        Dim DayCost As Single = 0.0
        Dim costObj As BO.BusinessObjects.CostObject

        With costList
            Dim maintObject As New BO.BusinessObjects.CostObject
            maintObject.ID = 1
            maintObject.StartDate = Now
            maintObject.BillingReservationNumber = ResNumber
            maintObject.SiteNumber = SiteNumber
            maintObject.DateRange = DateRange
            maintObject.DayCount = 1
            maintObject.SiteCost = DayCost
            maintObject.LastCode = "Maintenance"
            maintObject.ExtraAdults = 0
            maintObject.ExtraAdultCost = 0.0
            maintObject.ExtraChildren = 0
            maintObject.ExtraChildrenCost = 0.0
            maintObject.DayCost = DayCost
            costObj = maintObject
            ' Len of a Long gives its storage size rather than its digit count, so this condition
            ' holds for any value and the reservation number is always copied.
            If Len(ResNumber) > 0 Then costObj.ReservationNumber = ResNumber
            .Add(costObj)
        End With
        Return costList
    End Function

    ''' <summary>
    ''' Maps a stay type name to a ChargeRate, ignoring case. Unrecognised names fall through to
    ''' Daily rather than raising an error, so a misspelt 'weeky' prices as daily.
    ''' </summary>
    Public Function GetChargeRate(ByVal stayType As String) As ChargeRate
        Select Case stayType.ToLower
            Case "daily"
                Return ChargeRate.Daily
            Case "weekly"
                Return ChargeRate.Weekly
            Case "monthly"
                Return ChargeRate.Monthly
            Case "seasonal"
                Return ChargeRate.Seasonal
            Case "annual"
                Return ChargeRate.Annual
            Case "ratecode"
                Return ChargeRate.RateCode
        End Select
        Return ChargeRate.Daily
    End Function

    ''' <summary>
    ''' Applies one rule action to a rate. Percentage actions scale the rate and round it to two
    ''' decimals: '+' raises it and any other operator lowers it. Fixed actions add for '+' and
    ''' subtract for '-'; for any other operator the amount replaces the rate outright.
    ''' </summary>
    Private Shared Function AdjustRate(ByVal currentRate As Single, ByVal Action As RuleAction) As Single
        Dim modifiedRate As Single = currentRate
        If Action.IsPercentage Then
            If Action.ModOperator = "+" Then
                ' Example: rate 40 with a +10 percent action gives 40 * 1.10 = 44.00, and the same
                ' action with '-' gives 36.00. Format returns a string, which is converted back to
                ' Single on assignment.
                modifiedRate = Format(currentRate * (1 + (Action.Amount / 100)), "#0.00")
            Else
                modifiedRate = Format(currentRate * (1 - (Action.Amount / 100)), "#0.00")
            End If
        Else
            If Action.ModOperator = "+" Then
                modifiedRate += Action.Amount
            ElseIf Action.ModOperator = "-" Then
                modifiedRate -= Action.Amount
            Else
                ' Example: an action with operator '=' and amount 35 turns any rate into 35, which
                ' is how a rule sets a flat price.
                modifiedRate = Action.Amount
            End If
        End If

        Return modifiedRate

    End Function

    ''' <summary>
    ''' Reports whether discounts may be applied to this reservation. With date rate rules enabled,
    ''' it runs ApplyRules in discount-check mode, which returns False as soon as a matching rule
    ''' carries a NoDiscounts action. When rules are disabled, not loaded or empty, the answer is
    ''' True.
    ''' </summary>
    Public Shared Function DiscountAllowed(ByVal sitecost As Single, ByVal reservation As WebReservation) As Boolean
        Try
            If SystemDataManager.GetItem("EnableDateRateRules").Data = 1 Then
                Dim rulesList As RuleList = RulesManager.GetRateRules
                ' A null rule list allows discounts rather than failing.
                If rulesList Is Nothing Then Return True
                If rulesList.Count > 0 Then
                    ' Rules are evaluated as of check-in, as day 1 of the stay, with the stay
                    ' length plus one and no rate period. Because no period is passed, rules tied
                    ' to a particular rate period are not filtered out by period here.
                    Return ApplyRules(sitecost, reservation, reservation.CheckInDate, rulesList, Nothing, reservation.StayLength + 1, reservation.TotalGuests, "", 1, True)
                End If
            End If
        Catch ex As Exception
            ' Any failure is rethrown as a new Exception that carries only the original message
            ' after the 'Discount check error: ' prefix.
            Throw New Exception("Discount check error: " & ex.Message)
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Pricing overload. It runs the same evaluation with isDiscountCheck False, so matching
    ''' actions adjust the rate and the site's adders instead of vetoing discounts.
    ''' </summary>
    Private Shared Function ApplyRules(ByRef sitecost As Single, ByRef targetReservation As WebReservation, ByVal EvalDate As Date, ByVal rulesList As RuleList, ByVal RatePeriod As RatePeriod, ByVal Staylength As Integer, ByVal TotalPeople As Integer, ByVal rateType As String, ByVal DayOfStay As Integer) As Boolean

        Return ApplyRules(sitecost, targetReservation, EvalDate, rulesList, RatePeriod, Staylength, TotalPeople, rateType, DayOfStay, False)
    End Function

    ''' <summary>
    ''' Checks the 'Date' type rules against a reservation and reports the first stay restriction it
    ''' breaks. Each rule is filtered first by whether its rate period overlaps the stay, then by
    ''' its comma-separated conditions; Dateresult = True means the rule does not apply. For a rule
    ''' that applies, MinStay, MaxStay, CheckInDays and CheckOutDays actions are enforced, and the
    ''' first violation sets ErrorMessage and returns False.
    ''' </summary>
    Public Shared Function ApplyDateRules(ByVal Reservation As Reservation, ByRef ErrorMessage As String) As Boolean
        Dim Dateresult As Boolean
        Dim rulesList As WebRes.BO.BusinessObjects.RuleList = RulesManager.GetRateRulesByType("Date")
        Dim dates As String()
        Dim ConditionArray As String()
        Dim siteType As String
        Dim tempString As String
        Dim ruleConditions As String = ""
        Dim ConditionPos As Integer

        ' With no rule list there is nothing to enforce, so the reservation passes.
        If rulesList Is Nothing Then Return True

        For Each Rule As BO.BusinessObjects.Rule In rulesList
            If Rule.Enabled Then Dateresult = False
            ' A rule tied to a rate period applies only when the stay overlaps that period.
            ' Example: with a period 6/1-6/30, a stay 6/28-7/3 overlaps and the conditions are
            ' checked; a stay 7/2-7/5 starts after the period ends, so the rule is skipped.
            If Rule.RatePeriod IsNot Nothing Then
                If CDate(Reservation.CheckOutDate) < Rule.RatePeriod.StartDate Or CDate(Reservation.CheckInDate) > Rule.RatePeriod.EndDate Then
                    Dateresult = True
                Else
                    Dateresult = False
                End If
            End If

            If Not Dateresult Then
                ' Conditions are 'Key=value' pairs separated by commas, and all of them must hold.
                ' The first one that fails sets Dateresult True and leaves the loop. Keys not
                ' listed below are ignored.
                ConditionArray = Rule.RuleConditions.Split(",")
                For Each Condition As String In ConditionArray
                    Condition = Condition.Trim
                    'Get site type
                    If Condition.Split("=")(0) = "Type" Then
                        siteType = Condition.Split("=")(1)
                        If siteType = Reservation.RentalSpace.SiteType Then
                            Dateresult = False
                        Else
                            Dateresult = True
                            Exit For
                        End If
                    ElseIf Condition.Split("=")(0) = "SubType" Then
                        ' SubType values are separated by '|', and the condition holds when any
                        ' one of them equals the site's unit type; for example,
                        ' 'SubType=Cabin|Yurt' accepts either unit type.
                        dates = Split(Condition.Split("=")(1), "|")
                        Dateresult = True
                        For Each subtype As String In dates
                            If subtype = Reservation.RentalSpace.UnitType Then
                                Dateresult = False
                                Exit For
                            End If
                        Next
                        If Dateresult Then
                            Exit For
                        End If
                    ElseIf Condition.Split("=")(0) = "Site" Then
                        ' Site matches a single site number exactly; there is no list form.
                        If Reservation.RentalSpace.SiteNumber = Condition.Split("=")(1) Then
                            Dateresult = False
                        Else
                            Dateresult = True
                            Exit For
                        End If
                    ElseIf Condition.Split("=")(0) = "DRDayIs" Then
                        'Returns false if the date range contains the passed day
                        'Returns true if it does not
                        Dim thisdate As DateTime = Reservation.CheckInDate
                        ' DRDayIs lists day abbreviations separated by '/', for example
                        ' 'DRDayIs=Fri/Sat'. It holds when any listed day falls on a night of the
                        ' stay.
                        dates = Condition.Split("=")(1).Split("/")
                        Dim daycollection As New List(Of String)
                        Dim i As Integer = 0
                        'For each day between the checkin and checkout dates, get the shortform of the day of the week (Ex: Tue, Wed, Fri)
                        While thisdate < Reservation.CheckOutDate
                            ' At most eight nights are collected. That already covers every day of
                            ' the week, so longer stays gain nothing from further iterations.
                            If i > 7 Then
                                Exit While
                            End If
                            ' Invariant culture gives English three-letter names such as Mon and
                            ' Tue. The rule text must use those spellings with the same case,
                            ' because List.Contains compares exactly.
                            daycollection.Add(thisdate.ToString("ddd", Globalization.CultureInfo.InvariantCulture))
                            thisdate = DateAdd(DateInterval.Day, 1, thisdate)
                            i += 1
                        End While
                        Dateresult = True
                        For Each dayName As String In dates
                            'If the daycollection contains the day that was sent in the condition, set dateResult to false
                            If daycollection.Contains(dayName) Then
                                Dateresult = False
                                Exit For
                            End If
                        Next
                        If Dateresult Then
                            Exit For
                        End If
                    ElseIf Condition.Split("=")(0) = "StayHasHoliday" Then
                        ' Holds when any night of the stay, from check-in to the day before
                        ' checkout, appears in the holidays table.
                        If StayDuringHoliday(Reservation.CheckInDate, Reservation.CheckOutDate) Then
                            Dateresult = False
                        Else
                            Dateresult = True
                            Exit For
                        End If
                    ElseIf Condition.Split("=")(0) = "BookingDate" Then
                        tempString = ""
                        ' ConditionStartPos searches from character 10 for the comparison operator
                        ' and returns the index where the date text starts. The Select below uses
                        ' the operator it reports.
                        ConditionPos = ConditionStartPos(10, Condition, tempString)
                        ruleConditions = Condition.Substring(ConditionPos)
                        ' Compares the date the reservation was made with the rule's date. For
                        ' example, '=' requires DateMade to equal the parsed date exactly, time
                        ' included.
                        Select Case tempString
                            Case "="
                                If Reservation.DateMade = CDate(ruleConditions) Then
                                    Dateresult = False
                                Else
                                    Dateresult = True
                                End If
                            Case ">="
                                If Reservation.DateMade >= CDate(ruleConditions) Then
                                    Dateresult = False
                                Else
                                    Dateresult = True
                                End If
                            Case "<="
                                If Reservation.DateMade <= CDate(ruleConditions) Then
                                    Dateresult = False
                                Else
                                    Dateresult = True
                                End If
                            Case ">"
                                If Reservation.DateMade > CDate(ruleConditions) Then
                                    Dateresult = False
                                Else
                                    Dateresult = True
                                End If
                            Case "<"
                                If Reservation.DateMade < CDate(ruleConditions) Then
                                    Dateresult = False
                                Else
                                    Dateresult = True
                                End If
                        End Select
                        If Dateresult Then Exit For
                    End If
                Next
                ' Actions are comma-separated 'Name=value' items inside each RuleAction's text.
                ' Because commas separate actions, a day list must use another separator, for
                ' example 'CheckInDays=Fri|Sat'.
                If Not Dateresult Then
                    For Each act As BO.BusinessObjects.RuleAction In Rule.RuleActions
                        Dim acts As String() = act.RuleText.Split(",")
                        For Each a As String In acts
                            If a.Contains("MinStay") Then
                                ' Example: 'MinStay=3' against a 2-night stay fails and names the
                                ' rule in the message. The first broken restriction across all
                                ' rules ends the check.
                                Dim minStay As Integer = a.Split("=")(1)
                                If Reservation.StayLength < minStay Then
                                    ErrorMessage = "A minimum stay of " & minStay & " days rule is in effect for this reservation as set by the rule named '" & Rule.Name & "'"
                                    Return False
                                End If
                            ElseIf a.Contains("MaxStay") Then
                                Dim maxStay As Integer = a.Split("=")(1)
                                If Reservation.StayLength > maxStay Then
                                    ErrorMessage = "A maximum stay of " & maxStay & " days rule is in effect for this reservation as set by the rule named '" & Rule.Name & "'"
                                    Return False
                                End If
                            ElseIf a.Contains("CheckInDays") Then
                                Dim allowedCheckInDays As String = (a.Split("=")(1))
                                ' The check-in day is formatted as the current culture's
                                ' abbreviated day name and searched for, ignoring case, inside the
                                ' allowed list, so 'fri|sat' accepts a Friday check-in in an
                                ' English culture.
                                If (Not allowedCheckInDays.ToLower.Contains(Format(Reservation.CheckInDate, "ddd").ToLower)) Then
                                    ErrorMessage = "This reservation is requesting to check in on a day that is not allowed by the rule named '" & Rule.Name & "'"
                                    Return False
                                End If
                            ElseIf a.Contains("CheckOutDays") Then
                                Dim allowedCheckOutDays As String = (a.Split("=")(1))
                                If (Not allowedCheckOutDays.ToLower.Contains(Format(Reservation.CheckOutDate, "ddd").ToLower)) Then
                                    ErrorMessage = "This reservation is requesting to check out on a day that is not allowed by the rule named '" & Rule.Name & "'"
                                    Return False
                                End If
                            End If
                        Next
                    Next
                End If
            End If
        Next
        ' Reached when every rule was skipped or its restrictions were satisfied; ErrorMessage is
        ' left untouched.
        Return True
    End Function

    ''' <summary>
    ''' Core rule engine used by pricing and by the discount check. Each enabled rule is tested
    ''' against the stay, the evaluation date, stay length, head count and day of stay. When every
    ''' condition holds, its actions either veto discounts (discount mode) or adjust sitecost and
    ''' the reservation's RentalSpace adders. Rules run in list order and their adjustments
    ''' compound. RentalSpace is changed in place, so callers reclone the base site before each
    ''' call.
    ''' </summary>
    Private Shared Function ApplyRules(ByRef sitecost As Single, ByRef targetReservation As WebReservation, ByVal EvalDate As Date, _
                                       ByVal rulesList As RuleList, ByVal RatePeriod As RatePeriod, ByVal Staylength As Integer, _
                                       ByVal TotalPeople As Integer, ByVal rateType As String, ByVal DayOfStay As Integer, ByVal isDiscountCheck As Boolean) As Boolean

        ' Kept so that a failure partway through leaves the caller's rate as it was on entry.
        Dim originalSiteCost As Single = sitecost
        Try
            For Each currentRule As Rule In rulesList
                ' True means 'this rule does not apply'. Both branches below assign it before it
                ' is read.
                Dim conditionString As Boolean
                If currentRule.Enabled Then
                    ' When both the rule and the caller name a rate period, the rule applies only
                    ' if the IDs match. A rule or call without a period skips this filter.
                    If currentRule.RatePeriod IsNot Nothing AndAlso RatePeriod IsNot Nothing AndAlso currentRule.RatePeriod.ID <> RatePeriod.ID Then
                        conditionString = True
                    Else
                        conditionString = False
                        Dim conditionArray As String() = currentRule.RuleConditions.Split(",")
                        For Each condition As String In conditionArray
                            condition = condition.Trim
                            'Get site type
                            If condition.Split("=")(0) = "Type" Then
                                ' Type, SubType and Site follow the same exact-match rules as in
                                ' ApplyDateRules.
                                Dim siteType As String = condition.Split("=")(1)
                                If siteType = targetReservation.RentalSpace.SiteType Then
                                    conditionString = False
                                Else
                                    conditionString = True
                                    Exit For
                                End If
                            ElseIf condition.Split("=")(0) = "SubType" Then
                                Dim subTypes As String() = Split(condition.Split("=")(1), "|")
                                conditionString = True
                                For Each subtype As String In subTypes
                                    If subtype = targetReservation.RentalSpace.UnitType Then
                                        conditionString = False
                                        Exit For
                                    End If
                                Next
                                If conditionString Then
                                    Exit For
                                End If
                            ElseIf condition.Split("=")(0) = "Site" Then
                                If targetReservation.RentalSpace.SiteNumber = condition.Split("=")(1) Then
                                    conditionString = False
                                Else
                                    conditionString = True
                                    Exit For
                                End If
                            ElseIf condition.StartsWith("StayLength") Then
                                ' StayLength compares the stay length argument using the operator
                                ' ConditionStartPos finds. Example: 'StayLength>=7' yields
                                ' operator '>=' and value '7', so a 7-night stay matches, while a
                                ' 6-night stay ends the scan with the rule not applying.
                                Dim tempString As String = ""
                                ' Text with no operator comes back as position 0 with '>'
                                ' reported. CInt then fails on the whole condition text, and the
                                ' catch below abandons every remaining rule.
                                Dim conditionPos As Integer = ConditionStartPos(10, condition, tempString)
                                Dim ruleConditions As String = condition.Substring(conditionPos)
                                conditionString = True
                                Select Case tempString
                                    Case "="
                                        If Staylength = CInt(ruleConditions) Then
                                            conditionString = False
                                        Else
                                            conditionString = True
                                        End If
                                    Case ">"
                                        If Staylength > CInt(ruleConditions) Then
                                            conditionString = False
                                        Else
                                            conditionString = True
                                        End If
                                    Case "<"
                                        If Staylength < CInt(ruleConditions) Then
                                            conditionString = False
                                        Else
                                            conditionString = True
                                        End If
                                    Case ">="
                                        If Staylength >= CInt(ruleConditions) Then
                                            conditionString = False
                                        Else
                                            conditionString = True
                                        End If
                                    Case "<="
                                        If Staylength <= CInt(ruleConditions) Then
                                            conditionString = False
                                        Else
                                            conditionString = True
                                        End If
                                End Select
                                If conditionString Then
                                    Exit For
                                End If
                            ElseIf condition.StartsWith("TotalPeople") Then
                                ' Same pattern for TotalPeople, compared with the head count the
                                ' caller passes; every call in this class passes
                                ' reservation.TotalGuests.
                                Dim tempString As String = ""
                                Dim conditionPos As Integer = ConditionStartPos(10, condition, tempString)
                                Dim ruleConditions As String = condition.Substring(conditionPos)
                                conditionString = True
                                Select Case tempString
                                    Case "="
                                        If TotalPeople = CInt(ruleConditions) Then
                                            conditionString = False
                                        Else
                                            conditionString = True
                                        End If
                                    Case ">"
                                        If TotalPeople > CInt(ruleConditions) Then
                                            conditionString = False
                                        Else
                                            conditionString = True
                                        End If
                                    Case "<"
                                        If TotalPeople < CInt(ruleConditions) Then
                                            conditionString = False
                                        Else
                                            conditionString = True
                                        End If
                                    Case ">="
                                        If TotalPeople >= CInt(ruleConditions) Then
                                            conditionString = False
                                        Else
                                            conditionString = True
                                        End If
                                    Case "<="
                                        If TotalPeople <= CInt(ruleConditions) Then
                                            conditionString = False
                                        Else
                                            conditionString = True
                                        End If
                                End Select
                                If conditionString Then
                                    Exit For
                                End If
                            ElseIf condition.Split("=")(0) = "RigHas" Then
                                ' RigHas recognises '2nd AC' (SecondAC = 1) and '50 Amps' or '50
                                ' Amp' (Amps = 50). Any other feature name leaves the flag True,
                                ' so the rule does not apply. A reservation without a camping unit
                                ' throws here, and the catch returns False.
                                Dim hasFeature As String = condition.Split("=")(1)
                                conditionString = True
                                If hasFeature = "2nd AC" Then
                                    If targetReservation.CampingUnit.SecondAC = 1 Then
                                        conditionString = False
                                    End If
                                ElseIf hasFeature = "50 Amps" Or hasFeature = "50 Amp" Then
                                    If targetReservation.CampingUnit.Amps = 50 Then
                                        conditionString = False
                                    End If
                                End If
                                If conditionString Then
                                    Exit For
                                End If
                            ElseIf condition.Split("=")(0) = "CheckInDayIs" Then
                                Dim comparisonDays As String = condition.Split("=")(1)
                                ' CheckInDayIs and DayIs both test the evaluation date, which is
                                ' not always check-in. The first three letters of the English
                                ' DayOfWeek name (for example 'Sat' for Saturday) must appear in
                                ' the value. GetDailyCost passes each night as EvalDate, so in
                                ' daily pricing either key acts per night.
                                If comparisonDays.Contains(EvalDate.DayOfWeek.ToString.Substring(0, 3)) Then
                                    conditionString = False
                                Else
                                    conditionString = True
                                    Exit For
                                End If
                            ElseIf condition.Split("=")(0) = "DayIs" Then
                                Dim comparisonDays As String = condition.Split("=")(1)
                                If comparisonDays.Contains(EvalDate.DayOfWeek.ToString.Substring(0, 3)) Then
                                    conditionString = False
                                Else
                                    conditionString = True
                                    Exit For
                                End If
                            ElseIf condition.Split("=")(0) = "Current Date" Then
                                Dim comparisonDate As String = condition.Split("=")(1)
                            ElseIf condition.Split("=")(0) = "StayHasHoliday" Then
                                ' Walks every date from check-in through the checkout date itself
                                ' and tests holiday IDs 0 and 1; StayDuringHoliday, by contrast,
                                ' stops the night before checkout. A hit sets the flag False, and
                                ' Exit For leaves the whole condition loop, so conditions listed
                                ' after StayHasHoliday are not evaluated once a holiday is found.
                                Dim thisDate As DateTime = targetReservation.CheckInDate
                                Do While thisDate <= targetReservation.CheckOutDate
                                    If IsHoliday(thisDate, 0) Then
                                        conditionString = False
                                        Exit For
                                    ElseIf IsHoliday(thisDate, 1) Then
                                        conditionString = False
                                        Exit For
                                    Else
                                        conditionString = True
                                    End If
                                    thisDate = thisDate.AddDays(1)
                                Loop
                            ElseIf Left(condition, 9) = "DayOfStay" Then
                                Dim tempString As String = ""
                                Dim conditionPos As Integer = ConditionStartPos(9, condition, tempString)
                                Dim ruleConditions As String = condition.Substring(conditionPos)
                                conditionString = True
                                Select Case tempString
                                    Case "="
                                        If DayOfStay = CInt(ruleConditions) Then
                                            conditionString = False
                                        Else
                                            conditionString = True
                                        End If
                                    Case ">"
                                        If DayOfStay > CInt(ruleConditions) Then
                                            conditionString = False
                                        Else
                                            conditionString = True
                                        End If
                                    Case "<"
                                        If DayOfStay < CInt(ruleConditions) Then
                                            conditionString = False
                                        Else
                                            conditionString = True
                                        End If
                                    Case ">="
                                        If DayOfStay >= CInt(ruleConditions) Then
                                            conditionString = False
                                        Else
                                            conditionString = True
                                        End If
                                    Case "<="
                                        If DayOfStay <= CInt(ruleConditions) Then
                                            conditionString = False
                                        Else
                                            conditionString = True
                                        End If
                                End Select
                                If conditionString Then
                                    Exit For
                                End If
                            End If
                        Next
                    End If
                    ' Every recognised condition held, so the rule's actions take effect. A rule
                    ' whose conditions contain no recognised key therefore applies to everything.
                    If Not conditionString Then                              'If the Condition evaluated to True then
                        If isDiscountCheck Then
                            For Each act As RuleAction In currentRule.RuleActions
                                ' In discount mode, the first matching rule with a NoDiscounts
                                ' action decides the answer, and all other actions are ignored.
                                If act.RuleText.Contains("NoDiscounts") Then
                                    Return False
                                End If
                            Next
                        Else
                            For Each act As RuleAction In currentRule.RuleActions
                                ' Actions whose RateType equals the caller's rate type
                                ' ('DailyRate' or 'WeeklyRate' in this class) change the base
                                ' rate. The named adder types change the matching field on the
                                ' cloned RentalSpace, and GetDailyCost reads those fields after
                                ' this call for the same night's extra-person, pet, weekend,
                                ' amperage and holiday charges.
                                If act.RateType = rateType Then
                                    sitecost = AdjustRate(sitecost, act)
                                ElseIf act.RateType = "ExtraAdult" Then
                                    targetReservation.RentalSpace.xAdult = AdjustRate(targetReservation.RentalSpace.xAdult, act)
                                ElseIf act.RateType = "ExtraChild" Then
                                    targetReservation.RentalSpace.xChild = AdjustRate(targetReservation.RentalSpace.xChild, act)
                                ElseIf act.RateType = "Pets" Then
                                    targetReservation.RentalSpace.PetRate = AdjustRate(targetReservation.RentalSpace.PetRate, act)
                                ElseIf act.RateType = "Weekend" Then
                                    targetReservation.RentalSpace.WEAdder = AdjustRate(targetReservation.RentalSpace.WEAdder, act)
                                ElseIf act.RateType = "50Amp" Then
                                    targetReservation.RentalSpace.AmpAdder50 = AdjustRate(targetReservation.RentalSpace.AmpAdder50, act)
                                ElseIf act.RateType = "Hol/Event1" Then
                                    targetReservation.RentalSpace.HolAdder = AdjustRate(targetReservation.RentalSpace.HolAdder, act)
                                ElseIf act.RateType = "Hol/Event2" Then
                                    targetReservation.RentalSpace.HolAdder2 = AdjustRate(targetReservation.RentalSpace.HolAdder2, act)
                                End If
                            Next
                        End If
                    End If
                End If
            Next
            ' Discount mode never touches the rate, so it returns without rounding.
            If isDiscountCheck Then Return True

            ' Rounds the final compounded rate to cents. Example: 40 after a +10% action and then
            ' a fixed -3 gives 41.00.
            sitecost = Format(sitecost, "#0.00")
            Return True
        Catch ex As Exception
            ' Only the rate is restored. RentalSpace adders changed by earlier actions keep their
            ' new values, which is another reason callers start each evaluation from a fresh
            ' clone.
            sitecost = originalSiteCost
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets deposit terms from deposit rules. Conditions work as in ApplyRules, but against the
    ''' reservation's own StayLength and TotalGuests, with no rate-period filter and no DayOfStay
    ''' key. Each matching rule's 'Deposit=...' action overwrites the ByRef outputs, so the last
    ''' matching rule wins, and the outputs are untouched when nothing matches. False is returned
    ''' only on an exception, possibly after some outputs were already set.
    ''' </summary>
    Public Shared Function ApplyDepositRules(ByRef Method As Integer, ByRef Amount As Single, ByRef Percentage As Single, ByRef Nights As Integer, ByRef reservation As WebReservation, ByVal EvalDate As Date, ByVal rulesList As RuleList) As Boolean
        Try
            For Each depositRule As Rule In rulesList
                If depositRule.Enabled Then
                    Dim conditionString As Boolean = False
                    Dim conditionArray As String() = depositRule.RuleConditions.Split(",")
                    For Each condition As String In conditionArray
                        condition = condition.Trim
                        'Get site type
                        If condition.Split("=")(0) = "Type" Then
                            Dim siteType As String = condition.Split("=")(1)
                            If siteType = reservation.RentalSpace.SiteType Then
                                conditionString = False
                            Else
                                conditionString = True
                                Exit For
                            End If
                        ElseIf condition.Split("=")(0) = "SubType" Then
                            Dim subTypes As String() = Split(condition.Split("=")(1), "|")
                            conditionString = True
                            For Each subtype As String In subTypes
                                If subtype = reservation.RentalSpace.UnitType Then
                                    conditionString = False
                                    Exit For
                                End If
                            Next
                            If conditionString Then
                                Exit For
                            End If
                        ElseIf condition.Split("=")(0) = "Site" Then
                            If reservation.RentalSpace.SiteNumber = condition.Split("=")(1) Then
                                conditionString = False
                            Else
                                conditionString = True
                                Exit For
                            End If
                        ElseIf condition.StartsWith("StayLength") Then
                            ' Stay length here comes from the reservation itself rather than from
                            ' a count supplied by the caller.
                            Dim tempString As String = ""
                            Dim conditionPos As Integer = ConditionStartPos(10, condition, tempString)
                            Dim ruleConditions As String = condition.Substring(conditionPos)
                            conditionString = True
                            Select Case tempString
                                Case "="
                                    If reservation.StayLength = CInt(ruleConditions) Then
                                        conditionString = False
                                    Else
                                        conditionString = True
                                    End If
                                Case ">"
                                    If reservation.StayLength > CInt(ruleConditions) Then
                                        conditionString = False
                                    Else
                                        conditionString = True
                                    End If
                                Case "<"
                                    If reservation.StayLength < CInt(ruleConditions) Then
                                        conditionString = False
                                    Else
                                        conditionString = True
                                    End If
                                Case ">="
                                    If reservation.StayLength >= CInt(ruleConditions) Then
                                        conditionString = False
                                    Else
                                        conditionString = True
                                    End If
                                Case "<="
                                    If reservation.StayLength <= CInt(ruleConditions) Then
                                        conditionString = False
                                    Else
                                        conditionString = True
                                    End If
                            End Select
                            If conditionString Then
                                Exit For
                            End If
                        ElseIf condition.StartsWith("TotalPeople") Then
                            Dim tempString As String = ""
                            Dim conditionPos As Integer = ConditionStartPos(10, condition, tempString)
                            Dim ruleConditions As String = condition.Substring(conditionPos)
                            conditionString = True
                            Select Case tempString
                                Case "="
                                    If reservation.TotalGuests = CInt(ruleConditions) Then
                                        conditionString = False
                                    Else
                                        conditionString = True
                                    End If
                                Case ">"
                                    If reservation.TotalGuests > CInt(ruleConditions) Then
                                        conditionString = False
                                    Else
                                        conditionString = True
                                    End If
                                Case "<"
                                    If reservation.TotalGuests < CInt(ruleConditions) Then
                                        conditionString = False
                                    Else
                                        conditionString = True
                                    End If
                                Case ">="
                                    If reservation.TotalGuests >= CInt(ruleConditions) Then
                                        conditionString = False
                                    Else
                                        conditionString = True
                                    End If
                                Case "<="
                                    If reservation.TotalGuests <= CInt(ruleConditions) Then
                                        conditionString = False
                                    Else
                                        conditionString = True
                                    End If
                            End Select
                            If conditionString Then
                                Exit For
                            End If
                        ElseIf condition.Split("=")(0) = "RigHas" Then
                            ' Needs a camping unit. Without one the exception is caught and False
                            ' is returned for the whole call.
                            Dim hasFeature As String = condition.Split("=")(1)
                            conditionString = True
                            If hasFeature = "2nd AC" Then
                                If reservation.CampingUnit.SecondAC = 1 Then
                                    conditionString = False
                                End If
                            ElseIf hasFeature = "50 Amps" Or hasFeature = "50 Amp" Then
                                If reservation.CampingUnit.Amps = 50 Then
                                    conditionString = False
                                End If
                            End If
                            If conditionString Then
                                Exit For
                            End If
                        ElseIf condition.Split("=")(0) = "CheckInDayIs" Then
                            ' EvalDate is the date the caller supplies, tested by its English
                            ' three-letter day name as in ApplyRules.
                            Dim comparisonDays As String = condition.Split("=")(1)
                            If comparisonDays.Contains(EvalDate.DayOfWeek.ToString.Substring(0, 3)) Then
                                conditionString = False
                            Else
                                conditionString = True
                                Exit For
                            End If
                        ElseIf condition.Split("=")(0) = "DayIs" Then
                            Dim comparisonDays As String = condition.Split("=")(1)
                            If comparisonDays.Contains(EvalDate.DayOfWeek.ToString.Substring(0, 3)) Then
                                conditionString = False
                            Else
                                conditionString = True
                                Exit For
                            End If
                        ElseIf condition.Split("=")(0) = "Current Date" Then
                            Dim comparisonDate As String = condition.Split("=")(1)
                        ElseIf condition.Split("=")(0) = "StayHasHoliday" Then
                            ' As in ApplyRules, the walk includes the checkout date, and a holiday
                            ' ends the condition scan with the rule applying.
                            Dim thisDate As DateTime = reservation.CheckInDate
                            Do While thisDate <= reservation.CheckOutDate
                                If IsHoliday(thisDate, 0) Then
                                    conditionString = False
                                    Exit For
                                ElseIf IsHoliday(thisDate, 1) Then
                                    conditionString = False
                                    Exit For
                                Else
                                    conditionString = True
                                End If
                                thisDate = thisDate.AddDays(1)
                            Loop
                        End If
                    Next
                    If Not conditionString Then         'If the conditionString evaluated to True then
                        For Each act As BO.BusinessObjects.RuleAction In depositRule.RuleActions
                            ' Only actions whose text starts with 'Deposit' matter; the part after
                            ' '=' chooses the method code.
                            If act.RuleText.StartsWith("Deposit") Then
                                Dim depositType As String = act.RuleText.Split("=".ToCharArray)(1)
                                ' Method codes: 5 means pay in full (Percentage 100), 4 means a
                                ' nights deposit with Nights 1 or 2, 0 means a fixed amount and 3
                                ' means a percentage. The named forms are tested first, so text
                                ' containing 'Pay In Full' wins over any suffix.
                                If depositType.Contains("Pay In Full") Then
                                    Method = 5
                                    Percentage = 100.0
                                ElseIf depositType.Contains("1 Night") Then
                                    Method = 4
                                    Nights = 1
                                ElseIf depositType.Contains("2 Nights") Then
                                    Method = 4
                                    Nights = 2
                                Else
                                    ' A trailing '$' or '%' marks the value, which is trimmed and
                                    ' converted. 'Deposit=50$' gives Method 0 and Amount 50;
                                    ' 'Deposit=25%' gives Method 3 and Percentage 25. A value with
                                    ' neither suffix leaves the outputs unchanged.
                                    If depositType.EndsWith("$") Then
                                        Method = 0
                                        Amount = act.RuleText.Split("=".ToCharArray)(1).Trim("$".ToCharArray)
                                    ElseIf depositType.EndsWith("%") Then
                                        Method = 3
                                        Percentage = act.RuleText.Split("=".ToCharArray)(1).Trim("%".ToCharArray)
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
            Next

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Locates the comparison operator in a rule condition and reports it through [Operator]. The
    ''' return value serves as a zero-based Substring start for the value. For two-character
    ''' operators it is the 1-based InStr position plus one; for one-character operators it is the
    ''' 1-based position itself. Either way it lands just past the operator. Example:
    ''' 'StayLength&gt;=7' finds '&gt;=' at 11 and returns 12, giving Substring(12) = '7';
    ''' 'StayLength&lt;5' returns 11, giving '5'.
    ''' </summary>
    Private Shared Function ConditionStartPos(ByVal startpos As Integer, ByVal searchString As String, ByRef [Operator] As String) As Integer
        ' Two-character operators are tried first so that '>=' and '<=' are not read as '=', '>'
        ' or '<'.
        [Operator] = ">="
        Dim tempPos As Integer = InStr(startpos, searchString, [Operator])
        If tempPos > 0 Then
            Return tempPos + 1
        Else
            [Operator] = "<="
            tempPos = InStr(startpos, searchString, [Operator])
            If tempPos > 0 Then
                Return tempPos + 1
            Else
                [Operator] = "="
                tempPos = InStr(startpos, searchString, [Operator])
                If tempPos > 0 Then
                    Return tempPos
                Else
                    [Operator] = "<"
                    tempPos = InStr(startpos, searchString, [Operator])
                    If tempPos > 0 Then
                        Return tempPos
                    Else
                        [Operator] = ">"
                        tempPos = InStr(startpos, searchString, [Operator])
                        If tempPos > 0 Then
                            Return tempPos
                        Else
                            ' No operator found: the result is 0 with [Operator] left as '>', so
                            ' the caller's Substring(0) yields the whole condition text.
                            Return tempPos
                        End If

                    End If
                End If
            End If
        End If


    End Function

    ''' <summary>
    ''' Prices a stay night by night and merges consecutive nights with the same label and rate into
    ''' one CostObject. For each night it reclones the base site and looks up the daily rate for
    ''' that night's rate period. Rules then adjust it, amperage, holiday or weekend adders and
    ''' dynamic pricing are added, and 6th or 7th free nights are marked. A label or rate change
    ''' closes the running group. After the loop, one line per enabled tax is charged on the
    ''' accumulated total.
    ''' </summary>
    Private Shared Function GetDailyCost(ByVal reservation As WebReservation, ByVal taxSite As Boolean, ByVal billToReservationNumber As Integer) As CostObjectList
        Dim rpl As RatePeriodList
        Dim x As Integer
        Dim noFreeTax As Boolean
        Dim xAdults As Integer
        Dim xAdultCost As Single
        Dim xChildren As Integer
        Dim xChildrenCost As Single
        Dim WeekendDate As Date
        Dim DayCount As Integer
        Dim dayOfStay As Integer
        Dim ratePeriodId As Integer
        Dim ratePeriodChange As Single
        Dim tempCount As String
        Dim tempRange As String = ""
        Dim chargeLabel As String = "Daily"
        Dim ruleChargeRate As String = ""
        Dim ruleChargeAdjust As Single = 0.0
        Dim AddToCost As Single
        Dim tempOcc As Integer
        Dim costObject1 As CostObject
        Dim costObject2 As CostObject
        Dim costObject3 As CostObject
        Dim cnt As Integer
        Dim costList As CostObjectList
        Dim DateRange As String = ""
        Dim sitecost As Single = 0.0
        Dim HaveRule As Boolean
        Dim dynamicPricingRecords As DataTable
        'Get the appropriate site rate
        Dim baseSite As Site = SiteManager.GetSite(reservation.RentalSpace.SiteNumber, reservation.RentalSpace.SiteType)
        ' Rule actions then act on a copy, and baseSite stays available to reclone for each night.
        reservation.RentalSpace = DirectCast(baseSite.Clone, Site)
        ' Marks the reservation object itself as Daily, so callers holding it see the rate
        ' actually used.
        reservation.ChargeRate = ChargeRate.Daily
        'Fill rate period array

        rpl = RatePeriodManager.GetRatePeriods(reservation)

        ' Dynamic pricing rows for this site type, and for any subtype list containing the unit
        ' type, are loaded once in ascending Occupancy order and reused for every night.
        If sysSetup.DynamicPricing Then
            Dim SQL As String = "Select * FROM DynamicPricingTbl WHERE ApplyToType = '" & Replace(reservation.RentalSpace.SiteType, "'", "''") & "' AND ApplyToSubType Like '%" & Replace(reservation.RentalSpace.UnitType, "'", "''") & "%' ORDER BY Occupancy Asc"
            dynamicPricingRecords = DatabaseManager.GetTable(SQL)
        End If

        ' Weekend labelling of the first night depends on this flag, so it is set only when
        ' weekend days are configured.
        If sysSetup.WeekendDays <> "" Then noFreeTax = True   'Weekends are indicated, so remove any applicable free tax days

        costList = New CostObjectList
        'Calculate costs per day
        x = DateDiff(DateInterval.Day, reservation.CheckInDate, reservation.CheckOutDate) - 1
        'Set current occupancy
        If reservation.RentalSpace.StdOccupChild = 0 Then
            ' Shared-allowance mode (StdOccupChild = 0): only the party beyond StandardOccupancy
            ' is charged. If adults alone exceed it, the excess adults and all children are
            ' extras; otherwise only the overflow counts, as extra children. Example with
            ' occupancy 4: 5 adults and 2 children give 1 extra adult and 2 extra children, and 2
            ' adults with 3 children give 1 extra child. A party within the allowance leaves all
            ' extras at 0.
            If reservation.Adults + reservation.Children > reservation.RentalSpace.StandardOccupancy Then       'Children have standard occupancy values
                If reservation.Adults > reservation.RentalSpace.StandardOccupancy Then          'All Adults are extra adults
                    xAdults = reservation.Adults - reservation.RentalSpace.StandardOccupancy       'Calculate extra adults
                    xAdultCost = reservation.RentalSpace.xAdult
                    xChildren = reservation.Children
                    xChildrenCost = reservation.RentalSpace.xChild
                Else                                                                                  'All adults are standard
                    xAdults = 0
                    xAdultCost = 0.0
                    xChildren = (reservation.Adults + reservation.Children) - reservation.RentalSpace.StandardOccupancy      'Calculate extra children
                    If xChildren < 0 Then xChildren = 0
                    xChildrenCost = reservation.RentalSpace.xChild
                End If
            End If
        Else                                                                                    'Children have a unique occupancy value
            'Determine extra adults
            tempOcc = reservation.RentalSpace.StandardOccupancy - reservation.RentalSpace.StdOccupChild              '4 - 2 = 2 
            If reservation.Adults > tempOcc Then                               'This unit/site type has two children occupancy settings. The standard occupancy less the children occupancy sets
                ' Separate-allowance mode: adults get StandardOccupancy minus StdOccupChild places
                ' and children get StdOccupChild places. Example with 4 and 2: 3 adults and 3
                ' children give 1 extra adult and 1 extra child.
                xAdults = reservation.Adults - tempOcc
                xAdultCost = reservation.RentalSpace.xAdult
            Else
                xAdults = 0
                xAdultCost = 0.0
            End If
            If reservation.Children > reservation.RentalSpace.StdOccupChild Then          'Children have a unique occupancy value 
                xChildren = reservation.Children - reservation.RentalSpace.StdOccupChild
                If xChildren < 0 Then xChildren = 0
                xChildrenCost = reservation.RentalSpace.xChild
            Else                                                                          'Children are within the alotted standard occupancy
                xChildren = 0
                xChildrenCost = 0.0
            End If
        End If

        WeekendDate = reservation.CheckInDate
        DayCount = 1                         'Set day count variable
        dayOfStay = 1
        ' The first night's rate period seeds the change detection below. rpl holds one period per
        ' night, indexed from 0, and must have an entry for every night of the stay.
        ratePeriodId = rpl(0).ID
        DateRange = Format(WeekendDate, "MM/dd")         'Date range is this date through X day later if consective days at the same rate
        costList = New CostObjectList
        ' The EnableDateRateRules setting is read once. Rules are loaded only when it is 1, and
        ' the same list is reused for every night under the same check.
        Dim taxFreeWithDRA As Integer = SystemDataManager.GetItem("EnableDateRateRules").Data

        Dim dateAdjustedRules As RuleList
        If taxFreeWithDRA = 1 Then dateAdjustedRules = RulesManager.GetRateRules

        ' x is the number of nights minus one, so i walks each night from check-in. When a night's
        ' label or rate differs from the running one, the loop steps i, the date and the count
        ' back one night and writes the line for the group ending on the previous night. The Next
        ' then revisits the changed night as the first of a new group. On the last night with no
        ' change, the group is closed including that night.
        For i As Integer = 0 To x
            reservation.RentalSpace = DirectCast(baseSite.Clone, Site)
            Dim otherChargesApplied As Boolean = False
            ' Base daily rate for this night's site and rate period, before rules and adders.
            sitecost = SiteManager.GetChargeRate(ChargeRate.Daily, reservation.RentalSpace.SiteNumber, reservation.RentalSpace.SiteType, rpl(i).ID)

            'Modify the sitecost if a day rate rule is in effect.
            If taxFreeWithDRA = 1 Then
                If dateAdjustedRules.Count > 0 Then
                    ' Rules see this night's date, its rate period, the total nights (x + 1), the
                    ' guest count and the running day of stay. Actions typed 'DailyRate' change
                    ' sitecost; the others change this night's fresh RentalSpace clone.
                    ApplyRules(sitecost, reservation, WeekendDate, dateAdjustedRules, rpl(i), x + 1, reservation.TotalGuests, "DailyRate", dayOfStay)
                End If
            End If
            ' Amperage adders are chosen from the rig's amps, and ruleChargeRate becomes a suffix
            ' on the line code, such as 'Daily-50Amp'. The values carry over between nights.
            ' Errors here are swallowed, so absent rig details only drop the adder.
            Try
                If reservation.CampingUnit IsNot Nothing Then
                    If reservation.CampingUnit.Amps = 30 Then
                        If reservation.RentalSpace.AmpAdder30 > 0.0 Then
                            ruleChargeRate = "-30Amp"
                            ruleChargeAdjust = reservation.RentalSpace.AmpAdder30
                        End If
                    ElseIf reservation.CampingUnit.Amps = 50 Then
                        If reservation.RentalSpace.AmpAdder50 > 0.0 Then
                            ruleChargeRate = "-50Amp"
                            ruleChargeAdjust = reservation.RentalSpace.AmpAdder50
                        End If
                    End If
                End If
            Catch ex As Exception
            End Try

            ' First night: pick the label that opens the first group. The priority is
            ' Holiday/Event (holiday ID 0), then Holiday/Event2 (ID 1), then Weekend (only when
            ' weekend days are configured), else Daily. Both chargeLabel and tempRange receive it,
            ' so the first night never looks like a change.
            If i = 0 Then
                HaveRule = False
                If reservation.RentalSpace.HolAdder > 0.0 Or reservation.RentalSpace.HolAdder2 > 0.0 Or reservation.RentalSpace.WEAdder > 0.0 Then
                    If reservation.RentalSpace.HolAdder <> 0.0 Then
                        If IsHoliday(WeekendDate, 0) Then
                            chargeLabel = "Holiday/Event"
                            tempRange = "Holiday/Event"
                            otherChargesApplied = True
                        End If
                    End If
                    If Not otherChargesApplied And reservation.RentalSpace.HolAdder2 <> 0.0 Then
                        If IsHoliday(WeekendDate, 1) Then
                            chargeLabel = "Holiday/Event2"
                            tempRange = "Holiday/Event2"
                            otherChargesApplied = True
                        End If
                    End If
                    If Not otherChargesApplied And noFreeTax And IsWeekend(WeekendDate) Then
                        chargeLabel = "Weekend"
                        tempRange = "Weekend"
                        otherChargesApplied = True
                    End If
                    If Not otherChargesApplied Then
                        chargeLabel = "Daily"
                        tempRange = "Daily"
                    End If
                Else                                                        'No Holidays or Weekends are set up.
                    chargeLabel = "Daily"
                    tempRange = "Daily"
                End If
            Else                                                          'If i counter indicates we are not on the first day
                tempRange = "Daily"
                ' A new rate period sets 'NewDaily', which differs from any running label and so
                ' closes the group even when the rate is unchanged. It is turned back into 'Daily'
                ' when the group is written.
                If ratePeriodId <> rpl(i).ID Then
                    tempRange = "NewDaily"
                    ratePeriodId = rpl(i).ID
                End If
                ' Holiday adders are checked before the weekend one, and a holiday night skips the
                ' weekend test through otherChargesApplied.
                If reservation.RentalSpace.HolAdder > 0.0 Or reservation.RentalSpace.HolAdder2 > 0.0 And Not HaveRule Then     'Check for weekend (Holiday rate) and holiday rates
                    If IsHoliday(WeekendDate, 0) And reservation.RentalSpace.HolAdder <> 0.0 Then
                        tempRange = "Holiday/Event"
                        otherChargesApplied = True
                    End If
                    If Not otherChargesApplied And IsHoliday(WeekendDate, 1) And reservation.RentalSpace.HolAdder2 <> 0.0 Then
                        tempRange = "Holiday/Event2"
                        otherChargesApplied = True
                    End If
                End If
                If Not otherChargesApplied And reservation.RentalSpace.WEAdder > 0.0 And Not HaveRule Then    'Check for regular weekend rate from rateplan setup.
                    If IsWeekend(WeekendDate) Then
                        tempRange = "Weekend"
                    End If
                End If
                ' Free-night markers override the other labels: nights 6, 12, 18 and so on when
                ' the period has SixthDayFree, and nights 7, 14 and so on for SeventhDayFree, with
                ' the seventh-day test winning when both apply. Example: a 7-night stay with
                ' SeventhDayFree labels the last night '7th Free'.
                If rpl(i).SixthDayFree And (i + 1) Mod 6 = 0 Then       'Check for 6th day free
                    tempRange = "6th Free"
                End If
                If rpl(i).SeventhDayFree And (i + 1) Mod 7 = 0 Then       'Check for 7th day free
                    tempRange = "7th Free"
                End If
            End If
            If i = -1 Then i = 0

            'Set current occupancy
            If reservation.RentalSpace.StdOccupChild = 0 Then
                ' Occupancy is recomputed each night because this night's clone may carry
                ' extra-person rates changed by this night's rules.
                If reservation.Adults + reservation.Children > reservation.RentalSpace.StdOccupChild Then       'Children have standard occupancy values
                    If reservation.Adults > reservation.RentalSpace.StandardOccupancy Then          'All Adults are extra adults
                        xAdults = reservation.Adults - reservation.RentalSpace.StandardOccupancy       'Calculate extra adults
                        xAdultCost = reservation.RentalSpace.xAdult
                        xChildren = reservation.Children
                        xChildrenCost = reservation.RentalSpace.xChild
                    Else                                                                                  'All adults are standard
                        xAdults = 0
                        xAdultCost = 0.0
                        xChildren = (reservation.Adults + reservation.Children) - reservation.RentalSpace.StandardOccupancy      'Calculate extra children
                        If xChildren < 0 Then xChildren = 0
                        xChildrenCost = reservation.RentalSpace.xChild
                    End If
                End If
            Else                                                                                    'Children have a unique occupancy value
                'Determine extra adults
                tempOcc = reservation.RentalSpace.StandardOccupancy - reservation.RentalSpace.StdOccupChild              '4 - 2 = 2 
                If reservation.Adults > tempOcc Then                               'This unit/site type has two children occupancy settings. The standard occupancy less the children occupancy sets
                    xAdults = reservation.Adults - tempOcc
                    xAdultCost = reservation.RentalSpace.xAdult
                Else
                    xAdults = 0
                    xAdultCost = 0.0
                End If
                If reservation.Children > reservation.RentalSpace.StdOccupChild Then          'Children have a unique occupancy value 
                    xChildren = reservation.Children - reservation.RentalSpace.StdOccupChild
                    If xChildren < 0 Then xChildren = 0
                    xChildrenCost = reservation.RentalSpace.xChild
                Else                                                                          'Children are within the alotted standard occupancy
                    xChildren = 0
                    xChildrenCost = 0.0
                End If
            End If

            'Add amperage charge
            sitecost = sitecost + ruleChargeAdjust

            ' Holiday adders apply only to holiday-labelled nights and the weekend adder only to
            ' weekend nights; each uses the clone's value after rules ran.
            If tempRange = "Holiday/Event" Then
                sitecost += reservation.RentalSpace.HolAdder
            ElseIf tempRange = "Holiday/Event2" Then
                sitecost += reservation.RentalSpace.HolAdder2
            End If

            If tempRange = "Weekend" Then
                sitecost += reservation.RentalSpace.WEAdder
            End If

            ' Dynamic pricing may raise the rate based on current occupancy of this site type. It
            ' runs after all adders, so percentage increases scale them too.
            If sysSetup.DynamicPricing Then
                If dynamicPricingRecords.Rows.Count > 0 Then
                    sitecost = GetDynamicPricing(sitecost, reservation.RentalSpace.SiteType, reservation.RentalSpace.UnitType, WeekendDate, dynamicPricingRecords, ratePeriodId)
                End If
            End If

            ' The first night's final rate becomes the running group rate.
            If i = 0 Then
                ratePeriodChange = sitecost
            End If

            ' A free night whose label already matches the running label takes this night's rate
            ' as the group rate, so it does not split the group on a rate difference.
            If tempRange = chargeLabel And (tempRange = "6th Free" Or tempRange = "7th Free") Then
                ratePeriodChange = sitecost
            End If

            ' Closes the running group when the label or rate changes, or on the last night.
            ' Example, Thu at 30 then Fri with a weekend adder of 10: on Fri the rate differs, so
            ' the loop steps back to Thu, writes 'Daily' for one night at 30 and starts 'Weekend'
            ' at 40. It then revisits Fri, which as the last night is written as 'Weekend' for one
            ' night at 40.
            If tempRange <> chargeLabel Or ratePeriodChange <> sitecost Or i = x Then      'Site charges have changed use this new charge

                ' Unless this is the last night and nothing changed, step back one night. The
                ' written line then ends on the previous night, and the For loop re-enters this
                ' night.
                If i <> x Or (i = x And (tempRange <> chargeLabel Or ratePeriodChange <> sitecost)) Then
                    i = i - 1                                                                   'Adjust for days that have the same cost (Gives the first day of a different charge)
                    WeekendDate = DateAdd("d", -1, WeekendDate)
                    DayCount = DayCount - 1
                    If tempRange = "NewDaily" Then tempRange = "Daily"
                Else                                                          'Last day of stay, just add the cost for this day instead of checking for daily change
                    ratePeriodChange = sitecost
                End If
                cnt = cnt + 1
                ' A one-night group shows a single MM/dd; longer groups show 'first - last'.
                If DateRange = Format(WeekendDate, "MM/dd") Then
                    tempCount = DateRange
                Else
                    tempCount = DateRange & " - " & Format(WeekendDate, "MM/dd")                  'Calculate new date range
                End If
                ' Guards against a count that stepping back reduced to zero.
                If DayCount = 0 Then DayCount = 1
                costObject1 = New CostObject()
                If Len(reservation.ReservationNumber) > 0 Then costObject1.ReservationNumber = reservation.ReservationNumber
                costObject1.ID = cnt
                costObject1.StartDate = reservation.CheckInDate
                costObject1.BillingReservationNumber = billToReservationNumber
                costObject1.SiteNumber = reservation.RentalSpace.SiteNumber
                costObject1.DateRange = tempCount                            'Occupancy period for these rates
                costObject1.DayCount = DayCount                      'Days in this date range
                costObject1.LastCode = chargeLabel & ruleChargeRate
                costObject1.ExtraAdults = xAdults
                costObject1.ExtraChildren = xChildren
                ' Free-night groups are written with every amount set to zero.
                If chargeLabel = "6th Free" Or chargeLabel = "7th Free" Then
                    costObject1.SiteCost = 0
                    costObject1.ExtraAdultCost = 0
                    costObject1.ExtraChildrenCost = 0.0
                    costObject1.PetCharges = 0.0
                    costObject1.DayCost = 0.0
                Else
                    ' Line amounts multiply the per-night rate and the extras by the group's night
                    ' count. Example: rate 30 for 3 nights, 1 extra adult at 5 and 2 pets at 2
                    ' give ExtraAdultCost 15, PetCharges 12 and DayCost 90 + 15 + 12 = 117.
                    costObject1.SiteCost = Format(ratePeriodChange, "#.00")                  'Daily rate from above
                    costObject1.ExtraAdultCost = Format((xAdultCost * xAdults) * DayCount, "#.00")        'Total Extra adult charges
                    costObject1.ExtraChildrenCost = Format((xChildrenCost * xChildren) * DayCount, "#.00")   'Total Extra children charges
                    costObject1.PetCharges = Format((reservation.RentalSpace.PetRate * reservation.Pets) * DayCount, "#.00")          'Total Pet Charges
                    costObject1.DayCost = ((ratePeriodChange * DayCount) + costObject1.ExtraAdultCost + costObject1.ExtraChildrenCost + costObject1.PetCharges)    'Total costs
                End If
                ' Line taxes are dated by WeekendDate, the last night of the group, and computed
                ' on this line's DayCost.
                If taxSite Then SetSiteTax(WeekendDate, reservation.RentalSpace, costObject1, tempCount)
                ' Running total of all charge lines; the summary tax lines after the loop are
                ' based on it.
                AddToCost += costObject1.DayCost
                DayCount = 1
                HaveRule = False
                ' The next group starts the night after the one just written, and the current
                ' night's label and rate become the running values.
                DateRange = Format(DateAdd("d", 1, WeekendDate), "MM/dd")
                chargeLabel = tempRange
                ratePeriodChange = sitecost
                costList.Add(costObject1)
            Else
                DayCount = DayCount + 1         'Charges have not changed, incrament the day count
            End If

            WeekendDate = DateAdd(DateInterval.Day, 1, WeekendDate)           'set weekDate to next date to check charges
            dayOfStay += 1

        Next


        Dim daySiteTax As Boolean = False
        Dim daySiteTax2 As Boolean = False
        ' With taxSite, one summary line is added for each tax flagged on the site. Each charges
        ' the accumulated total times that tax's rate from the list effective at check-in, with
        ' taxes(0), (1) and (2) matching Tax1, Tax2 and Tax3. Example: AddToCost 117 with Tax1 at
        ' 0.07 gives a line of 8.19.
        If taxSite Then
            Dim taxes As TaxList = GetTaxes(reservation.CheckInDate)
            If reservation.RentalSpace.Tax1 = 1 Then
                costObject1 = New CostObject()
                daySiteTax = True
                ' The reservation number is copied only when it is positive; 0 or less leaves the
                ' field at its default.
                If reservation.ReservationNumber > 0 Then costObject1.ReservationNumber = reservation.ReservationNumber
                costObject1.ID = cnt
                costObject1.StartDate = reservation.CheckInDate
                costObject1.BillingReservationNumber = billToReservationNumber
                costObject1.SiteNumber = reservation.RentalSpace.SiteNumber
                costObject1.DateRange = ""                                              'No date range
                costObject1.DayCount = "0"                                             'No day range
                costObject1.SiteCost = 0.0
                costObject1.LastCode = taxes(0).Name
                costObject1.ExtraAdults = 0
                costObject1.ExtraAdultCost = 0
                costObject1.ExtraChildren = 0
                costObject1.ExtraChildrenCost = 0.0
                costObject1.PetCharges = 0.0
                costObject1.DayCost = (AddToCost) * taxes(0).Rate  'Accumulated costs times tax for daily charge
                costList.Add(costObject1)
            End If
            If reservation.RentalSpace.Tax2 = 1 Then
                If daySiteTax Then
                    ' Later tax lines clone the first tax line so the shared fields match; only
                    ' the ID, name and amount change, and cnt moves on for each clone.
                    costObject2 = DirectCast(costObject1.Clone, CostObject)
                    cnt = cnt + 1
                Else
                    costObject2 = New CostObject()
                    daySiteTax2 = True
                    ' Without a Tax1 line, the Tax2 line is built from scratch with a blank range,
                    ' zero day count and zero amounts.
                    costObject2.ReservationNumber = reservation.ReservationNumber
                    costObject2.StartDate = reservation.CheckInDate
                    costObject2.BillingReservationNumber = billToReservationNumber
                    costObject2.SiteNumber = reservation.RentalSpace.SiteNumber
                    costObject2.DateRange = ""                                              'No date range
                    costObject2.DayCount = "0"                                             'No day range
                    costObject2.SiteCost = 0.0
                    costObject2.ExtraAdults = 0
                    costObject2.ExtraAdultCost = 0
                    costObject2.ExtraChildren = 0
                    costObject2.ExtraChildrenCost = 0.0
                    costObject2.PetCharges = 0.0
                End If
                costObject2.ID = cnt
                costObject2.LastCode = taxes(1).Name
                costObject2.DayCost = Format((AddToCost * taxes(1).Rate), "#.00")
                costList.Add(costObject2)
            End If
            If reservation.RentalSpace.Tax3 = 1 Then
                If daySiteTax Then
                    costObject3 = DirectCast(costObject1.Clone, CostObject)
                    cnt = cnt + 1
                Else
                    If daySiteTax2 Then
                        ' With no Tax1 line but a Tax2 line, the Tax3 line copies the Tax2 line
                        ' instead.
                        costObject3 = DirectCast(costObject2.Clone, CostObject)
                    Else
                        costObject3 = New CostObject
                        costObject3.ReservationNumber = reservation.ReservationNumber
                        costObject3.StartDate = reservation.CheckInDate
                        costObject3.BillingReservationNumber = billToReservationNumber
                        costObject3.SiteNumber = reservation.RentalSpace.SiteNumber
                        costObject3.DateRange = ""                                              'No date range
                        costObject3.DayCount = "0"                                             'No day range
                        costObject3.SiteCost = 0.0
                        costObject3.ExtraAdults = 0
                        costObject3.ExtraAdultCost = 0
                        costObject3.ExtraChildren = 0
                        costObject3.ExtraChildrenCost = 0.0
                        costObject3.PetCharges = 0.0
                    End If
                End If
                costObject3.ID = cnt
                costObject3.LastCode = taxes(2).Name
                costObject3.DayCost = (AddToCost) * taxes(2).Rate  'Accumulated costs times tax for daily charge
                costList.Add(costObject3)
            End If
        End If
        Return costList
    End Function

    ''' <summary>
    ''' Stores a line's start and end dates and its per-line taxes. dateRange is the 'MM/dd' or
    ''' 'MM/dd - MM/dd' label built by the calculators, and the year is taken from chargeDate. Each
    ''' tax flagged on the site is DayCost times its rate. Example: DayCost 117 with Tax1 at 0.07
    ''' stores 8.19 in Tax1.
    ''' </summary>
    Private Shared Sub SetSiteTax(ByVal chargeDate As Date, ByVal chargeSite As Site, ByRef costItem As CostObject, ByVal dateRange As String)
        Dim taxes As TaxList = GetTaxes(chargeDate)

        ' Splitting on the characters space and hyphen, with empty entries removed, turns '07/01 -
        ' 07/05' into two parts and '07/01' into one.
        Dim strings As String() = dateRange.Split(" - ".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
        If strings.GetUpperBound(0) = 0 Then
            costItem.ChargeStartDate = CDate(dateRange & "/" & chargeDate.Year)
            costItem.ChargeEndDate = costItem.ChargeStartDate
        Else
            costItem.ChargeStartDate = CDate(strings(0).Trim & "/" & chargeDate.Year)
            costItem.ChargeEndDate = CDate(strings(1).Trim & "/" & chargeDate.Year)
        End If

        If chargeSite.Tax1 = 1 Then
            costItem.Tax1 = (costItem.DayCost * taxes(0).Rate)
        End If
        If chargeSite.Tax2 = 1 Then
            costItem.Tax2 = (costItem.DayCost * taxes(1).Rate)
        End If
        If chargeSite.Tax3 = 1 Then
            costItem.Tax3 = (costItem.DayCost * taxes(2).Rate)
        End If
    End Sub

    ''' <summary>
    ''' Raises a rate when occupancy for the site type and unit type on EvalDate passes configured
    ''' thresholds. Occupancy is the number of reservations covering that date (check-in on or
    ''' before it, checkout after it, not cancelled) divided by the number of such sites. Rows are
    ''' scanned in ascending Occupancy order, and each matching row overwrites the adjustment, so
    ''' the highest threshold passed wins.
    ''' </summary>
    Private Shared Function GetDynamicPricing(ByVal sitecost As Single, ByVal RSType As String, ByVal RSSubType As String, ByVal EvalDate As Date, ByVal dynamicPricing As DataTable, ByVal RatePeriod As Integer) As Single
        Dim TotalSites, NumberUsed As Integer
        Dim usageRatio As Single
        Dim dollarAdjust As Single
        Dim percentAdjust As Single
        Dim newRate As Single
        Dim SQL As String = ""

        SQL = "SELECT Count(Sitenum) as SiteCount From SiteTbl Where SiteType = '" & Replace(RSType, "'", "''") & "' AND UnitType = '" & Replace(RSSubType, "'", "''") & "'"
        TotalSites = DatabaseManager.GetSingleNumberValue(SQL, "SiteCount")
        SQL = "SELECT Count(Resnum) AS NumUsed FROM ReservTbl INNER JOIN SiteTbl ON (ReservTbl.ResType = SiteTbl.SiteType) AND (ReservTbl.Sitenum = SiteTbl.SiteNum) WHERE (((SiteTbl.SiteType)='" & Replace(RSType, "'", "''") & "') AND ((SiteTbl.UnitType)='" & Replace(RSSubType, "'", "''") & "') AND ((ReservTbl.[CheckIn])<=#" & CStr(EvalDate) & "#) AND ((ReservTbl.[CheckOut])>#" & CStr(EvalDate) & "#) AND ((ReservTbl.Status) Is Null Or (ReservTbl.Status)<>'Cancelled'))"
        NumberUsed = DatabaseManager.GetSingleNumberValue(SQL, "NumUsed")
        ' Example: 15 of 20 sites in use gives 0.75; rows at 50 and 70 both pass, so the 70 row's
        ' adjustment is used.
        usageRatio = NumberUsed / TotalSites

        For Each dr As DataRow In dynamicPricing.Rows
            'Check for changes in amounts
            If dr("ApplyToType") = RSType And InStr(dr("ApplyToSubType"), RSSubType) And dr("RPID") = RatePeriod And dr("Occupancy") / 100 < usageRatio Then
                ' A row's dollar increase takes precedence over its percent increase, and only one
                ' of the two is kept.
                If Not IsDBNull(dr("IncreaseDollar")) Then
                    dollarAdjust = CSng(dr("IncreaseDollar"))
                    percentAdjust = 0.0
                ElseIf Not IsDBNull(dr("IncreasePercent")) Then
                    percentAdjust = CSng(dr("IncreasePercent"))
                    dollarAdjust = 0.0
                End If
            End If
        Next
        ' Dollar increases apply only to a positive rate. Percent increases multiply by 1 +
        ' IncreasePercent, so a stored 0.10 turns 40 into 44. With no matching row the rate is
        ' returned unchanged.
        If sitecost > 0.0 And dollarAdjust > 0.0 Then
            newRate = sitecost + dollarAdjust
        ElseIf percentAdjust > 0.0 Then
            newRate = sitecost * (1 + percentAdjust)
        Else
            newRate = sitecost
        End If

        Return newRate
    End Function

    ''' <summary>
    ''' Prices a stay as whole weeks plus a leftover run of days. GetTimeDiff splits the stay, a
    ''' Standard rate period is looked up for each returned start date, and consecutive weeks in the
    ''' same period become one 'Weekly' line. Leftover days are priced at the weekly rate divided by
    ''' seven in pro-rate mode, or by a GetDailyCost run otherwise. Nothing is returned when a
    ''' leftover period has no weekly rate, which makes GetCosts fall back to daily pricing.
    ''' </summary>
    Private Shared Function GetWeeklyCost(ByVal reservation As WebReservation, ByVal taxSite As Boolean, ByVal billToReservationNumber As Integer) As CostObjectList
        Dim i As Integer
        Dim RatePer As New RatePeriodList
        Dim StartDate As DateTime
        Dim RSTimeArray() As String = Nothing
        Dim StayLength As Integer
        Dim StayLengthDays As Integer
        Dim xAdults As Integer
        Dim xAdultCost As Single
        Dim xChildren As Integer
        Dim xChildrenCost As Single
        Dim PetDayCharge As Single
        Dim SiteCost As Single
        Dim daysOrWeeks As Integer
        Dim petDayCount As Integer
        Dim extraAdultCount As Integer
        Dim extraChildrenCount As Integer
        Dim RatePeriodID As Integer
        Dim ratePeriodCount As Integer
        Dim prevRatePeriodCount As Integer
        Dim week As String
        Dim durString() As String
        Dim chargeLabel As String = ""
        Dim cumulativeDayCost As Single = 0.0
        Dim ruleChargeRate As String = ""
        Dim ruleChargeAdjust As Single = 0.0
        Dim costObject1, costObject2, costObject3 As CostObject
        Dim c As Integer
        Dim tempOcc As Integer
        Dim dailyRate As Single
        Dim sCR As Single
        Dim costList As New CostObjectList

        ' Total nights; rules receive this plus one as the stay length.
        Dim staylengthUnit As Integer = DateDiff(DateInterval.Day, reservation.CheckInDate, reservation.CheckOutDate)
        'Get the appropriate site rate
        Dim baseSite As Site = SiteManager.GetSite(reservation.RentalSpace.SiteNumber, reservation.RentalSpace.SiteType)
        reservation.RentalSpace = DirectCast(baseSite.Clone, Site)

        costList = New CostObjectList
        ' RSTimeArray(0) is 'weeks|leftover days'. The following elements are the start date of
        ' each whole week, then the start of the leftover days when there are any.
        GetTimeDiff(CStr(reservation.CheckInDate), CStr(reservation.CheckOutDate), StayDuration.Weekly, RSTimeArray)

        ' RatePer(k - 1) is the rate period for RSTimeArray(k).
        For i = 1 To RSTimeArray.GetUpperBound(0)
            Dim rp As RatePeriod = RatePeriodManager.GetRatePeriod(reservation.RentalSpace.SiteType, CDate(RSTimeArray(i)), "Standard")
            RatePer.Add(rp)
        Next

        '*********************************************************************************************
        Try
            ' Amperage adders apply to weekly pricing only when WeeklyAmps is 1. Errors, such as a
            ' reservation without a camping unit, are swallowed and leave no adder.
            If sysSetup.WeeklyAmps = 1 Then
                If reservation.CampingUnit.Amps = 30 Then
                    If reservation.RentalSpace.AmpAdder30 > 0.0 Then
                        ruleChargeRate = "-30Amp"
                        ruleChargeAdjust = reservation.RentalSpace.AmpAdder30
                    End If
                ElseIf reservation.CampingUnit.Amps = 50 Then
                    If reservation.RentalSpace.AmpAdder50 > 0.0 Then
                        ruleChargeRate = "-50Amp"
                        ruleChargeAdjust = reservation.RentalSpace.AmpAdder50
                    End If
                End If
            End If
        Catch ex As Exception
        End Try

        If reservation.RentalSpace.StdOccupChild = 0 Then
            If reservation.Adults + reservation.Children > reservation.RentalSpace.StandardOccupancy Then       'Children have standard occupancy values
                If reservation.Adults > reservation.RentalSpace.StandardOccupancy Then          'All Adults are extra adults
                    xAdults = reservation.Adults - reservation.RentalSpace.StandardOccupancy       'Calculate extra adults
                    xAdultCost = reservation.RentalSpace.xAdult
                    xChildren = reservation.Children
                    xChildrenCost = reservation.RentalSpace.xChild
                Else                                                                                  'All adults are standard
                    xAdults = 0
                    xAdultCost = 0.0
                    xChildren = (reservation.Adults + reservation.Children) - reservation.RentalSpace.StandardOccupancy      'Calculate extra children
                    If xChildren < 0 Then xChildren = 0
                    xChildrenCost = reservation.RentalSpace.xChild
                End If
            End If
        Else
            'Determine extra adults
            tempOcc = reservation.RentalSpace.StandardOccupancy - reservation.RentalSpace.StdOccupChild              '4 - 2 = 2 
            If reservation.Adults > tempOcc Then                               'This unit/site type has two children occupancy settings. The standard occupancy less the children occupancy sets
                xAdults = reservation.Adults - tempOcc
                xAdultCost = reservation.RentalSpace.xAdult
            Else
                xAdults = 0
                xAdultCost = 0.0
            End If
            If reservation.Children > reservation.RentalSpace.StdOccupChild Then          'Children have a unique occupancy value 
                xChildren = reservation.Children - reservation.RentalSpace.StdOccupChild
                If xChildren < 0 Then xChildren = 0
                xChildrenCost = reservation.RentalSpace.xChild
            Else
                xChildren = 0
                xChildrenCost = 0.0
            End If
        End If

        ' The pet rate is read from the clone before any rule runs, so later rule changes to
        ' PetRate do not reach this value.
        PetDayCharge = reservation.RentalSpace.PetRate
        StartDate = reservation.CheckInDate
        ratePeriodCount = 0
        RatePeriodID = RatePer(0).ID               'get the rate period ID for the first rate period

        ' StayLengthDays is the count of whole weeks and StayLength the leftover days; both come
        ' from the header element.
        durString = Split(RSTimeArray(0), "|")
        StayLengthDays = CInt(durString(0))
        StayLength = CInt(durString(1))
        week = Format(StartDate, "MM/dd")

        ' Elements up to the week count are grouped by rate period; the element after them, if
        ' present, is the leftover run.
        For k As Integer = 1 To UBound(RSTimeArray)
            'First we need to determine how many days of the stay are at this rate
            If StayLengthDays > 0 And k <= StayLengthDays Then
                week = Format(CDate(RSTimeArray(k)), "MM/dd")      'Set day of stay's beginning date to this iteration date
                StartDate = CDate(RSTimeArray(k))                  'set the start date to this iteration date
                ' Advances over consecutive weeks sharing the current rate period and counts them
                ' in ratePeriodCount. The step back afterwards leaves k on the last week of the
                ' group. Example, 2 weeks in one period plus 3 days: k goes from 1 to 3 with a
                ' count of 2, and then k = 2.
                Do
                    If RatePer(k - 1).ID <> RatePeriodID Or k > StayLengthDays Then Exit Do
                    k += 1
                    ratePeriodCount += 1
                    If k > RatePer.Count Then Exit Do
                Loop
                k -= 1
                chargeLabel = "Weekly"
            Else
                If StayLength > 0 Then          'There is enough days to calculate weekly cost for this rate period
                    'See if we should use calculate pro-rate costs or daily costs
                    dailyRate = SiteManager.GetChargeRate(ChargeRate.Daily, reservation.RentalSpace.SiteNumber, reservation.RentalSpace.SiteType, RatePer(k - 1).ID)            'Daily over time rate
                    ' Both rates for the leftover's rate period are read. A zero weekly rate
                    ' abandons weekly pricing for the whole stay.
                    sCR = SiteManager.GetChargeRate(ChargeRate.Weekly, reservation.RentalSpace.SiteNumber, reservation.RentalSpace.SiteType, RatePer(k - 1).ID)              'The weekly rate
                    If sCR = 0.0 Then                               'No weekly rate exists, get daily rate
                        Return Nothing
                    End If
                    ' Outside pro-rate mode, a daily rate above the weekly one leaves the label as
                    ' it stood. Otherwise the leftover is labelled Daily with its own day count
                    ' and date range.
                    If Not (sysSetup.WeeklyRates = 1 And sysSetup.WeeklyProRate = 0) And dailyRate > sCR Then
                        '*** Use Weekly if lower than daily ***
                    Else            'Use pro-rate or daily costs
                        chargeLabel = "Daily"
                        ratePeriodCount = StayLength
                        If StayLength > 1 Then                  'Number of consecutive days less than a week
                            week = Format(CDate(RSTimeArray(k)), "MM/dd") & " - " & Format(DateAdd("d", StayLength - 1, CDate(RSTimeArray(k))), "MM/dd")
                        Else
                            week = Format(CDate(RSTimeArray(k)), "MM/dd")
                        End If
                    End If
                End If
            End If
            If chargeLabel = "Weekly" Then
                daysOrWeeks = 7
            Else        'Daily rates are in effect
                daysOrWeeks = ratePeriodCount
            End If
            ' Before the last element, the next element's rate period becomes the grouping key,
            ' and its index is kept for the rule call below.
            If k < UBound(RSTimeArray) Then       'The last time element has the length of the stay
                RatePeriodID = RatePer(k).ID       'Set the RP test to the NEXT element in RP array
                prevRatePeriodCount = k        'Set another variable to testing purposes
            End If

            'Sets the weekly charge
            '*********************************************************************************************************************************************
            If chargeLabel = "Weekly" Then
                ' The range ends ratePeriodCount weeks after the group's first day, less one day;
                ' for example, 2 weeks from 06/01 gives '06/01 - 06/14'.
                week = week & " - " & Format(DateAdd("d", (ratePeriodCount * 7) - 1, StartDate), "MM/dd")

                'Get weekly Charge
                SiteCost = SiteManager.GetChargeRate(ChargeRate.Weekly, reservation.RentalSpace.SiteNumber, reservation.RentalSpace.SiteType, RatePer(k - 1).ID)              'The weekly rate

                ' Rules run on a fresh clone with the group's start date and the next element's
                ' rate period, using the 'WeeklyRate' rate type.
                If SystemDataManager.GetItem("EnableDateRateRules").Data = 1 Then
                    Dim rulesList As RuleList = RulesManager.GetRateRules
                    reservation.RentalSpace = DirectCast(baseSite.Clone, Site)
                    If rulesList.Count > 0 Then
                        ApplyRules(SiteCost, reservation, StartDate, rulesList, RatePer(prevRatePeriodCount), staylengthUnit + 1, reservation.TotalGuests, "WeeklyRate", 0)
                    End If
                End If
                ' Extra-person and pet counts are person-days: people times seven times the number
                ' of weeks.
                extraAdultCount = (xAdults * (ratePeriodCount * 7))
                extraChildrenCount = (xChildren * (ratePeriodCount * 7))
                petDayCount = reservation.Pets * (ratePeriodCount * 7)        '# of Pets times the number of days/week at this rate period

                ' Weekly amperage is the nightly adder times seven, added to the weekly rate, and
                ' its suffix is appended to the label, for example 'Weekly-30Amp'.
                If ruleChargeAdjust > 0.0 Then            'Add amperage charge
                    chargeLabel &= ruleChargeRate
                    SiteCost += ruleChargeAdjust * 7
                End If
                '*********************************************************************************************************************************************
                'Gets the daily cost
            ElseIf chargeLabel = "Daily" Then                            'Weekly rates are not in effect
                ' Pro-rate mode prices leftover days at one seventh of the weekly rate. Example: a
                ' weekly rate of 210 gives 30.00 a day, so 3 leftover days make a site charge of
                ' 90 on the line.
                If sysSetup.WeeklyRates = 1 And sysSetup.WeeklyProRate = 0 Then       'Use Pro-Rate
                    chargeLabel = "Weekly Pro-Rate"
                    SiteCost = Format((SiteManager.GetChargeRate(ChargeRate.Weekly, reservation.RentalSpace.SiteNumber, reservation.RentalSpace.SiteType, RatePer(k - 1).ID) / 7), "#.00")
                    reservation.RentalSpace = DirectCast(baseSite.Clone, Site)
                    If SystemDataManager.GetItem("EnableDateRateRules").Data = 1 Then
                        Dim rulesList As RuleList = RulesManager.GetRateRules
                        If rulesList.Count > 0 Then         'Get sitecost modified by weekly rate rule
                            ApplyRules(SiteCost, reservation, StartDate, rulesList, RatePer(k), staylengthUnit + 1, reservation.TotalGuests, "WeeklyRate", 0)
                        End If
                    End If
                    If ruleChargeAdjust > 0.0 Then            'Add amperage charge
                        chargeLabel &= ruleChargeRate
                        SiteCost += ruleChargeAdjust * ratePeriodCount
                    End If
                Else                                        'Use day-by-day cost
                    ' Otherwise the leftover is priced by running GetDailyCost on a copy of the
                    ' reservation that starts on the leftover's first day, and the first resulting
                    ' line's per-night rate becomes SiteCost.
                    chargeLabel = "Daily"
                    Dim dailyReservation As WebReservation = DirectCast(reservation.Clone, WebReservation)
                    dailyReservation.CheckInDate = StartDate
                    Dim chargeObjectList As CostObjectList = GetDailyCost(dailyReservation, taxSite, billToReservationNumber)             'The daily rate
                    SiteCost = Format(chargeObjectList(0).SiteCost, "#.00")
                End If
                extraAdultCount = (xAdults * ratePeriodCount)
                extraChildrenCount = (xChildren * ratePeriodCount)
                petDayCount = reservation.Pets * ratePeriodCount              '# of Pets times the number of days at this rate period
            End If
            ' Each group becomes one line. DayCost is SiteCost times ratePeriodCount (weeks for
            ' Weekly lines, days otherwise) plus the extra-person and pet totals.
            c += 1
            costObject1 = New CostObject()
            If Len(reservation.ReservationNumber) > 0 Then costObject1.ReservationNumber = reservation.ReservationNumber
            costObject1.ID = c
            costObject1.StartDate = reservation.CheckInDate
            costObject1.BillingReservationNumber = billToReservationNumber
            costObject1.SiteNumber = reservation.RentalSpace.SiteNumber
            costObject1.DateRange = week
            costObject1.DayCount = ratePeriodCount
            costObject1.SiteCost = Format(SiteCost, "#.00")
            costObject1.LastCode = chargeLabel
            costObject1.ExtraAdults = xAdults
            costObject1.ExtraAdultCost = Format((xAdultCost * extraAdultCount), "#.00")
            costObject1.ExtraChildren = xChildren
            costObject1.ExtraChildrenCost = Format((xChildrenCost * extraChildrenCount), "#.00")
            costObject1.PetCharges = Format(PetDayCharge * petDayCount, "#.00")        'Total Pet Charges
            costObject1.DayCost = ((SiteCost * ratePeriodCount) + costObject1.ExtraAdultCost + costObject1.ExtraChildrenCost + costObject1.PetCharges)    'Total costs
            ' Line taxes are dated by the group's start date.
            If taxSite Then SetSiteTax(StartDate, reservation.RentalSpace, costObject1, week)

            cumulativeDayCost += costObject1.DayCost
            'Reset variables for next element
            ratePeriodCount = 0
            costList.Add(costObject1)
        Next

        Dim daySiteTax As Boolean = False
        Dim daySiteTax2 As Boolean = False
        ' Summary tax lines mirror those of GetDailyCost but are based on cumulativeDayCost and
        ' rounded to cents.
        If taxSite Then
            costObject1 = New CostObject()
            Dim taxes As TaxList = GetTaxes(reservation.CheckInDate)
            If reservation.RentalSpace.Tax1 = 1 Then
                daySiteTax = True
                Dim CO1 As New CostObject
                CO1.ID = c
                CO1.StartDate = reservation.CheckInDate
                CO1.BillingReservationNumber = billToReservationNumber
                CO1.SiteNumber = reservation.RentalSpace.SiteNumber
                CO1.DateRange = ""                                              'No date range
                CO1.DayCount = "0"                                             'No day range
                CO1.SiteCost = 0.0
                CO1.LastCode = taxes(0).Name
                CO1.ExtraAdults = 0
                CO1.ExtraAdultCost = 0
                CO1.ExtraChildren = 0
                CO1.ExtraChildrenCost = 0.0
                CO1.PetCharges = 0.0
                ' Example: a cumulative 117 at 0.07 gives 8.19.
                CO1.DayCost = Format(cumulativeDayCost * taxes(0).Rate, "#.00")  'Accumulated costs times tax for daily charge
                costObject1 = CO1
                If reservation.ReservationNumber > 0 Then costObject1.ReservationNumber = reservation.ReservationNumber
                costList.Add(costObject1)
            End If
            If reservation.RentalSpace.Tax2 = 1 Then
                If daySiteTax Then
                    costObject2 = DirectCast(costObject1.Clone, CostObject)
                    c = c + 1
                Else
                    daySiteTax2 = True
                    costObject2 = New CostObject
                    With costObject2
                        .ReservationNumber = reservation.ReservationNumber
                        .StartDate = reservation.CheckInDate
                        .BillingReservationNumber = billToReservationNumber
                        .SiteNumber = reservation.RentalSpace.SiteNumber
                        .DateRange = ""                                              'No date range
                        .DayCount = "0"                                             'No day range
                        .SiteCost = 0.0
                        .ExtraAdults = 0
                        .ExtraAdultCost = 0
                        .ExtraChildren = 0
                        .ExtraChildrenCost = 0.0
                        .PetCharges = 0.0
                    End With
                End If
                costObject2.ID = c
                costObject2.LastCode = taxes(1).Name
                costObject2.DayCost = Format(cumulativeDayCost * taxes(1).Rate, "#.00")  'Accumulated costs times tax for daily charge
                costList.Add(costObject2)
            End If
            If reservation.RentalSpace.Tax3 = 1 Then
                If daySiteTax Then
                    costObject3 = DirectCast(costObject1.Clone, CostObject)
                    c = c + 1
                Else
                    If daySiteTax2 Then
                        costObject3 = DirectCast(costObject2.Clone, CostObject)
                    Else
                        costObject3 = New CostObject
                        With costObject3
                            .ReservationNumber = reservation.ReservationNumber
                            .StartDate = reservation.CheckInDate
                            .BillingReservationNumber = billToReservationNumber
                            .SiteNumber = reservation.RentalSpace.SiteNumber
                            .DateRange = ""                                              'No date range
                            .DayCount = "0"                                             'No day range
                            .SiteCost = 0.0
                            .ExtraAdults = 0
                            .ExtraAdultCost = 0
                            .ExtraChildren = 0
                            .ExtraChildrenCost = 0.0
                            .PetCharges = 0.0
                        End With
                    End If
                End If
                costObject3.ID = c
                costObject3.LastCode = taxes(2).Name
                costObject3.DayCost = Format(cumulativeDayCost * taxes(2).Rate, "#.00")  'Accumulated costs times tax for daily charge
                costList.Add(costObject3)
            End If
        End If
        Return costList
    End Function

    ''' <summary>
    ''' Monthly counterpart of the weekly calculation. It splits the stay with GetTimeDiff in
    ''' monthly mode, looks up a Standard rate period for each returned start date, and works out
    ''' extra occupants. It then walks the elements choosing Monthly, weekly pro-rate or day-by-day
    ''' rates.
    ''' </summary>
    Private Shared Function GetMonthlyCost(ByVal reservation As WebReservation, ByVal taxSite As Boolean, ByVal billToReservationNumber As Integer) As CostObjectList
        Dim i, RatePeriodID, prevRatePeriodCount, ratePeriodCount As Integer
        Dim petDayCharge, SiteCost As Single
        Dim RatePer As New RatePeriodList
        Dim StartDate As DateTime
        Dim TimeArray As String() = Nothing
        Dim StayLength As Integer
        Dim StayLengthDays As Integer
        Dim xAdults As Integer
        Dim xAdultCost As Single
        Dim xChildren As Integer
        Dim xChildrenCost As Single
        Dim daysOrWeeks As Integer
        Dim dailyRate As Single
        Dim monthlyRate As Single
        Dim tempOcc As Integer
        Dim week As String = ""
        Dim chargeLabel As String = ""
        Dim costList As New CostObjectList

        Dim staylengthUnit As Integer = DateDiff(DateInterval.Day, reservation.CheckInDate, reservation.CheckOutDate)
        'Get the appropriate site rate
        Dim baseSite As Site = SiteManager.GetSite(reservation.RentalSpace.SiteNumber, reservation.RentalSpace.SiteType)
        reservation.RentalSpace = DirectCast(baseSite.Clone, Site)

        costList = New CostObjectList
        ' TimeArray(0) is 'months|leftover days'. The following elements are each whole month's
        ' start date, then the leftover's start when there is one.
        GetTimeDiff(CStr(reservation.CheckInDate), CStr(reservation.CheckOutDate), StayDuration.Monthly, TimeArray)

        ' RatePer(k - 1) is the rate period for TimeArray(k).
        For i = 1 To TimeArray.GetUpperBound(0)
            RatePer.Add(RatePeriodManager.GetRatePeriod(reservation.RentalSpace.SiteType, CDate(TimeArray(i)), "Standard"))
        Next

        ' Extra occupants follow the same shared and separate allowance modes as the daily and
        ' weekly calculators.
        If reservation.RentalSpace.StdOccupChild = 0 Then
            If reservation.Adults + reservation.Children > reservation.RentalSpace.StandardOccupancy Then       'Children have standard occupancy values
                If reservation.Adults > reservation.RentalSpace.StandardOccupancy Then          'All Adults are extra adults
                    xAdults = reservation.Adults - reservation.RentalSpace.StandardOccupancy       'Calculate extra adults
                    xAdultCost = reservation.RentalSpace.xAdult
                    xChildren = reservation.Children
                    xChildrenCost = reservation.RentalSpace.xChild
                Else                                                                                  'All adults are standard
                    xChildren = (reservation.Adults + reservation.Children) - reservation.RentalSpace.StandardOccupancy      'Calculate extra children
                    If xChildren < 0 Then xChildren = 0
                    xChildrenCost = reservation.RentalSpace.xChild
                End If
            End If
        Else
            'Setup Extra adult calculations
            tempOcc = reservation.RentalSpace.StandardOccupancy - reservation.RentalSpace.StdOccupChild              '4 - 2 = 2 
            If reservation.Adults > tempOcc Then                               'This unit/site type has two children occupancy settings. The standard occupancy less the children occupancy sets
                xAdults = reservation.Adults - tempOcc
                xAdultCost = reservation.RentalSpace.xAdult
            End If
            If reservation.Children > reservation.RentalSpace.StdOccupChild Then          'Children have a unique occupancy value 
                xChildren = reservation.Children - reservation.RentalSpace.StdOccupChild
                If xChildren < 0 Then xChildren = 0
                xChildrenCost = reservation.RentalSpace.xChild
            End If
        End If

        petDayCharge = reservation.RentalSpace.PetRate
        StartDate = reservation.CheckInDate
        RatePeriodID = RatePer(0).ID               'get the rate period ID for the first rate period

        For k As Integer = 1 To UBound(TimeArray)
            'First we need to determine how many days of the stay are at this rate
            If StayLengthDays > 0 And k <= StayLengthDays Then
                week = Format(CDate(TimeArray(k)), "MM/dd")
                StartDate = CDate(TimeArray(k))
                Do
                    If RatePer(k - 1).ID <> RatePeriodID Or k > StayLengthDays Then Exit Do
                    k = k + 1
                    ratePeriodCount = ratePeriodCount + 1
                    If k > RatePer.Count Then Exit Do
                Loop
                k = k - 1
                chargeLabel = "Monthly"
            Else
                If StayLength > 0 Then          'There is enough days to calculate monthly cost for this rate period
                    'See if we should use calculate pro-rate costs or daily costs
                    dailyRate = SiteManager.GetChargeRate(ChargeRate.Daily, reservation.RentalSpace.SiteNumber, reservation.RentalSpace.SiteType, RatePer(k - 1).ID)            'Daily over time rate
                    monthlyRate = SiteManager.GetChargeRate(ChargeRate.Monthly, reservation.RentalSpace.SiteNumber, reservation.RentalSpace.SiteType, RatePer(k - 1).ID)              'The monthly rate
                    If monthlyRate = 0.0 Then                               'No monthly rate exists, get daily rate
                        Return Nothing
                    End If
                    If Not (sysSetup.WeeklyRates = 1 And sysSetup.WeeklyProRate = 0) And dailyRate > monthlyRate Then
                        '*** Use Monthly if lower than daily ***
                    Else            'Use pro-rate or daily costs
                        chargeLabel = "Daily"
                        ratePeriodCount = StayLength
                        If StayLength > 1 Then                  'Number of consecutive days
                            week = Format(CDate(TimeArray(k)), "MM/dd") & " - " & Format(DateAdd("d", StayLength - 1, CDate(TimeArray(k))), "MM/dd")
                        Else
                            week = Format(CDate(TimeArray(k)), "MM/dd")
                        End If
                    End If
                End If
            End If
            If chargeLabel = "Weekly" Then
                daysOrWeeks = 7
            Else
                daysOrWeeks = ratePeriodCount
            End If
            If k < UBound(TimeArray) Then       'The last time element has the length of the stay
                RatePeriodID = RatePer(k).ID       'Set the RP test to the NEXT element in RP array
                prevRatePeriodCount = k        'Set another variable to testing purposes
            End If
            If chargeLabel = "Monthly" Then
                ' Rules for the monthly rate are evaluated with the 'WeeklyRate' rate type, so
                ' only actions of that type change it.
                week = week & " - " & Format(DateAdd("d", (ratePeriodCount * 7) - 1, StartDate), "MM/dd")
                SiteCost = SiteManager.GetChargeRate(ChargeRate.Monthly, reservation.RentalSpace.SiteNumber, reservation.RentalSpace.SiteType, RatePer(k - 1).ID)           'The monthly rate
                If SystemDataManager.GetItem("EnableDateRateRules").Data = 1 Then
                    Dim rulesList As RuleList = RulesManager.GetRateRules
                    reservation.RentalSpace = DirectCast(baseSite.Clone, Site)
                    If rulesList.Count > 0 Then
                        ApplyRules(SiteCost, reservation, StartDate, rulesList, RatePer(prevRatePeriodCount), staylengthUnit + 1, reservation.TotalGuests, "WeeklyRate", 0)
                    End If
                End If
            ElseIf chargeLabel = "Daily" Then                            'Monthly rates are not in effect
                If sysSetup.WeeklyRates = 1 And sysSetup.WeeklyProRate = 0 Then       'Use Pro-Rate
                    chargeLabel = "Weekly Pro-Rate"
                    SiteCost = Format((SiteManager.GetChargeRate(ChargeRate.Weekly, reservation.RentalSpace.SiteNumber, reservation.RentalSpace.SiteType, RatePer(k - 1).ID) / 7), "#.00")
                    reservation.RentalSpace = DirectCast(baseSite.Clone, Site)
                    If SystemDataManager.GetItem("EnableDateRateRules").Data = 1 Then
                        Dim rulesList As RuleList = RulesManager.GetRateRules
                        If rulesList.Count > 0 Then         'Get sitecost modified by weekly rate rule
                            ApplyRules(SiteCost, reservation, StartDate, rulesList, RatePer(k), staylengthUnit + 1, reservation.TotalGuests, "WeeklyRate", 0)
                        End If
                    End If
                Else                                        'Use day-by-day cost
                    chargeLabel = "Daily"
                    Dim dailyReservation As WebReservation = DirectCast(reservation.Clone, WebReservation)
                    dailyReservation.CheckInDate = StartDate
                    Dim chargeObjectList As CostObjectList = GetDailyCost(dailyReservation, taxSite, billToReservationNumber)
                    SiteCost = Format(chargeObjectList(0).SiteCost, "#.00")
                End If
            End If
        Next
        Return Nothing
    End Function

    Private Shared Function GetSeasonalCost(ByVal reservation As WebReservation) As CostObjectList
        Return Nothing
    End Function

    ''' <summary>
    ''' Prices a stay as one annual charge, using the site's Annual rate looked up with rate period
    ''' 0. The line is labelled with check-in and checkout as MM/yy. Tax lines follow when taxSite
    ''' is set.
    ''' </summary>
    Private Shared Function GetAnnualCost(ByVal reservation As WebReservation, ByVal taxSite As Boolean, ByVal billToReservationNumber As Integer) As CostObjectList
        Dim dateRange As String
        Dim annualCost As Single
        Dim currentCostObject As New CostObject
        Dim newCostObject As CostObject
        Dim costList As New CostObjectList
        Dim ID As Integer
        ' Loaded without cloning, since nothing in this path changes the site.
        reservation.RentalSpace = SiteManager.GetSite(reservation.RentalSpace.SiteNumber, reservation.RentalSpace.SiteType)
        dateRange = Format(reservation.CheckInDate, "MM/yy") & " - " & Format(reservation.CheckOutDate, "MM/yy")
        annualCost = SiteManager.GetChargeRate(ChargeRate.Annual, reservation.RentalSpace.SiteNumber, reservation.RentalSpace.SiteType, 0)
        With currentCostObject
            .ReservationNumber = reservation.ReservationNumber
            .ID = 1
            .StartDate = reservation.CheckInDate
            .BillingReservationNumber = billToReservationNumber
            .SiteNumber = reservation.RentalSpace.SiteNumber
            .DateRange = dateRange
            .DayCount = 1
            .DayCost = annualCost
            .LastCode = "Annual"
            .ExtraAdults = 0
            .ExtraAdultCost = 0.0
            .ExtraChildren = 0
            .ExtraChildrenCost = 0.0
            .SiteCost = annualCost
            costList.Add(currentCostObject)
        End With

        ' Tax lines are nested: the first is added when Tax1 is set, the second only when Tax1 and
        ' Tax2 are both set, and the third only when all three are. Each is the annual charge
        ' times its tax rate. Example: an annual charge of 2400 at 0.06 gives 144.
        If taxSite Then
            currentCostObject = New CostObject
            Dim taxes As TaxList = GetTaxes(reservation.CheckInDate)
            If reservation.RentalSpace.Tax1 = 1 Then
                If Len(reservation.ReservationNumber) > 0 Then currentCostObject.ReservationNumber = reservation.ReservationNumber
                currentCostObject.ID = ID
                currentCostObject.StartDate = reservation.CheckInDate
                currentCostObject.BillingReservationNumber = billToReservationNumber
                currentCostObject.SiteNumber = reservation.RentalSpace.SiteNumber
                currentCostObject.DateRange = ""
                currentCostObject.DayCount = "0"
                currentCostObject.SiteCost = 0.0
                currentCostObject.LastCode = taxes(0).Name
                currentCostObject.ExtraAdults = 0
                currentCostObject.ExtraAdultCost = 0.0
                currentCostObject.ExtraChildren = 0
                currentCostObject.ExtraChildrenCost = 0.0
                currentCostObject.PetCharges = 0.0
                currentCostObject.DayCost = annualCost * taxes(0).Rate  'Annual charge times tax rate
                costList.Add(currentCostObject)
                If reservation.RentalSpace.Tax2 = 1 Then
                    ID += 1
                    newCostObject = DirectCast(currentCostObject.Clone, CostObject)
                    newCostObject.ID = ID
                    newCostObject.LastCode = taxes(1).Name
                    newCostObject.DayCost = annualCost * taxes(1).Rate  'Annual charge times tax rate
                    costList.Add(newCostObject)
                    If reservation.RentalSpace.Tax3 = 1 Then
                        ID += 1
                        newCostObject = New CostObject
                        newCostObject = DirectCast(currentCostObject.Clone, CostObject)
                        newCostObject.ID = ID
                        newCostObject.LastCode = taxes(2).Name
                        newCostObject.DayCost = annualCost * taxes(2).Rate  'Annual charge times tax rate
                        costList.Add(newCostObject)
                    End If
                End If
            End If
        End If
        Return costList
    End Function

    Private Shared Function GetRateCodeCost(ByVal reservation As WebReservation) As CostObjectList
        Return Nothing
    End Function

    ''' <summary>
    ''' Checks whether any night of the stay, from check-in through the day before checkout, has a
    ''' row in the holidays table, whatever its holiday ID. Example: a stay from the 3rd to the 5th
    ''' checks the 3rd and the 4th.
    ''' </summary>
    Public Shared Function StayDuringHoliday(ByVal checkInDate As Date, ByVal checkOutDate As Date) As Boolean
        'Adjust the checkout date so we are evaluating the nights of the stay.
        checkOutDate = DateAdd(DateInterval.Day, -1, checkOutDate)
        Dim retIt As Boolean = False
        Dim sql As String = "SELECT * FROM HolidaysTbl WHERE [Date] >= #" & checkInDate.Date & "# AND [Date] <= #" & checkOutDate.Date & "#"
        Dim dt As DataTable = DatabaseManager.GetTable(sql)
        If dt.Rows.Count > 0 Then retIt = True

        Return retIt
    End Function

    ''' <summary>
    ''' True when the holidays table has a row for checkDate's day with the given holiday ID. The
    ''' calculators use ID 0 for the first holiday/event adder and ID 1 for the second. The fetched
    ''' date must equal checkDate as passed, time included.
    ''' </summary>
    Public Shared Function IsHoliday(ByVal checkDate As DateTime, ByVal HolidayID As Integer) As Boolean
        Dim thisDate As Date
        Dim SQL As String = "SELECT * FROM HolidaysTbl WHERE [Date] = #" & checkDate.Date & "# AND HolID = " & HolidayID
        thisDate = DatabaseManager.GetSingleDateValue(SQL, "Date")
        If thisDate = checkDate Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Decides whether a date counts as a weekend night. Only Sunday, Monday, Thursday, Friday and
    ''' Saturday (Weekday values 1, 2, 5, 6 and 7, with Sunday as 1) are eligible, so Tuesday and
    ''' Wednesday never count. An eligible date counts when its full day name in the current culture
    ''' starts with any '|'-separated entry in WeekendDays, ignoring case; for example, 'Fri|Sat'
    ''' marks Friday and Saturday.
    ''' </summary>
    Private Shared Function IsWeekend(ByVal checkDate As DateTime) As Boolean
        Dim Args As String() = Nothing
        Dim ReturnValue As Boolean = False
        Dim weekDayNumber As Integer = Weekday(checkDate)
        Select Case weekDayNumber
            Case 1, 2, 5, 6, 7
                If sysSetup.WeekendDays.Length > 0 Then
                    Args = Split(sysSetup.WeekendDays, "|")
                    For Each weekendDay As String In Args
                        If WeekdayName(Weekday(checkDate)).ToLower.StartsWith(weekendDay.ToLower) = True Then
                            ReturnValue = True
                            Exit For
                        End If
                    Next
                End If
        End Select

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Splits a stay into whole weeks or months plus leftover days, for the weekly and monthly
    ''' calculators. RetArray(0) is 'count|leftover days' and RetArray(1..count) hold each period's
    ''' start date; when leftover days exist, one more element holds their start date. Dates arrive
    ''' as strings and are parsed with the current culture. Durations other than Weekly and Monthly
    ''' return False.
    ''' </summary>
    Private Shared Function GetTimeDiff(ByVal StartDate As String, ByVal EndDate As String, ByVal Duration As StayDuration, ByRef RetArray As String()) As Boolean

        Dim x As Integer
        Dim TempCntA As Single
        Dim diff As Integer
        Dim nxtRange As String
        Dim tmpCnt As Single
        Dim i As Integer
        Dim diffAry As String = "|"
        Select Case Duration
            Case StayDuration.Monthly
                ' Monthly: x counts calendar month boundaries crossed and is then corrected by
                ' comparing days of the month.
                x = DateDiff("M", StartDate, EndDate)
                Select Case x
                    Case 0                      'Range of stay does not exceed monthly values
                        ' Same calendar month: there are no whole months and every day is
                        ' leftover; for example, the 3rd to the 20th gives '0|17'.
                        diff = DateDiff("D", StartDate, EndDate)
                        ReDim RetArray(1)
                        RetArray(0) = x & diffAry & diff
                        RetArray(1) = StartDate
                    Case 1                      'The stay spans two months, check if spanning the threshold date only
                        'Check for a 31 day month sample 7/31 - 8/31 (31 days)
                        If Day(CDate(StartDate)) <> Day(CDate(EndDate)) Then
                            If Day(CDate(EndDate)) < Day(CDate(StartDate)) Then
                                'Now check for a 30 day month sample 6/30 - 7/30 (30 days)
                                If Month(CDate(EndDate)) <> Month(DateAdd("d", 1, EndDate)) Then
                                    diff = 0
                                    ReDim RetArray(1)
                                    RetArray(0) = x & diffAry & diff
                                    RetArray(1) = StartDate
                                Else                    'Just checks out one day early
                                    x = 0
                                    diff = DateDiff("D", StartDate, EndDate)
                                    ReDim RetArray(1)
                                    RetArray(0) = x & diffAry & diff
                                    RetArray(1) = StartDate
                                End If
                            Else                    'Checkout later and different day
                                ' Ending on a later day of the next month gives one month plus the
                                ' days beyond the anniversary; for example, the 10th to the 15th
                                ' of the next month gives '1|5', with starts on both 10ths.
                                nxtRange = DateAdd("M", 1, StartDate)
                                diff = DateDiff("D", nxtRange, EndDate)
                                ReDim RetArray(2)
                                RetArray(0) = x & diffAry & diff
                                RetArray(1) = StartDate
                                RetArray(2) = nxtRange
                            End If
                        Else                        'Checkout is within the same month but a month later
                            diff = 0
                            ReDim RetArray(1)
                            RetArray(0) = x & diffAry & diff
                            RetArray(1) = StartDate
                        End If
                    Case Else
                        ' Longer stays: an end day earlier than the start day means the last month
                        ' is incomplete, so x drops by one. Example: the 10th of one month to the
                        ' 5th three months later gives x = 2, with the leftover days counted from
                        ' the second monthly anniversary.
                        If Day(CDate(StartDate)) <> Day(CDate(EndDate)) Then
                            If Day(CDate(EndDate)) < Day(CDate(StartDate)) Then
                                x = x - 1
                            End If
                            nxtRange = DateAdd("M", x, StartDate)
                            diff = DateDiff("D", nxtRange, EndDate)
                            ReDim RetArray(x + 1)
                            RetArray(0) = x & diffAry & diff
                            ' After this loop i is x + 1, so the next statement fills the final
                            ' slot with the leftover's start.
                            For i = 1 To x
                                RetArray(i) = DateAdd("M", i - 1, StartDate)
                            Next
                            RetArray(i) = nxtRange
                        Else
                            diff = 0
                            ReDim RetArray(x)
                            RetArray(0) = x & diffAry & diff
                            For i = 1 To x
                                RetArray(i) = DateAdd("M", i - 1, StartDate)
                            Next
                        End If
                End Select
            Case StayDuration.Weekly
                ' Weekly: whole weeks are the integer part of days / 7. Example: 10 days give
                ' '1|3' with starts on days 0 and 7; 17 days give '2|3' with starts on days 0, 7
                ' and 14; exactly 14 days give '2|0'.
                diff = DateDiff("D", StartDate, EndDate)
                TempCntA = diff / 7
                If TempCntA < 1 Then     '-3 = -0.4285714
                    tmpCnt = 0
                Else
                    tmpCnt = Int(TempCntA)
                End If
                Select Case tmpCnt
                    Case 0                  'No whole weeks charges DOS
                        diff = DateDiff("D", StartDate, EndDate)
                        ReDim RetArray(1)
                        RetArray(0) = tmpCnt & diffAry & diff
                        RetArray(1) = StartDate
                    Case 1                  'Only one whole week, stay will be longer than 6 days
                        ' With exactly seven days the leftover is 0, and no second element is
                        ' added.
                        diff = diff - 7
                        If diff > 0 Then
                            ReDim RetArray(2)
                            RetArray(0) = tmpCnt & diffAry & diff
                            RetArray(1) = StartDate
                            RetArray(2) = DateAdd("ww", 1, StartDate)
                        Else
                            ReDim RetArray(1)
                            RetArray(0) = tmpCnt & diffAry & diff
                            RetArray(1) = StartDate
                        End If
                    Case Else             'More than one week, stay will be longer than 13 days
                        If DateValue(EndDate) > DateAdd("ww", tmpCnt, StartDate) Then
                            nxtRange = DateAdd("ww", tmpCnt, StartDate)
                            diff = diff - (7 * tmpCnt)
                            ReDim RetArray(tmpCnt + 1)
                            RetArray(0) = tmpCnt & diffAry & diff
                            For i = 1 To tmpCnt
                                RetArray(i) = DateAdd("ww", i - 1, StartDate)
                            Next
                            ' After the loop i is tmpCnt + 1, the slot reserved for the leftover's
                            ' start.
                            RetArray(i) = nxtRange
                        ElseIf CDate(EndDate) < DateAdd("ww", tmpCnt, StartDate) Then
                            tmpCnt = tmpCnt - 1
                            nxtRange = DateAdd("ww", tmpCnt, StartDate)
                            If tmpCnt > 0 Then diff = diff - (7 * tmpCnt)
                            ReDim RetArray(tmpCnt + 1)
                            RetArray(0) = tmpCnt & diffAry & diff
                            For i = 1 To tmpCnt
                                RetArray(i) = DateAdd("ww", i - 1, StartDate)
                            Next
                            RetArray(i) = nxtRange
                        Else
                            diff = 0
                            ReDim RetArray(tmpCnt)
                            RetArray(0) = tmpCnt & diffAry & diff
                            For i = 1 To tmpCnt
                                RetArray(i) = DateAdd("ww", i - 1, StartDate)
                            Next
                        End If
                End Select
            Case Else
                Return False
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Tax definitions effective on a date, from the cost database. Callers index positions 0, 1
    ''' and 2 for Tax1, Tax2 and Tax3, so the list needs an entry for the highest tax a site
    ''' enables.
    ''' </summary>
    Public Shared Function GetTaxes(ByVal effectivityDate As Date) As TaxList
        Return CostDB.GetTaxes(effectivityDate)
    End Function

    ''' <summary>
    ''' Backs the combined rate of the site's enabled taxes out of a tax-inclusive amount. Example:
    ''' 107 with only Tax1 at 0.07 gives 107 / 1.07 = 100.
    ''' </summary>
    Private Shared Function RemoveTaxFromCost(ByVal taxSite As Site, ByVal totalCost As Single, ByVal checkInDate As Date) As Single
        Dim total_tax As Single
        Dim taxes As TaxList = GetTaxes(checkInDate)

        If taxSite.Tax1 = 1 Then
            total_tax += taxes(0).Rate
        End If
        If taxSite.Tax2 = 1 Then
            total_tax += taxes(1).Rate
        End If
        If taxSite.Tax3 = 1 Then
            total_tax += taxes(2).Rate
        End If

        Return totalCost / (1 + total_tax)
    End Function

End Class
