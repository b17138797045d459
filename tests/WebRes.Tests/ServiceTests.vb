' Sends a plain search request to Service1.ProcessRequest, encrypted with Utilities.EncryptData,
' and decrypts the reply the same way to check that it lists only the sites free for the dates.
' The constructor builds a new database before each test. The test then adds two sites, a rate
' period with rates and one booking, and reloads the system setup so the service sees them.
Imports System.Reflection
Imports WebRes.BLL.BusinessLogic
Imports WebRes.BO.BusinessObjects
Imports WebRes.DB.Gateway
Imports WebRes.Util.Globals
Imports Xunit

''' <summary>
''' The service's request handling (Service1.ProcessRequest) as the web host drives it: requests and
''' replies encrypted with the key the service keeps in the registry.
''' </summary>
Public Class ServiceTests

    Public Sub New()
        TestDatabase.Create()
        ' A new key is handed to the web host: here, to a port on this machine where nothing listens.
        Tools.SetHKLMRegistryValue(Constants.HKLM_Node, "WebRequestURL", "http://127.0.0.1:9")
    End Sub

    <Fact>
    Public Sub EncryptedAvailabilityRequestListsTheFreeSites()
        TestDatabase.Insert("SiteTbl", "SiteNum", "A1", "SiteType", "Campsite", "UnitType", "RV", "StdOccup", 4, "MaxLength", 40, "MaxWidth", 12)
        TestDatabase.Insert("SiteTbl", "SiteNum", "A2", "SiteType", "Campsite", "UnitType", "RV", "StdOccup", 4, "MaxLength", 40, "MaxWidth", 12)
        TestDatabase.Insert("RatePeriods", "RPID", 1, "Name", "Summer", "Start", #6/1/2030#, "End", #6/30/2030#, "ResType", "Campsite", "RateType", "Standard", "6thFree", False, "7thFree", False)
        TestDatabase.Insert("Rates", "SiteNum", "A1", "SiteType", "Campsite", "RPID", 1, "Daily", 40, "Weekly", 245)
        TestDatabase.Insert("Rates", "SiteNum", "A2", "SiteType", "Campsite", "RPID", 1, "Daily", 40, "Weekly", 245)
        ' Booking A2 for the requested nights leaves A1 as the only free site.
        Assert.True(ReservationDB.AddItem(New Reservation With {.ReservationNumber = 1, .GroupReservationNumber = 1, .Adults = 2, .Guest = New Guest With {.GuestID = 5},
                                                                 .RentalSpace = New Site With {.SiteNumber = "A2", .SiteType = "Campsite"},
                                                                 .CheckInDate = #6/10/2030#, .CheckOutDate = #6/12/2030#}))
        Utilities.systemSetup = SystemSetupManager.GetSystemSetup()

        Using service As New Service1
            ' The private WebReservationsEnabled field is set directly, so the search is answered
            ' without running a maintenance round.
            GetType(Service1).GetField("WebReservationsEnabled", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(service, True)
            ' The leading 1 selects a search; dates are month/day/year and fall inside the rate
            ' period and the booking above.
            Dim request As String = "1SiteType=Campsite&InDate=06/10/2030&OutDate=06/12/2030&Elec=&Wat=&Sew=&Cab=&Phone=&Amps=&showall=yes&riglength=32&rigwidth=8&rigtype=Camper&WONum=2076074&groupname=&groupresnum=&campsitetype=Any&reservebytype=0&rigamps=30&pets=0&2ndAC=0"
            Dim encryptedReply As String = service.ProcessRequest(Utilities.EncryptData(request))
            Dim reply As String = Utilities.DecryptData(encryptedReply)
            ' No angle bracket in the raw reply shows it comes back encrypted, not as plain XML.
            Assert.DoesNotContain("<", encryptedReply)
            Assert.Contains(">A1<", reply)
            Assert.DoesNotContain(">A2<", reply)
        End Using
    End Sub

End Class
