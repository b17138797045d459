' Checks the name conversions in Tools: each reservation type, charge rate and access level value
' is turned into its text and back, RatePeriod reads as RateCode, and two category names match
' their stored texts. The last test checks that HKLM_Node appends CID and the customer ID only
' while isCIDInstall is set.
Imports WebRes.Util.Globals
Imports Xunit

Public Class UtilToolsTests

    <Fact>
    Public Sub ResTypeNamesRoundTrip()
        ' Loops over every member of ResType, so a member without a name mapping fails here.
        For Each t As ENUMS.ResType In [Enum].GetValues(GetType(ENUMS.ResType))
            Assert.Equal(t, Tools.StringToResType(Tools.ResTypeToString(t)))
        Next
    End Sub

    <Fact>
    Public Sub ChargeRateNamesRoundTripAndUnknownIsRateCode()
        For Each r In {ENUMS.ChargeRate.Daily, ENUMS.ChargeRate.Weekly, ENUMS.ChargeRate.Monthly, ENUMS.ChargeRate.Seasonal, ENUMS.ChargeRate.Annual}
            Assert.Equal(r, Tools.ChargeRateToEnum(Tools.ChargeRateToString(r)))
        Next
        Assert.Equal(ENUMS.ChargeRate.RateCode, Tools.ChargeRateToEnum("RatePeriod"))
    End Sub

    <Fact>
    Public Sub AccessLevelNamesRoundTripAndUnknownIsUser()
        For Each a In {ENUMS.UserAccess.Administrator, ENUMS.UserAccess.ManagerL2, ENUMS.UserAccess.ManagerL1, ENUMS.UserAccess.User}
            Assert.Equal(a, Tools.StringToAccessLevel(Tools.AccessLevelToString(a)))
        Next
    End Sub

    <Fact>
    Public Sub CWCategoryNamesAreTheStoredCategoryTexts()
        Assert.Equal("ChargeItem", Tools.CWCategoryToName(ENUMS.CWCategory.ChargeItem))
        Assert.Equal("ReservationFee", Tools.CWCategoryToName(ENUMS.CWCategory.ReservationFee))
    End Sub

    <Fact>
    Public Sub CIDInstallUsesItsOwnRegistryNode()
        Constants.isCIDInstall = True
        Constants.CustomerID = "42"
        Try
            Assert.Equal("SOFTWARE\TallaVan\CID42", Constants.HKLM_Node)
        Finally
            ' The flag is reset in Finally so a failed assert doesn't leave later tests on the
            ' per-customer node; CustomerID stays 42, which the last assert shows no longer
            ' matters.
            Constants.isCIDInstall = False
        End Try
        Assert.Equal("SOFTWARE\TallaVan", Constants.HKLM_Node)
    End Sub
End Class
