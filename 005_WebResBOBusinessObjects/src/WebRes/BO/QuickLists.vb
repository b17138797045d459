Imports WebRes.BO.BusinessObjects
Namespace Global.WebRes.BO
''' <summary>
''' Holds the ready-made staff lists in the order they were added. The parameterized constructor
''' always puts the blank "No Quick List" entry at index 0, ahead of every query list.
''' </summary>
Public Class QuickLists
    Inherits List(Of WebRes.BO.QuickList)

    ''' <summary>
    ''' Leaves the collection empty, without even the blank entry, so callers that expect index 0 to
    ''' exist must use the other constructor.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Returns Nothing when no list has this name. If two lists share a name, the one added first
    ''' is returned.
    ''' </summary>
    Public Function FindByName(ByVal listName As String) As WebRes.BO.QuickList
        ' Finds the QuickList object having the passed name.
        Return Me.FirstOrDefault(Function(ql) ql.ListName = listName)
    End Function

    ''' <summary>
    ''' typeClause is pasted straight after a WHERE condition, so it must be empty or start with its
    ''' own connector, such as " AND ...". It is not added to the charge account, notification or
    ''' receivables queries. userID is used only by the receivables query. Date.Today is read once
    ''' here, so a collection built before midnight keeps filtering on the previous day until it is
    ''' rebuilt.
    ''' </summary>
    Public Sub New(ByVal typeClause As String, ByVal ignoreSeasonal As Boolean, ByVal userID As String)
        ' Constructor that loads all quicklists

        'Set up the various column lists
        Dim reservationListColumnList As New List(Of String)(New String() {"CheckIn", "Site", "ResNum", "GroupName", "LastName", "FirstName", "City", "State"})        'standard column list shown for reservations
        ' Lacks CheckIn and GroupName. It also serves "Guest Has Not Confirmed" further down.
        Dim accountListColumnList As New List(Of String)(New String() {"Site", "ResNum", "LastName", "FirstName", "City", "State"})        'standard column list shown for billing account holders

        'Include a blank list
        Me.Add(New QuickList("No Quick List", New List(Of String), String.Empty))

        'Set up the various queries for result lists
        'First, get a list of all reservations that have not yet checked in but should have done so
        Dim sqlCmd As String = "SELECT a.checkin,a.sitenum as Site, a.resnum, a.groupname, " & _
            "b.lastname, b.firstname, b.city, b.state FROM ReservTBL a " & _
            "Inner Join GuestHistoryTbl b On a.GuestID = b.GuestID " & _
            "WHERE checkin <= #" & Date.Today.ToShortDateString & "# AND Maintenance = 0 AND (status = '' or status Is Null)" & _
            typeClause
        ' Uses <= so guests whose arrival day has already passed stay listed. The "Today" list
        ' below keeps only an exact match.
        Me.Add(New QuickList("Guests Left to Check In", reservationListColumnList, sqlCmd))

        'Second, get a list of all reservations that should check in today but have not yet done so
        sqlCmd = "SELECT a.checkin,a.sitenum as Site, a.resnum, a.groupname, " & _
            "b.lastname, b.firstname, b.city, b.state FROM ReservTBL a " & _
            "Inner Join GuestHistoryTbl b On a.GuestID = b.GuestID " & _
            "WHERE checkin = #" & Date.Today.ToShortDateString & "# AND Maintenance = 0 AND (status = '' or status Is Null)" & _
            typeClause
        ' Same filters as the list above, but limited to check-ins due exactly today.
        Me.Add(New QuickList("Guests Left to Check In Today", reservationListColumnList, sqlCmd))

        'Third, get a list of all reservations that have not yet checked out but should have done so
        sqlCmd = "SELECT a.checkout, a.sitenum as Site, a.resnum, a.groupname, " & _
            "b.lastname, b.firstname, b.city, b.state FROM ReservTBL a " & _
            "Inner Join GuestHistoryTbl b On a.GuestID = b.GuestID " & _
            "WHERE Maintenance = 0 " & typeClause & " AND checkout <= #" & Date.Today.ToShortDateString & "# " & _
            "AND (status = 'Checked In' or status Is Null) " & _
            "AND MasterResnum is null Union " & _
            "SELECT c.checkout,c.sitenum, c.masterresnum, c.groupname, d.lastname, d.firstname, d.city, d.state " & _
            "FROM (ReservTbl c Inner Join GuestHistoryTbl d On c.GuestID = d.GuestID)" & _
            "INNER JOIN (SELECT MasterResnum, MAX(Checkout) as mCheckout " & _
            "FROM ReservTbl " & _
            "Group By MasterResnum) e ON c.MasterResnum = e.MasterResnum and c.checkout = e.mCheckout " & _
            "WHERE e.MCheckout <=#" & Date.Today.ToShortDateString & "# and (status ='Checked In' or status is null)"
        ' The first branch covers stays with no MasterResnum. The second returns one row per
        ' master from the reservation with the latest checkout, and puts the master number under
        ' the ResNum column, because UNION takes column names from the first SELECT. typeClause
        ' and the Maintenance test appear only in the first branch. Reservations of one master
        ' that share the latest checkout can each yield a row.
        Dim columns As New List(Of String)(New String() {"CheckOut", "Site", "ResNum", "GroupName", "LastName", "FirstName", "City", "State"})
        Me.Add(New QuickList("Guests Left to Check Out", columns, sqlCmd))

        'Fourth, get a list of all reservations that should have checked out today but have not yet done so
        sqlCmd = "SELECT a.checkout, a.sitenum as Site, a.resnum, a.groupname, " & _
            "b.lastname, b.firstname, b.city, b.state FROM ReservTBL a " & _
            "Inner Join GuestHistoryTbl b On a.GuestID = b.GuestID " & _
            "WHERE Maintenance = 0 " & typeClause & " AND checkout = #" & Date.Today.ToShortDateString & "# " & _
            "AND (status = 'Checked In' or status Is Null) " & _
            "AND MasterResnum is null Union " & _
            "SELECT c.checkout,c.sitenum, c.masterresnum, c.groupname, d.lastname, d.firstname, d.city, d.state " & _
            "FROM (ReservTbl c Inner Join GuestHistoryTbl d On c.GuestID = d.GuestID)" & _
            "INNER JOIN (SELECT MasterResnum, MAX(Checkout) as mCheckout " & _
            "FROM ReservTbl " & _
            "Group By MasterResnum) e ON c.MasterResnum = e.MasterResnum and c.checkout = e.mCheckout " & _
            "WHERE e.MCheckout =#" & Date.Today.ToShortDateString & "# and (status ='Checked In' or status is null)"
        ' Same two-branch shape as the previous list, with the latest checkout equal to today
        ' instead of on or before.
        columns = New List(Of String)(New String() {"CheckOut", "Site", "ResNum", "GroupName", "LastName", "FirstName", "City", "State"})
        Me.Add(New QuickList("Guests Left to Check Out Today", columns, sqlCmd))

        'Fifth, get a list of all reservations needing attention
        sqlCmd = "SELECT a.checkin, a.sitenum as Site, a.resnum, a.groupname, " & _
            "b.lastname, b.firstname, b.city, b.state FROM ReservTBL a " & _
            "Inner Join GuestHistoryTbl b On a.GuestID = b.GuestID " & _
            "WHERE AttentionRequired = 1 " & typeClause
        ' Has no date or status test, so any flagged reservation appears whatever its dates or
        ' state.
        Me.Add(New QuickList("Reservations Needing Attention", reservationListColumnList, sqlCmd))

        'Fifth, get a list of all reservations currently checked in
        sqlCmd = "SELECT a.checkin, a.sitenum as Site, a.resnum, a.groupname, " & _
            "b.lastname, b.firstname, b.city, b.state FROM ReservTBL a " & _
            "Inner Join GuestHistoryTbl b On a.GuestID = b.GuestID " & _
            "WHERE status = 'Checked In' And (checkin <= #" & Date.Today.ToShortDateString & "# " & _
            "And checkout >= #" & Date.Today.ToShortDateString & "#)" & typeClause
        ' A guest counts as current only when checked in and today falls within checkin to
        ' checkout, both days included.
        Me.Add(New QuickList("All Current Guests", reservationListColumnList, sqlCmd))

        'Sixth, get a list of all current guests registered at the daily rate
        sqlCmd = "SELECT a.checkin, a.sitenum as Site, a.resnum, a.groupname, " & _
            "b.lastname, b.firstname, b.city, b.state FROM ReservTBL a " & _
            "Inner Join GuestHistoryTbl b On a.GuestID = b.GuestID " & _
            "WHERE status = 'Checked In' AND ChargeRate = " & Util.Globals.ENUMS.ChargeRate.Daily & "" & typeClause
        ' Unlike "All Current Guests", the rate lists test only status and ChargeRate and have no
        ' date range.
        Me.Add(New QuickList("Current Daily Guests", reservationListColumnList, sqlCmd))

        'Second, get a list of current weekly guests
        sqlCmd = "SELECT a.checkin, a.sitenum as Site, a.resnum, a.groupname, " & _
            "b.lastname, b.firstname, b.city, b.state FROM ReservTBL a " & _
            "Inner Join GuestHistoryTbl b On a.GuestID = b.GuestID " & _
            "WHERE status = 'Checked In' AND ChargeRate = " & Util.Globals.ENUMS.ChargeRate.Weekly & "" & typeClause
        Me.Add(New QuickList("Current Weekly Guests", reservationListColumnList, sqlCmd))

        'Third, get a list of current monthly guests
        sqlCmd = "SELECT a.checkin, a.sitenum as Site, a.resnum, a.groupname, " & _
            "b.lastname, b.firstname, b.city, b.state FROM ReservTBL a " & _
            "Inner Join GuestHistoryTbl b On a.GuestID = b.GuestID " & _
            "WHERE status = 'Checked In' AND ChargeRate = " & Util.Globals.ENUMS.ChargeRate.Monthly & "" & typeClause
        Me.Add(New QuickList("Current Monthly Guests", reservationListColumnList, sqlCmd))

        'Fourth, get a list of current seasonal guests
        sqlCmd = "SELECT a.checkin, a.sitenum as Site, a.resnum, a.groupname, " & _
            "b.lastname, b.firstname, b.city, b.state FROM ReservTBL a " & _
            "Inner Join GuestHistoryTbl b On a.GuestID = b.GuestID " & _
            "WHERE status = 'Checked In' AND ChargeRate = " & Util.Globals.ENUMS.ChargeRate.Seasonal & "" & typeClause
        Me.Add(New QuickList("Current Seasonal Guests", reservationListColumnList, sqlCmd))

        'Fourth, get a list of current annual guests
        sqlCmd = "SELECT a.checkin, a.sitenum as Site, a.resnum, a.groupname, " & _
            "b.lastname, b.firstname, b.city, b.state FROM ReservTBL a " & _
            "Inner Join GuestHistoryTbl b On a.GuestID = b.GuestID " & _
            "WHERE status = 'Checked In' AND ChargeRate = " & Util.Globals.ENUMS.ChargeRate.Annual & "" & typeClause
        Me.Add(New QuickList("Current Annual Guests", reservationListColumnList, sqlCmd))

        'Sixth, get a list of all current group reservations used to consolidate multiple checkins
        sqlCmd = "SELECT a.checkin,a.sitenum, a.resnum, a.groupname, " & _
            "b.lastname, b.firstname, b.mi, b.city, b.state, b.GuestLists " & _
            "FROM ReservTBL a " & _
            "Inner Join GuestHistoryTbl b On a.GuestID = b.GuestID " & _
            "WHERE status = 'Checked In' AND GroupResnumTot > 1" & typeClause
        ' Only reservations whose GroupResnumTot exceeds 1 are listed. The query selects sitenum
        ' without the Site alias, unlike the lists above.
        Me.Add(New QuickList("Current Group Reservations", reservationListColumnList, sqlCmd))

        'Seventh, get a list of all future group reservations used to consolidate multiple checkins
        sqlCmd = "SELECT a.checkin,a.sitenum, a.resnum, a.groupname, " & _
            "b.lastname, b.firstname, b.mi, b.city, b.state, b.GuestLists " & _
            "FROM ReservTBL a " & _
            "Inner Join GuestHistoryTbl b On a.GuestID = b.GuestID " & _
            "WHERE GroupResnumTot > 1 AND (status = '' or status Is Null)" & _
            typeClause
        Me.Add(New QuickList("Future Group Reservations", reservationListColumnList, sqlCmd))

        'Eight, get a list of all current reservations showing a balance not equal to 0
        sqlCmd = "SELECT a.checkin,a.sitenum, a.resnum, a.groupname, b.lastname, b.firstname, b.mi, b.city, b.state, " & _
            "b.GuestLists " & _
            "FROM ReservTBL a " & _
            "Inner Join GuestHistoryTbl b On a.GuestID = b.GuestID " & _
            "WHERE balance <> 0 and status = 'Checked In' And (checkin <= #" & Date.Today.ToShortDateString & "# " & _
            "And checkout >= #" & Date.Today.ToShortDateString & "#)" & typeClause
        ' Both positive and negative balances qualify, since the test is <> 0.
        Me.Add(New QuickList("Checked In Reservations with a Balance", reservationListColumnList, sqlCmd))

        'Ninth, get a list of all future web reservations based on their web order number and having a valid guestID.  
        'Include any canceled reservations that have a valid web order number
        'Don't include any reservation linked to guest named webuser
        sqlCmd = "SELECT a.checkin, a.datemade as MadeOn, a.sitenum as Site, a.resnum, a.webordernumber as WebOrderNum, " & _
            "b.lastname, b.firstname, b.mi, b.city, b.state, b.GuestLists " & _
            "FROM ReservTBL a " & _
            "Inner Join GuestHistoryTbl b On a.GuestID = b.GuestID " & _
            "WHERE WebOrderNumber > 0 AND (a.GuestID > 0 OR a.GuestID = -2) AND checkin >= #" & Date.Today.ToShortDateString & "# " & _
            "AND (Status <> 'Cancelled' or Status Is Null)" & typeClause & " ORDER BY a.webordernumber Asc"
        ' This list also admits GuestID -2. The "Not Confirmed" list below takes only positive
        ' GuestIDs. A Null status is kept explicitly because a <> comparison is not true for Null.
        columns = New List(Of String)(New String() {"CheckIn", "MadeOn", "Site", "ResNum", "WebOrderNum", "LastName", "FirstName", "City", "State"})
        Me.Add(New QuickList("Web Reservation Activity - All Future", columns, sqlCmd))

        'Tenth, get a list of all future web reservations based on their web order number, have a valid guestID, and have not been confirmed yet.  
        'Do not include either canceled or checked in reservations that have a valid web order number
        'Don't include any reservation linked to guest named webuser
        sqlCmd = "SELECT a.checkin, a.datemade as MadeOn, a.sitenum as Site, a.resnum, a.webordernumber as WebOrderNum, " & _
            "b.lastname, b.firstname, b.mi, b.city, b.state, b.GuestLists " & _
            "FROM ReservTBL a " & _
            "Inner Join GuestHistoryTbl b On a.GuestID = b.GuestID " & _
            "WHERE WebOrderNumber > 0 AND a.GuestID > 0 AND checkin >= #" & Date.Today.ToShortDateString & "# " & _
            "AND ((Status <> 'Cancelled' and Status <> 'Checked In')or Status Is Null) AND ConfLetterPrinted = False " & typeClause & " ORDER BY a.webordernumber Asc"
        columns = New List(Of String)(New String() {"CheckIn", "MadeOn", "Site", "ResNum", "WebOrderNum", "LastName", "FirstName", "City", "State"})
        ' Drops both cancelled and checked-in reservations, and keeps only those where
        ' ConfLetterPrinted is False.
        Me.Add(New QuickList("Web Reservations - Not Confirmed", columns, sqlCmd))

        'Eleventh, get a list of all current reservations that have a statement due
        'Must include the most recent checkin date because there may be more than one reservation with the same master resnum visible due to seasonals
        If ignoreSeasonal Then
            ' Grouping by statement ResNum collapses several reservations under one account into a
            ' single row. Each Max() is taken on its own, so name, city and site need not come
            ' from the same reservation. The latest checkin is returned under the alias DateMade.
            ' The outer WHERE runs after grouping, so the latest NextStatementDate must be on or
            ' before today. This branch also drops seasonal-rate reservations and aliases the site
            ' as SiteNum.
            sqlCmd = "Select * FROM (SELECT Max(a.checkin) as DateMade, Max(a.SiteNum) AS SiteNum, " & _
            "MonthlyStatementsTbl.ResNum, Max(MonthlyStatementsTbl.NextStatementDate) AS StatementDate, " & _
            "Max(GuestHistoryTbl.LastName) AS LastName, Max(GuestHistoryTbl.FirstName) AS FirstName, " & _
            "Max(GuestHistoryTbl.MI) AS MI, Max(GuestHistoryTbl.City) AS City, " & _
            "Max(GuestHistoryTbl.State) AS State, Max(GuestHistoryTbl.GuestLists) AS GuestLists " & _
            "FROM MonthlyStatementsTbl INNER JOIN (ReservTbl a INNER JOIN GuestHistoryTbl ON a.GuestID = GuestHistoryTbl.GuestID) " & _
            "ON MonthlyStatementsTbl.ResNum = a.ResNum " & _
            "Where (a.Status = 'Checked In') AND a.ChargeRate<>" & Util.Globals.ENUMS.ChargeRate.Seasonal & _
            typeClause & " GROUP BY MonthlyStatementsTbl.ResNum " & _
            "ORDER BY MAX(monthlystatementstbl.nextstatementdate)) as SubQuery WHERE StatementDate <= #" & Date.Today.ToShortDateString & "#"
        Else
            sqlCmd = "Select * FROM (SELECT Max(a.checkin) as DateMade, Max(a.SiteNum) AS Site, " & _
                    "MonthlyStatementsTbl.ResNum, Max(MonthlyStatementsTbl.NextStatementDate) AS StatementDate, " & _
                "Max(GuestHistoryTbl.LastName) AS LastName, Max(GuestHistoryTbl.FirstName) AS FirstName, " & _
                "Max(GuestHistoryTbl.MI) AS MI, Max(GuestHistoryTbl.City) AS City, " & _
                "Max(GuestHistoryTbl.State) AS State, Max(GuestHistoryTbl.GuestLists) AS GuestLists " & _
                "FROM MonthlyStatementsTbl INNER JOIN (ReservTbl a INNER JOIN GuestHistoryTbl ON a.GuestID = GuestHistoryTbl.GuestID) " & _
                "ON MonthlyStatementsTbl.ResNum = a.ResNum " & _
                "Where (a.Status = 'Checked In')" & _
                typeClause & " GROUP BY MonthlyStatementsTbl.ResNum " & _
                "ORDER BY MAX(monthlystatementstbl.nextstatementdate)) as SubQuery WHERE StatementDate <= #" & Date.Today.ToShortDateString & "#"
        End If
        ' One column list serves both statement queries.
        columns = New List(Of String)(New String() {"Site", "ResNum", "StatementDate", "LastName", "FirstName", "City", "State"})
        Me.Add(New QuickList("Meter Readings / Statements to Create", columns, sqlCmd))

        'Twelfth, get the list of current open charge accounts
        sqlCmd = "SELECT GuestID, businessname, lastname, firstname, city, state, GuestLists FROM GuestHistoryTbl WHERE BusinessAccount = 1 AND AcctStatus = 'Open'"
        ' Has no typeClause and no date test. Open business accounts are listed from guest history
        ' alone.
        Me.Add(New QuickList("Open Charge Accounts", accountListColumnList, sqlCmd))

        'Sixteenth, get the list of all new notifications
        sqlCmd = "SELECT ID, DateTimeStamp as [Date], Sender, Category, Notification, Status " & _
            "FROM NotificationsTbl WHERE Status = 'New'"
        columns = New List(Of String)(New String() {"Date", "Category", "Notification", "Sender", "Status"})
        ' The brackets keep Date from being read as a keyword in the query.
        Me.Add(New QuickList("New Notifications", columns, sqlCmd))

        'Seventeenth, get the list of all notifications
        sqlCmd = "SELECT ID, DateTimeStamp, Sender, Category, Notification, Status FROM NotificationsTbl"
        columns = New List(Of String)(New String() {"Date", "Category", "Notification", "Sender", "Status"})
        Me.Add(New QuickList("All Notifications", columns, sqlCmd))

        'Eighteenth, get a list of all future reservations that have not yet checked in and haven't yet been confirmed by the guest
        sqlCmd = "SELECT a.checkin,a.sitenum, a.resnum, a.groupname, " & _
            "b.lastname, b.firstname, b.mi, b.city, b.state,b.GuestLists " & _
            "FROM ReservTBL a " & _
            "Inner Join GuestHistoryTbl b On a.GuestID = b.GuestID " & _
            "WHERE GuestConfirmDT is null AND checkin >= #" & Date.Today.ToShortDateString & "# AND Maintenance = 0 AND (status = '' or status Is Null)" & _
            typeClause & " ORDER by checkin"
        ' Takes reservations arriving today or later, not in maintenance, not yet checked in, and
        ' with no GuestConfirmDT. They are ordered by arrival.
        Me.Add(New QuickList("Guest Has Not Confirmed", accountListColumnList, sqlCmd))


        'Nineteenth get a list of all accounts receivable as of date
        sqlCmd = "Select r.Resnum, r.restype as sitetype, r.sitenum as Site, g.LastName, g.Firstname, g.City, g.State, " & _
            "r.checkin, r.checkout, format(f.RSCharges,'currency') as RentCharges, format(f.TotalDebits,'currency') as OtherCharges, " & _
            "format(f.Payments,'currency') as Payments, format(f.ARBalance,'currency') as ARBalance, g.GuestLists " & _
            "FROM ((ReservTbl r LEFT JOIN GuestHistoryTbl g on r.GuestID = g.guestid) " & _
            "LEFT JOIN tmpResFinancialInfo f on r.resnum = f.ResAcctNum) " & _
            "WHERE f.UserID = '" & Replace(userID, "'", "''") & "'"
        ' Single quotes in userID are doubled so the literal stays closed. The WHERE test on
        ' f.UserID discards unmatched rows of the LEFT JOIN, so only reservations with a
        ' tmpResFinancialInfo row for this user appear. Amounts come back already formatted as
        ' currency text.
        columns = New List(Of String)(New String() {"ResNum", "sitetype", "Site", "LastName", "FirstName", "CheckIn", "CheckOut", "RentCharges", "OtherCharges", "Payments", "ARBalance"})
        Me.Add(New QuickList("Accounts Receivable", columns, sqlCmd))
    End Sub
End Class
End Namespace
