''' <summary>
''' Sample data that several job tests share.
''' </summary>
Public Module SampleData

    ''' <summary>
    ''' Campsites A1 (RV, 30/50 amps, up to 40 ft), A2 (RV, 30 amps, no electric), A3 (RV, 50 amps), A4 (RV,
    ''' 30 amps, up to 25 ft) and T1 (Tent, 30 amps), with water, sewer and the other grid columns;
    ''' one Standard rate period, June 2030, at 40.00 a night (245.00 a week); date rate rules off.
    ''' </summary>
    Public Sub AddSites()
        TestDatabase.Insert("AppSystem", "ID", "EnableDateRateRules", "Data", "0")
        For Each site As Object() In {({"A1", "RV", True, "30/50", 40, 1}), ({"A2", "RV", False, "30", 40, 2}), ({"A3", "RV", True, "50", 40, 3}), ({"A4", "RV", True, "30", 25, 4}), ({"T1", "Tent", True, "30", 0, 5})}
            TestDatabase.Insert("SiteTbl", "SiteNum", site(0), "SiteType", "Campsite", "UnitType", site(1), "HookupElec", site(2), "HookupElecAmps", site(3),
                                "HookupWater", True, "HookupSewer", True, "HookupCable", False, "HookupPhone", False, "SiteAccess", 0, "Location", "North",
                                "Amenities", "", "AccessTypes", "", "StdOccup", 4, "MaxOccup", 6, "MaxLength", site(4), "MaxWidth", 0, "Order", 1, "Letter", "", "Number", site(5))
            TestDatabase.Insert("Rates", "SiteNum", site(0), "SiteType", "Campsite", "RPID", 1, "Daily", 40, "Weekly", 245)
        Next
        TestDatabase.Insert("RatePeriods", "RPID", 1, "Name", "Summer", "Start", #6/1/2030#, "End", #6/30/2030#, "ResType", "Campsite", "RateType", "Standard", "6thFree", False, "7thFree", False)
    End Sub

    ''' <summary>
    ''' A request as the web host sends it: encrypted, through Service1.ProcessRequest; the reply decrypted.
    ''' </summary>
    Public Function Send(request As String) As String
        Using service As New Service1
            Return Utilities.DecryptData(service.ProcessRequest(Utilities.EncryptData(request)))
        End Using
    End Function

End Module
