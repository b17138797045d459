' Request handlers that each take an AppWebRequest, call the manager classes for notifications,
' housekeeping, reservations and guests, and return a string, usually JSON from
' JavaScriptSerializer but sometimes a bare text message. Most handlers first pass the request's
' CWConnectID to IsAuthorized, which compares it with the stored "CWConnectPW" item.
' GuestConfirmReservation instead matches an email against the guest record, and
' GetGuestCategories and GetSiteBookedDates do no password check. GetReservationList combines
' GetQuickListWhereClause, BuildResSearchWhereClause and FilterResList. EditReservation compares
' each requested field with the stored reservation, checks availability through ProcedureManager
' before applying site or date changes, and rebuilds charges when stay details change.
Imports System.Net
Imports System.Web.Script.Serialization
Imports WebRes.BO.BusinessObjects
Imports WebRes.DB.Gateway
Imports WebRes.BLL.BusinessLogic
Imports WebRes.BO

Module ManagementTools

    ''' <summary>
    ''' Returns True only when pwd equals the Data of the "CWConnectPW" system item. Any exception
    ''' during the lookup or comparison is turned into False, so callers treat a failed lookup as a
    ''' denied request.
    ''' </summary>
    Public Function IsAuthorized(pwd As String) As Boolean
        Try
            If pwd = SystemDataManager.GetItem("CWConnectPW").Data Then Return True
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Check In, Check Out and Change Request notifications are saved without a password, while
    ''' every other category must pass IsAuthorized. Message is set only on authorization failure,
    ''' and a failed save reports Failure with no message.
    ''' </summary>
    Public Function Notification(request As AppWebRequest) As String
        Dim resp As New Response
        Dim jss As New JavaScriptSerializer
        Dim authReq As Boolean = True
        If request.Category = "Check In" Or request.Category = "Check Out" Or request.Category = "Change Request" Then
            authReq = False
        End If
        If authReq AndAlso Not IsAuthorized(request.CWConnectID) Then
            resp.Status = "Failure"
            resp.Message = "Authorization failure"
        Else
            If NotificationManager.SaveNotification(New Notification(request.Sender, request.Msg, request.Category)) Then
                resp.Status = "Success"
            Else
                resp.Status = "Failure"
            End If
        End If
        Return jss.Serialize(resp)
    End Function
    ''' <summary>
    ''' On success the raw housekeeping item list is serialized rather than a Response object, so
    ''' clients receive one of two JSON shapes.
    ''' </summary>
    Public Function GetHouseKeepingList(request As AppWebRequest) As String
        Dim jss As New JavaScriptSerializer
        Dim resp As Response
        If Not IsAuthorized(request.CWConnectID) Then
            resp = New Response With {.Status = "Failure", .Message = "Authorization failure"}
            Return jss.Serialize(resp)
        End If
        ' Today's date is passed as a short date string, so its format follows the current culture
        ' settings.
        Dim hlist = HousekeepingManager.GetHousekeepingItems(Now.ToShortDateString)

        Return jss.Serialize(hlist)
    End Function
    ''' <summary>
    ''' No password is used here. The caller proves identity with an email held on the reservation's
    ''' guest record. The first successful call stamps the confirmation time, and later calls report
    ''' "Previously Confirmed".
    ''' </summary>
    Public Function GuestConfirmReservation(request As AppWebRequest) As String
        Dim resp As New Response
        Dim jss As New JavaScriptSerializer
        Dim errMsg As String = ""
        Dim email As String = ""
        Dim alternateEmail As String = ""
        ' An empty email is rejected before the lookup, so it can never match a guest whose email
        ' fields are empty.
        If String.IsNullOrEmpty(request.Email) Then
            resp.Status = "Failure"
            resp.Message = "Missing or invalid email"
            Return jss.Serialize(resp)
        End If
        Dim res = ReservationManager.GetReservation(request.ResNum)
        If res Is Nothing Then
            resp.Status = "Failure"
            resp.Message = "Reservation not found"
            Return jss.Serialize(resp)
        End If
        ' Both addresses default to an empty string, so null guest fields do not throw in the
        ' comparison below.
        If Not String.IsNullOrEmpty(res.Guest.Email) Then email = res.Guest.Email
        If Not String.IsNullOrEmpty(res.Guest.AlternateEmail) Then alternateEmail = res.Guest.AlternateEmail
        'if the email doesn't match the guest email or alternate email return invalid
        If email.ToLower <> request.Email.ToLower And alternateEmail <> request.Email Then
            resp.Status = "Failure"
            resp.Message = "Missing or invalid email"
            Return jss.Serialize(resp)
        End If
        'Guest has not count this reservation as confirmed
        If Not res.GuestConfirmDT.HasValue Then
            Dim g As New DatabaseDB
            ' The timestamp comes from the database's own Now() in a direct update. The log entry
            ' records a zero balance change, the current balance and "NA" as the employee.
            g.ExecuteActionQuery("Update ReservTbl Set GuestConfirmDT = Now() WHERE ResNum = " & res.ReservationNumber)
            ResLogManager.saveItem(New ResLog(res.ReservationNumber, "Guest Confirmed Reservation", 0, res.Balance, "NA"))
            resp.Status = "Success"
            resp.Message = ""
            Return jss.Serialize(resp)
        Else
            resp.Status = "Failure"
            resp.Message = "Previously Confirmed"
            Return jss.Serialize(resp)
        End If
    End Function
    ''' <summary>
    ''' Builds a confirmation letter file, emails it to the guest's primary address, then marks the
    ''' letter printed, copies the request's attention flag, saves, logs and tries to delete the
    ''' file.
    ''' </summary>
    Public Function ConfirmReservation(request As AppWebRequest) As String
        Dim resp As New Response
        Dim jss As New JavaScriptSerializer
        Dim errMsg As String = ""
        Dim attachments As New List(Of String)
        If Not IsAuthorized(request.CWConnectID) Then
            resp.Status = "Failure"
            resp.Message = "Authorization failure"
        Else
            Dim res = ReservationManager.GetReservation(request.ResNum)
            Dim email As New Email
            Dim attachment As String = PrintConfirmationLetter(res.ReservationNumber, errMsg)
            ' With no file path and an error message, the error text is returned in Status and
            ' nothing is saved. With no path and no error, the email goes out with no attachment.
            If String.IsNullOrEmpty(attachment) Then
                If Not String.IsNullOrEmpty(errMsg) Then
                    resp.Status = errMsg
                    Return jss.Serialize(resp)
                End If
            Else
                attachments.Add(attachment)
                email.Attachments = attachments
            End If
            email.Subject = systemSetup.CGName & " Reservation Confirmation"
            email.Body = "Thank you for making a reservation at" & systemSetup.CGName & ", your confirmation is attached. Please let us know if you need to make any changes to your reservation." & Environment.NewLine & Environment.NewLine & Environment.NewLine &
            "Sincerely," & Environment.NewLine & Environment.NewLine & GetCampgroundEmailFooter()

            email.ToAddress = res.Guest.Email
            resp.Status = "Success"
            ' A failed send only changes Status and writes a debug log. The reservation is still
            ' saved and logged below.
            If Not SendEmail(email, errMsg, True) Then
                resp.Status = "Failure, email send failure"
                DebugLogging("Email Failure: " & errMsg)
            End If
            res.AttentionRequired = request.NeedsAttention
            res.ConfirmationLetterPrinted = True
            ReservationManager.SaveReservation(res, False)
            ResLogManager.saveItem(New ResLog(res.ReservationNumber, "Confirmation sent via CWConnect", 0, res.Balance, request.Employee))
            Try
                ' DoEvents lets pending messages run before the delete. The delete also runs when
                ' no attachment was produced, and the Catch absorbs that case as well.
                System.Windows.Forms.Application.DoEvents()
                System.IO.File.Delete(attachment)
            Catch ex As Exception
                'do nothing exception happens if something is still using the file
                'will get cleaned up eventually
            End Try
        End If
        Return jss.Serialize(resp)

    End Function

    ''' <summary>
    ''' SiteNum and SiteType are both required, and NewStatus is passed through unchecked. Missing
    ''' fields give Failure with no message.
    ''' </summary>
    Public Function UpdateHousekeepingStatus(request As AppWebRequest) As String
        Dim resp As New Response
        Dim jss As New JavaScriptSerializer
        If Not IsAuthorized(request.CWConnectID) Then
            resp.Status = "Failure"
            resp.Message = "Authorization failure"
        Else
            If String.IsNullOrEmpty(request.SiteNum) Or String.IsNullOrEmpty(request.SiteType) Then
                resp.Status = "Failure"
            Else
                If HousekeepingManager.UpdateItem(New HousekeepingItem(request.SiteNum, request.SiteType, request.NewStatus)) Then
                    resp.Status = "Success"
                Else
                    resp.Status = "Failure"
                End If
            End If
        End If
        Return jss.Serialize(resp)
    End Function

    ''' <summary>
    ''' Returns plain text "Authorization failure" or an empty string for an unknown reservation,
    ''' and otherwise a JSON Response whose Status carries the outcome message.
    ''' </summary>
    Public Function EditReservation(request As AppWebRequest) As String
        If Not IsAuthorized(request.CWConnectID) Then
            Return "Authorization failure"
        End If
        Dim res = ReservationManager.GetReservation(request.ResNum)
        If res Is Nothing Then Return ""

        Dim responseMessage As String = "Success"
        ' Requested values go into these locals first. res keeps the stored values until
        ' availability is confirmed, which also lets the log messages quote the old values from
        ' res.
        Dim checkInDate As Date = res.CheckInDate
        Dim checkOutDate As Date = res.CheckOutDate
        Dim siteNum As String = res.RentalSpace.SiteNumber
        Dim siteType As String = res.RentalSpace.SiteType
        Dim logData As String = ""
        Dim dateChange As Boolean = False
        Dim siteChangeDateMsg As String = ""
        Dim dateChangeMsg As String = ""
        Dim coreDateChange As Boolean
        Dim siteChange As Boolean
        'check for rental space change
        If Not String.IsNullOrEmpty(request.SiteNum) Then
            ' A different SiteType with the same SiteNum also counts as a site change.
            If siteNum <> request.SiteNum Or siteType <> request.SiteType Then
                siteNum = request.SiteNum
                siteType = request.SiteType
                siteChange = True
            End If
        End If

        'check for checkin change
        If Not String.IsNullOrEmpty(request.CheckIn) Then
            ' A check-in value that does not parse as a date is ignored with no error.
            If IsDate(request.CheckIn) Then
                If checkInDate <> CDate(request.CheckIn) Then
                    checkInDate = CDate(request.CheckIn)
                    siteChangeDateMsg = "Checkin date change from " & res.CheckInDate & ", "
                    ' coreDateChange triggers an availability check, and dateChange triggers the
                    ' charge rebuild below. Head-count changes set only dateChange.
                    coreDateChange = True
                    dateChange = True
                End If

            End If
        Else

        End If

        'check for checkout date change
        If Not String.IsNullOrEmpty(request.CheckOut) Then
            If IsDate(request.CheckOut) Then
                If checkOutDate <> CDate(request.CheckOut) Then
                    checkOutDate = CDate(request.CheckOut)
                    dateChangeMsg = "Checkout date changed from " & res.CheckOutDate & ", "
                    coreDateChange = True
                    dateChange = True
                End If

            End If
        End If

        'check adult count
        If request.Adults > 0 AndAlso request.Adults <> res.Adults Then
            res.Adults = request.Adults
            logData &= "Adult count change, "
            dateChange = True
        End If
        ' As with adults, only positive counts are applied, so a count cannot be lowered to zero.
        ' Adult and child changes rebuild charges, while free child and pet changes only add log
        ' text.
        If request.Children > 0 AndAlso request.Children <> res.Children Then
            res.Children = request.Children
            logData &= "Child count change, "
            dateChange = True
        End If
        If request.FreeChildren > 0 AndAlso request.FreeChildren <> res.FreeChildren Then
            res.FreeChildren = request.FreeChildren
            logData &= "Free children count change, "
        End If
        If request.Pets > 0 AndAlso request.Pets <> res.Pets Then
            res.Pets = request.Pets
            logData &= "Pet count change, "
        End If

        ' Only a value of 1 sets the flag, and no value here clears it. An empty note object is
        ' created when none exists.
        If request.NeedsAttention = 1 Then
            If res.Notes Is Nothing Then
                res.Notes = New ReservationNote
            End If
            res.AttentionRequired = 1
        End If
        ' New note text seeds a new note object or is appended to the existing notes.
        If Not String.IsNullOrEmpty(request.NewNotes) Then
            If res.Notes Is Nothing Then
                res.Notes = New ReservationNote(request.NewNotes)
            Else
                res.Notes.AddNote(request.NewNotes)
            End If

        End If

        'process rental space
        Dim siteChangeSuccess As Boolean = False
        ' The new site is checked over the candidate dates, so a successful site change also
        ' commits any date change.
        If siteChange Then
            If ProcedureManager.SUCRSAvailable2(siteNum, siteType, checkInDate, checkOutDate, res.ReservationNumber) Then
                Dim site = SiteManager.GetSite(siteNum, siteType)
                logData &= "Rental space changed from " & res.RentalSpace.SiteNumber & ", "
                res.RentalSpace = site
                logData &= siteChangeDateMsg & dateChangeMsg
                res.CheckInDate = checkInDate
                res.CheckOutDate = checkOutDate
                siteChangeSuccess = True
            Else
                responseMessage = "Fail: Requested site is not available"
                siteChangeSuccess = False
            End If
        End If

        'if site check unsuccessful and dates not, try to change the dates
        If (Not siteChangeSuccess And coreDateChange) Then
            ' Runs when dates changed and the site was unchanged or unavailable, and checks the
            ' current site with the new dates. For example, if the requested site is taken but the
            ' current site is free for the new checkout, the dates are applied and the earlier
            ' "Fail" message is replaced with the "Success: Site not available..." message.
            If ProcedureManager.SUCRSAvailable2(res.RentalSpace.SiteNumber, res.RentalSpace.SiteType, checkInDate, checkOutDate, res.ReservationNumber) Then
                Dim selectedSite = SiteManager.GetSite(siteNum, siteType)
                res.CheckInDate = checkInDate
                res.CheckOutDate = checkOutDate
                logData &= siteChangeDateMsg & dateChangeMsg
                If siteChange Then
                    responseMessage = "Success: Site not available for selected dates, dates changed for current site"
                Else
                    responseMessage = "Success"
                End If
            Else
                responseMessage = "Fail: Requested dates are not available"
            End If
        End If

        ' Ends up holding the balance change rather than the previous balance, rounded to two
        ' decimals through Format. For example, a balance moving from 100 to 135.5 logs 35.5. It
        ' stays 0 when no charge rebuild happens.
        Dim PrevBalance As Single = 0
        If dateChange Then
            Dim taxable As Boolean = (res.NoTax = 0)
            Dim costList = CostManager.GetCosts(res, taxable, -1)
            Dim chargeList = CampChargeManager.GetCampCharges(costList, res.CheckInDate)
            ' Existing charges are deleted before the recomputed list is saved, so the balance
            ' read back reflects only the new charges.
            CampChargeManager.Delete(res.ReservationNumber)
            CampChargeManager.Save(chargeList)
            PrevBalance = res.Balance
            res.Balance = CampChargeManager.GetReservationBalance(res.ReservationNumber)
            PrevBalance = Format(res.Balance - PrevBalance, "#0.00")
        End If
        ' The save and log run even when an availability check failed, so notes, counts and the
        ' attention flag still persist. logData may be empty here.
        ReservationManager.SaveReservation(res, False)

        ResLogManager.saveItem(New ResLog(res.ReservationNumber, logData, PrevBalance, res.Balance))
        Dim jss As JavaScriptSerializer = New JavaScriptSerializer()
        Dim resp = New Response()
        resp.Status = responseMessage
        Return jss.Serialize(resp)
    End Function
    ''' <summary>
    ''' A recognized ListType supplies a fixed clause, and otherwise BuildResSearchWhereClause
    ''' builds one from the request. Returns an empty string for no rows, text for errors, and JSON
    ''' otherwise. When the search builder reports truncation, only the first 20 rows are
    ''' serialized.
    ''' </summary>
    Public Function GetReservationList(request As AppWebRequest) As String
        Dim resList As GuestReservationList
        Dim Truncated As Boolean
        Dim error1 As String
        Dim values As New DBParamList
        Dim errFlag As Boolean = False
        If IsAuthorized(request.CWConnectID) Then
            Dim where As String = GetQuickListWhereClause(request.ListType)
            If String.IsNullOrEmpty(where) Then
                where = BuildResSearchWhereClause(request, Truncated, error1, values)
            End If
            If Not String.IsNullOrEmpty(where) Then
                ' The flag is True for GuestsDueOut, whose clause is a complete SELECT with a
                ' UNION rather than a WHERE fragment.
                resList = WebReservationManager.GetReservationList(where, request.ListType = "GuestsDueOut", values)
            Else
                Return "Missing parameters"
            End If
        Else
            Return "Authorization failure"
        End If

        ' resList is always assigned here, because every path that skips the query has already
        ' returned.
        If resList.Count = 0 Then
            Return ""
        Else
            Dim js As New JavaScriptSerializer
            If Truncated Then
                Return js.Serialize(FilterResList(resList))
            Else
                Return js.Serialize(resList)
            End If

        End If

    End Function
    ''' <summary>
    ''' Reorders by ResNum, GuestID or Group. Any other sortType leaves the list as it is. ByRef
    ''' lets the caller's variable receive the new list.
    ''' </summary>
    Private Sub SortList(ByRef resList As ReservationList, sortType As String)

        Select Case sortType
            Case "ResNum"
                resList = resList.OrderBy(Function(x) x.ReservationNumber).ToList
            Case "GuestID"
                resList = resList.OrderBy(Function(x) x.Guest.GuestID).ToList
            Case "Group"
                resList = resList.OrderBy(Function(x) x.GroupReservationNumber).ToList
        End Select

    End Sub
    ''' <summary>
    ''' Copies entries in enumeration order and stops after the 20th. For example, 35 entries give
    ''' 20, and 5 entries give all 5.
    ''' </summary>
    Private Function FilterResList(resList As GuestReservationList) As GuestReservationList
        Dim resFilter As New GuestReservationList
        Dim cnt As Integer
        For Each res In resList
            cnt += 1
            resFilter.Add(res)
            If cnt >= 20 Then Exit For

        Next
        Return resFilter
    End Function
    ''' <summary>
    ''' Clauses use #...# date literals built from today's short date string. CheckedInOnline,
    ''' CheckedOutOnline and unknown names return an empty string, which sends the caller to the
    ''' search builder.
    ''' </summary>
    Public Function GetQuickListWhereClause(listName As String) As String
        Dim where As String = ""

        Select Case listName
            Case "GuestsDueIn"
                where = "WHERE checkin <= #" & Now.ToShortDateString & "# AND Maintenance = 0 AND status Is Null"
            Case "GuestsDueOut"
                ' First part: ungrouped reservations whose checkout is due. Second part: for each
                ' MasterResnum group, the member or members whose checkout equals the group's
                ' latest checkout, once that latest date is due.
                where = "SELECT a.resnum, a.groupname, a.checkout, a.checkIn , a.adults, a.children, a.pets, a.status, a.restype, a.siteNum, a.balance, a.GuestID " &
                        "FROM ReservTBL a " &
                        "WHERE Maintenance = 0 And checkout <= #" & Now.ToShortDateString() & "# And (status = 'Checked In' or status Is Null) AND MasterResnum is null " &
                        "Union " &
                        "SELECT  b.resnum, b.groupname, b.checkout, b.checkIn, b.adults, b.children, b.pets, b.status, b.restype, b.siteNum, b.balance, b.GuestID " &
                        "FROM ReservTbl b INNER Join(SELECT MasterResnum, MAX(Checkout) As mCheckout " &
                        "FROM ReservTbl " &
                        "Group By MasterResnum) e ON b.MasterResnum = e.MasterResnum And b.checkout = e.mCheckout " &
                        "WHERE e.MCheckout <= #" & Now.ToShortDateString() & "# And (status ='Checked In' or status is null)"
            Case "NeedsAttention"
                where = "WHERE AttentionRequired = 1 "
            Case "CurrentGuests"
                where = "WHERE status = 'Checked In' And (checkin <= #" & Now.ToShortDateString & "# And checkout >= #" & Now.ToShortDateString & "#)"
            Case "UnconfirmedWebRes"
                ' This clause ends with its own ORDER BY, so nothing can be appended after it.
                where = "WHERE WebOrderNumber > 0 AND GuestID > 0 AND checkin >= #" & Now.ToShortDateString & "# AND (Status <> 'Cancelled' or Status Is Null) " &
                        "AND ConfLetterPrinted = False ORDER BY webordernumber Asc"
            Case "CheckedInOnline"

            Case "CheckedOutOnline"

        End Select
        Return where
    End Function
    ''' <summary>
    ''' Plain text results, no password: "New Guest" when no guest has the email, "None" when the
    ''' categories are empty, and otherwise the stored categories string.
    ''' </summary>
    Public Function GetGuestCategories(request As AppWebRequest) As String
        Dim g = GuestManager.GetGuestByEmail(request.Email, False)
        If g Is Nothing Then Return "New Guest"
        If String.IsNullOrEmpty(g.GuestCategories) Then Return "None"
        Return g.GuestCategories
    End Function

    ''' <summary>
    ''' Lists each booked night for a site as yyyy-MM-dd, from the later of check-in and StartDate,
    ''' which defaults to now, up to the night before checkout.
    ''' </summary>
    Public Function GetSiteBookedDates(request As AppWebRequest) As String
        Dim siteCheck As Site = SiteManager.GetSite(request.SiteNum, request.SiteType)

        Dim dateList As New List(Of String)
        Dim startDate As Date = Now
        Dim endDate As Date?
        If siteCheck IsNot Nothing Then
            If request.StartDate IsNot Nothing Then
                If IsDate(request.StartDate) Then
                    startDate = CDate(request.StartDate)
                End If
            End If
            If request.EndDate IsNot Nothing Then
                If IsDate(request.EndDate) Then
                    endDate = CDate(request.EndDate)
                End If
            End If

            Dim resList = ReservationManager.GetReservationsBySite(request.SiteNum, request.SiteType, startDate, endDate)
            Dim dateLoop As Date
            For Each res In resList
                dateLoop = res.CheckInDate
                ' Clamping keeps nights before the requested start out of the list. For example,
                ' with the start on day 4, a stay from day 3 to day 6 yields days 4 and 5.
                If res.CheckInDate <= startDate Then
                    dateLoop = startDate
                End If
                While dateLoop < res.CheckOutDate
                    dateList.Add(Format(dateLoop, "yyyy-MM-dd"))
                    dateLoop = DateAdd(DateInterval.Day, 1, dateLoop)
                    ' The test follows the increment, so the EndDate night itself is included.
                    ' With EndDate on day 4 and a stay from day 3 to day 6, days 3 and 4 are
                    ' added, then day 5 exceeds the end and the loop exits.
                    If endDate.HasValue AndAlso dateLoop > endDate Then
                        Exit While
                    End If
                End While
            Next
            ' An empty result is sent as a single empty string. An unknown site gives "Invalid
            ' Request" with SiteDetail left as Nothing.
            If dateList.Count = 0 Then
                dateList.Add("")
            End If
        Else
            dateList.Add("Invalid Request")
        End If
        Dim jss As JavaScriptSerializer = New JavaScriptSerializer()
        ' Distinct removes nights that appear more than once when reservations overlap.
        Return jss.Serialize(New ReservedDateList() With {.ReservedDates = dateList.Distinct.ToList, .SiteDetail = siteCheck})

    End Function
End Module
