' Exercises the management app's requests through the same Send path as the guest app, adding the
' Auth fragment wherever a request must prove the connect password. Each fact starts from a fresh
' database holding two campsites priced by one rate period with zero taxes, one guest and one
' reservation. Extra reservations are added through ReservationDB.AddItem. Replies are checked as
' text, and side effects are read back through managers or direct SELECTs on the log, notification
' and reservation tables.
Imports WebRes.BLL.BusinessLogic
Imports WebRes.BO.BusinessObjects
Imports WebRes.DB.Database
Imports WebRes.DB.Gateway
Imports WebRes.Util.Globals
Imports Xunit

''' <summary>
''' The management app's JSON requests (ManagementTools) through Service1.ProcessRequest; they
''' carry CWConnectID, checked against the SystemData item CWConnectPW.
''' </summary>
Public Class ManagementTests

    ''' <summary>
    ''' This fragment is spliced into requests after a comma and must equal the CWConnectPW value
    ''' seeded in the constructor; a different value gets Authorization failure.
    ''' </summary>
    Private Const Auth As String = """CWConnectID"":""mgmt-pw"""

    Public Sub New()
        TestDatabase.Create()
        Tools.SetHKLMRegistryValue(Constants.HKLM_Node, "WebRequestURL", "http://127.0.0.1:9")
        TestDatabase.Insert("AppSystem", "ID", "CWConnectPW", "Data", "mgmt-pw")
        ' Date rate rules are switched off, so a stay is priced only from the rate period and the
        ' Rates rows.
        TestDatabase.Insert("AppSystem", "ID", "EnableDateRateRules", "Data", "0")
        ' A1 starts Dirty and A2 Clean, which is what the housekeeping fact relies on. Every tax
        ' flag is zero, so recomputed balances carry no tax.
        TestDatabase.Insert("SiteTbl", "SiteNum", "A1", "SiteType", "Campsite", "UnitType", "RV", "StdOccup", 4, "HKStatus", "Dirty", "Tax1", 0, "Tax2", 0, "Tax3", 0)
        TestDatabase.Insert("SiteTbl", "SiteNum", "A2", "SiteType", "Campsite", "UnitType", "RV", "StdOccup", 4, "HKStatus", "Clean", "Tax1", 0, "Tax2", 0, "Tax3", 0)
        ' The period runs from 30 days ago to 60 days ahead, so it covers every stay the facts
        ' create, up to 65 days out.
        TestDatabase.Insert("RatePeriods", "RPID", 1, "Name", "Season", "Start", Today.AddDays(-30), "End", Today.AddDays(60), "ResType", "Campsite", "RateType", "Standard", "6thFree", False, "7thFree", False)
        TestDatabase.Insert("Rates", "SiteNum", "A1", "SiteType", "Campsite", "RPID", 1, "Daily", 40, "Weekly", 245)
        ' A2 costs 50.00 a night, against 40.00 on A1, so moving a stay between them changes its
        ' charges.
        TestDatabase.Insert("Rates", "SiteNum", "A2", "SiteType", "Campsite", "RPID", 1, "Daily", 50, "Weekly", 300)
        TestDatabase.Insert("TaxTbl", "EffectivityDate", #1/1/2020#, "Tax1", 0, "Tax2", 0, "Tax3", 0)
        ' The apostrophe in the last name tests quoting in the name search and escaping in the
        ' JSON reply. GuestLists holds the pipe-separated categories that GuestCategories returns.
        TestDatabase.Insert("GuestHistoryTbl", "GuestID", 5, "FirstName", "Jane", "LastName", "O'Hara", "Email", "jane@mail.example", "GuestLists", "Member|Returning")
        AddReservation(1, "A1", Today, Today.AddDays(2))
        ' Reloaded after the seeding so the service reads this system data.
        Utilities.systemSetup = SystemSetupManager.GetSystemSetup()
    End Sub

    ''' <summary>
    ''' Adds a reservation through the data-access layer and asserts the insert succeeded. All
    ''' reservations belong to guest 5 on a campsite with two adults, and each gets an empty note
    ''' row.
    ''' </summary>
    Private Shared Sub AddReservation(resNum As Integer, site As String, checkIn As Date, checkOut As Date)
        Assert.True(ReservationDB.AddItem(New Reservation With {.ReservationNumber = resNum, .GroupReservationNumber = resNum, .Adults = 2, .GroupName = "N/A",
                                                                 .Guest = New Guest With {.GuestID = 5}, .RentalSpace = New Site With {.SiteNumber = site, .SiteType = "Campsite"},
                                                                 .CheckInDate = checkIn, .CheckOutDate = checkOut, .ReservationStatus = Nothing}))
        TestDatabase.Insert("ResNotesTbl", "ResNum", resNum, "Notes", "")
    End Sub

    ''' <summary>
    ''' Counts occurrences by how much the text shrinks when they are removed. For example, text
    ''' "abcab" with part "ab": (5 - 1) \ 2 = 2. Part must not be empty, or the integer division
    ''' throws.
    ''' </summary>
    Private Shared Function Count(text As String, part As String) As Integer
        Return (text.Length - text.Replace(part, "").Length) \ part.Length
    End Function

    <Fact>
    Public Sub MgmtReservationsGivesAQuickListOrASearch()
        ' Reservation 2 starts in five days on A2 and reservation 3 ends today on A1, so each
        ' falls on one side of today.
        AddReservation(2, "A2", Today.AddDays(5), Today.AddDays(7))
        AddReservation(3, "A1", Today.AddDays(-2), Today)

        ' Reservation 1 checks in today, so it is due in; reservation 2 is five days out and is
        ' not.
        Dim dueIn As String = Send("{""RequestType"":""MgmtReservations"",""ListType"":""GuestsDueIn""," & Auth & "}")
        Dim dueOut As String = Send("{""RequestType"":""MgmtReservations"",""ListType"":""GuestsDueOut""," & Auth & "}")
        ' A partial last name plus site A2 and a start date of today. Reservation 1 is on A1, so
        ' only reservation 2 should match.
        Dim found As String = Send("{""RequestType"":""MgmtReservations"",""LastName"":""O'H"",""SiteNum"":""A2"",""StartDate"":""" & Today.ToString("MM/dd/yyyy") & """," & Auth & "}")

        Assert.Contains("""ReservationNumber"":1,", dueIn)
        Assert.DoesNotContain("""ReservationNumber"":2,", dueIn)
        Assert.Contains("""ReservationNumber"":3,", dueOut)
        Assert.DoesNotContain("""ReservationNumber"":1,", dueOut)
        ' Dates in this reply are written as yyyy-MM-dd, while the request sent MM/dd/yyyy.
        Assert.Contains("""ReservationNumber"":2,""CheckIn"":""" & Today.AddDays(5).ToString("yyyy-MM-dd") & """", found)
        Assert.Contains("""LastName"":""O\u0027Hara""", found)
        Assert.Equal(1, Count(found, """ReservationNumber"""))
    End Sub

    <Fact>
    Public Sub MgmtReservationsSearchByNameKeepsTheFirst20()
        For resNum As Integer = 2 To 21
            ' Reservations 2 to 21 each span two nights starting 3n days ahead, for example 2 from
            ' day 6 to 8 and 3 from day 9 to 11, so none overlap. That gives guest 5 twenty-one
            ' stays.
            AddReservation(resNum, "A2", Today.AddDays(resNum * 3), Today.AddDays(resNum * 3 + 2))
        Next

        ' A search by name alone returns 20 of the 21 stays; adding a start date of today returns
        ' all 21.
        Assert.Equal(20, Count(Send("{""RequestType"":""MgmtReservations"",""LastName"":""O'Hara""," & Auth & "}"), """ReservationNumber"""))
        Assert.Equal(21, Count(Send("{""RequestType"":""MgmtReservations"",""LastName"":""O'Hara"",""StartDate"":""" & Today.ToString("MM/dd/yyyy") & """," & Auth & "}"), """ReservationNumber"""))
    End Sub

    <Fact>
    Public Sub MgmtReservationsWithoutSearchFieldsOrMatches()
        ' With no list type and no search field the reply is the plain text Missing parameters,
        ' not JSON.
        Assert.Equal("Missing parameters", Send("{""RequestType"":""MgmtReservations""," & Auth & "}"))
        ' A search with no match returns an empty string.
        Assert.Equal("", Send("{""RequestType"":""MgmtReservations"",""LastName"":""Smith""," & Auth & "}"))
    End Sub

    <Fact>
    Public Sub EditResMovesTheSiteRecomputesTheChargesAndLogs()
        ' Changes site, adult count, notes and the attention flag in one request.
        Dim reply As String = Send("{""RequestType"":""EditRes"",""ResNum"":1,""SiteNum"":""A2"",""SiteType"":""Campsite"",""Adults"":3,""NewNotes"":""Late arrival"",""NeedsAttention"":1," & Auth & "}")

        Assert.Equal("{""Status"":""Success"",""Message"":null}", reply)
        Dim res As Reservation = ReservationManager.GetReservation(1)
        ' The balance is recomputed for the new site: two nights at A2's 50.00 with zero tax is
        ' 100.
        Assert.Equal({"A2", "3", "1", "100"}, {res.RentalSpace.SiteNumber, CStr(res.Adults), CStr(res.AttentionRequired), CStr(res.Balance)})
        Assert.Contains("Late arrival", res.Notes.Note)
        ' The first log row of reservation 1 records the site it was moved from.
        Assert.Contains("Rental space changed from A1", CStr(New DataAccess().GetTable("Select Description FROM ResLogTbl WHERE ResNum = 1").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub EditResRefusesABookedSiteOrBookedDates()
        AddReservation(2, "A2", Today, Today.AddDays(2))
        ' Reservation 2 takes A2 on the same dates, and reservation 3 takes A1 from day 3 to day
        ' 5.
        AddReservation(3, "A1", Today.AddDays(3), Today.AddDays(5))

        Assert.Contains("Fail: Requested site is not available", Send("{""RequestType"":""EditRes"",""ResNum"":1,""SiteNum"":""A2"",""SiteType"":""Campsite""," & Auth & "}"))
        ' Extending the check-out to day 4 would overlap reservation 3, which starts on day 3.
        Assert.Contains("Fail: Requested dates are not available", Send("{""RequestType"":""EditRes"",""ResNum"":1,""CheckOut"":""" & Today.AddDays(4).ToString("MM/dd/yyyy") & """," & Auth & "}"))
        Dim res As Reservation = ReservationManager.GetReservation(1)
        ' After both refusals the reservation keeps A1 and its original check-out.
        Assert.Equal({"A1", Today.AddDays(2).ToString("d")}, {res.RentalSpace.SiteNumber, res.CheckOutDate.ToString("d")})
    End Sub

    <Fact>
    Public Sub NotificationIsSaved()
        ' This request carries no CWConnectID and is still accepted and saved.
        Assert.Equal("{""Status"":""Success"",""Message"":null}", Send("{""RequestType"":""Notification"",""Category"":""Check In"",""Sender"":""Site A1"",""Msg"":""Arrived""}"))
        ' The joined columns come back in SELECT order: sender, message, category.
        Assert.Equal("Site A1|Arrived|Check In", String.Join("|", New DataAccess().GetTable("Select Sender, Notification, Category FROM NotificationsTbl").Rows(0).ItemArray))
    End Sub

    <Fact>
    Public Sub HouseKeepingListAndStatusUpdate()
        ' Only sites in the Dirty state are listed, so A2, which is Clean, is absent.
        Assert.Contains("""SiteNumber"":""A1"",""Status"":""Dirty""", Send("{""RequestType"":""HouseKeepingList""," & Auth & "}"))
        Assert.Equal("{""Status"":""Success"",""Message"":null}", Send("{""RequestType"":""UpdateHKStatus"",""SiteNum"":""A1"",""SiteType"":""Campsite"",""NewStatus"":""Clean""," & Auth & "}"))
        ' Once A1 is Clean no site remains to list, and the reply is an empty JSON array.
        Assert.Equal("[]", Send("{""RequestType"":""HouseKeepingList""," & Auth & "}"))
    End Sub

    <Fact>
    Public Sub MgmtConfirmResMailsTheLetterAndMarksItPrinted()
        ' The confirmation letter texts and an office address are seeded, and the setup is
        ' reloaded after them so the service reads them.
        TestDatabase.Insert("AppSystem", "ID", "ConfirmLetterSiteText", "BigData", "See you soon")
        TestDatabase.Insert("AppSystem", "ID", "ConfirmLetterCabinText", "BigData", "")
        Call New DataAccess().ExecuteNonQuery("Update SystemTbl Set Email = 'office@campground.example'")
        Utilities.systemSetup = SystemSetupManager.GetSystemSetup()

        Dim reply As String = Send("{""RequestType"":""MgmtConfirmRes"",""ResNum"":1,""NeedsAttention"":0,""Employee"":""Desk""," & Auth & "}")

        Assert.Equal("{""Status"":""Success"",""Message"":null}", reply)
        Assert.True(ReservationManager.GetReservation(1).ConfirmationLetterPrinted)
        ' The first log row records who sent the confirmation, using the Employee field of the
        ' request.
        Assert.Equal("Confirmation sent via CWConnect|Desk", String.Join("|", New DataAccess().GetTable("Select Description, Employee FROM ResLogTbl WHERE ResNum = 1").Rows(0).ItemArray))
    End Sub

    <Fact>
    Public Sub ReservedDatesListsTheBookedNightsOfTheSite()
        Dim reply As String = Send("{""RequestType"":""ReservedDates"",""SiteNum"":""A1"",""SiteType"":""Campsite""}")
        ' Only booked nights are listed: a two-day stay yields today and tomorrow, not the
        ' check-out day.
        Assert.Contains("""ReservedDates"":[""" & Today.ToString("yyyy-MM-dd") & """,""" & Today.AddDays(1).ToString("yyyy-MM-dd") & """]", reply)
        Assert.Contains("""SiteNumber"":""A1""", reply)
    End Sub

    <Fact>
    Public Sub GuestCategoriesOfTheGuest()
        Assert.Equal("Member|Returning", Send("{""RequestType"":""GuestCategories"",""Email"":""jane@mail.example""}"))
    End Sub

    <Fact>
    Public Sub UnknownItemsAreAnswered()
        ' An unknown reservation gets an empty string.
        Assert.Equal("", Send("{""RequestType"":""EditRes"",""ResNum"":99," & Auth & "}"))
        ' A missing site number gets a Failure status.
        Assert.Contains("""Status"":""Failure""", Send("{""RequestType"":""UpdateHKStatus"",""NewStatus"":""Clean""," & Auth & "}"))
        ' An unknown site gets the text Invalid Request inside the ReservedDates array.
        Assert.Contains("""ReservedDates"":[""Invalid Request""]", Send("{""RequestType"":""ReservedDates"",""SiteNum"":""Z9"",""SiteType"":""Campsite""}"))
        ' An unknown address gets the plain text New Guest.
        Assert.Equal("New Guest", Send("{""RequestType"":""GuestCategories"",""Email"":""nobody@mail.example""}"))
    End Sub

    <Fact>
    Public Sub AWrongConnectIDIsRefused()
        ' Six request types, each with the wrong connect ID. The EditRes request would set four
        ' adults and the Notification request would add a row.
        For Each request In {"""MgmtReservations"",""ListType"":""GuestsDueIn""", """EditRes"",""ResNum"":1,""Adults"":4", """Notification"",""Category"":""Maintenance"",""Msg"":""Leak""",
                             """HouseKeepingList""", """UpdateHKStatus"",""SiteNum"":""A1"",""SiteType"":""Campsite"",""NewStatus"":""Clean""", """MgmtConfirmRes"",""ResNum"":1"}
            Assert.Contains("Authorization failure", Send("{""RequestType"":" & request & ",""CWConnectID"":""wrong""}"))
        Next
        ' Neither the edit nor the notification took effect.
        Assert.Equal(2, ReservationManager.GetReservation(1).Adults)
        Assert.Equal(0, New DataAccess().GetTable("Select * FROM NotificationsTbl").Rows.Count)
    End Sub

End Class
