' Manages rental sites, with lookups forwarded to DB.Gateway.SiteDB and Save running ValidateSite
' before writing. The unit type, access type and location lists come from '|'-delimited columns of
' the first SystemTbl row. The private validators re-read those lists on every call and match
' against trimmed entries. GetAvailableSites returns at most one site, chosen by site number.
Imports WebRes.BO.BusinessObjects
Imports WebRes.Util
Imports WebRes.DB.Gateway

Public Class SiteManager
    Public Shared Function GetDistinctSiteTypes() As BO.BusinessObjects.SiteList
        Return DB.Gateway.SiteDB.GetDistictSiteTypes
    End Function

    ''' <summary>Get the rental space setup</summary>
    Public Shared Function GetRentalSpaceSetup() As RentalSpaceSetup
        ' Same gateway call as RentalSpaceSetupManager.GetRentalSpaceSetup.
        Return DB.Gateway.RentalSpaceSetupDB.GetItem()
    End Function

    Public Shared Function GetSite(ByVal SiteNumber As String, ByVal siteType As String) As BO.BusinessObjects.Site
        Return DB.Gateway.SiteDB.GetItem(SiteNumber, siteType)
    End Function

    Public Shared Function GetAllSites() As SiteList
        Return DB.Gateway.SiteDB.GetAllItems
    End Function

    Public Shared Function GetAllSitesByType(ByVal siteType As String) As SiteList
        Return DB.Gateway.SiteDB.GetAllItemsByType(siteType)
    End Function

    Public Shared Function GetAllSitesByTypeUnit(ByVal siteType As String, ByVal unitType As String) As SiteList
        Return DB.Gateway.SiteDB.GetAllItemsByTypeUnit(siteType, unitType)
    End Function

    ''' <summary>
    ''' Only an explicit SiteNumber is searched, with SpaceType used as the site type. Without a
    ''' site number, or when no site matches, the list comes back empty. Example: criteria 12 and RV
    ''' yield a one-item list if site 12 of type RV exists.
    ''' </summary>
    Public Shared Function GetAvailableSites(ByVal criteria As BO.BusinessObjects.SearchCriteria) As SiteList

        Dim availableSites As New SiteList
        Dim s As BO.BusinessObjects.Site

        If Not (String.IsNullOrEmpty(criteria.SiteNumber)) Then
            s = GetSite(criteria.SiteNumber, criteria.SpaceType)
            If s IsNot Nothing Then availableSites.Add(s)
        End If

        Return availableSites

    End Function

    Public Shared Function SiteExists(ByVal siteNumber As String, ByVal siteType As String) As Boolean
        Return DB.Gateway.SiteDB.SiteExists(siteNumber, siteType)
    End Function

    Public Shared Function GetStandardOccupancy(ByVal siteNumber As String, ByVal sitetype As String) As Integer
        Dim s As BO.BusinessObjects.Site = DB.Gateway.SiteDB.GetItem(siteNumber, sitetype)
        ' -1 signals that no site matched, whereas a site that passes ValidateSite has an
        ' occupancy of at least 1.
        If s IsNot Nothing Then Return s.StandardOccupancy Else Return -1
    End Function

    Public Shared Function GetChargeRate(ByVal chargeRate As Globals.ENUMS.ChargeRate, ByVal siteNumber As String, ByVal SiteType As String, ByVal RatePeriodID As Integer) As Single
        Return DB.Gateway.SiteDB.GetChargeRate(chargeRate, siteNumber, SiteType, RatePeriodID)
    End Function

    Public Shared Function GetSiteDescription(ByVal siteType As String, ByVal siteSubType As String) As SiteTypeDescription
        Return DB.Gateway.SiteDB.GetSiteTypeDescription(siteType, siteSubType)
    End Function

    Public Shared Function Save(ByVal site As BO.BusinessObjects.Site) As Boolean
        Dim valid As Boolean
        Dim success As Boolean

        valid = ValidateSite(site)
        ' An invalid site leaves this method as ValidationException thrown by ValidateSite.
        ' success is set to True once SaveItem returns.
        If valid Then DB.Gateway.SiteDB.SaveItem(site) : success = True Else success = False

        Return success
    End Function

    ''' <summary>Get the unique UnitTypes List</summary>
    ''' <returns class="Collection">The List of unique UnitTypes</returns>
    ''' <remarks></remarks>
    Public Shared Function GetUnitTypes() As Collection
        Dim database As New DB.Gateway.DatabaseDB
        Dim col As New Collection
        Dim names As String
        Dim sql As String

        ' Only the first SystemTbl row is read, and its SiteTypes value holds the unit types
        ' separated by '|'.
        sql = "Select top 1 SiteTypes FROM SystemTbl"

        names = database.GetSingleStringValue(sql, "SiteTypes")

        ' Entries are added untrimmed and empty segments are kept: 'RV| Tent||Cabin' gives 'RV', '
        ' Tent', '' and 'Cabin', and the validators trim when comparing. A null or empty column
        ' gives an empty collection.
        If Not String.IsNullOrEmpty(names) Then
            Dim name() As String = Split(names, "|")
            For x As Integer = 0 To name.GetUpperBound(0)
                col.Add(name(x))
            Next
        End If

        Return col
    End Function

    ''' <summary>Get the unique AccessTypes List</summary>
    ''' <returns class="Collection">The List of unique AccessTypes</returns>
    ''' <remarks></remarks>
    Public Shared Function GetAccessTypes() As Collection
        Dim col As New Collection
        Dim accessTypes As String
        Dim sql As String
        Dim database As New DB.Gateway.DatabaseDB

        ' Access types come from the SiteUnitTypes column and are split the same way as in
        ' GetUnitTypes.
        sql = "Select top 1 SiteUnitTypes FROM SystemTbl"

        accessTypes = database.GetSingleStringValue(sql, "SiteUnitTypes")

        If Not String.IsNullOrEmpty(accessTypes) Then
            Dim aType() As String = Split(accessTypes, "|")
            For x As Integer = 0 To aType.GetUpperBound(0)
                col.Add(aType(x))
            Next
        End If

        Return col
    End Function

    ''' <summary>Get the unique Locations List</summary>
    ''' <returns class="Collection">The List of unique Locations</returns>
    ''' <remarks></remarks>
    Public Shared Function GetLocations() As Collection
        Dim col As New Collection
        Dim locations As String
        Dim sql As String
        Dim database As New DB.Gateway.DatabaseDB

        ' Locations are split from the Locations column in the same way.
        sql = "Select top 1 Locations FROM SystemTbl"

        locations = database.GetSingleStringValue(sql, "Locations")

        If Not String.IsNullOrEmpty(locations) Then
            Dim area() As String = Split(locations, "|")
            For x As Integer = 0 To area.GetUpperBound(0)
                col.Add(area(x))
            Next
        End If

        Return col
    End Function

    ''' <summary>
    ''' Reloads the unit type list on each call and compares the untrimmed argument with each
    ''' trimmed entry. No match, including an empty list, returns False.
    ''' </summary>
    Private Shared Function ValidateUnitType(ByVal unitType As String) As Boolean
        Dim unitTypes As Collection
        Dim validated As Boolean

        unitTypes = GetUnitTypes()

        For Each unit As String In unitTypes
            If unitType = unit.Trim Then validated = True : Exit For
        Next

        Return validated

    End Function

    ''' <summary>
    ''' The argument may itself be '|'-delimited, and every part must equal some trimmed stored
    ''' access type. The loop stops at the first unmatched part. Example: with stored 'Pull| Back',
    ''' input 'Pull|Side' matches Pull, fails on Side, and returns False.
    ''' </summary>
    Private Shared Function ValidateAccessType(ByVal accessTypes As String) As Boolean
        Dim aTypes As Collection
        Dim validated As Boolean
        Dim s() As String

        aTypes = GetAccessTypes()

        s = Split(accessTypes, "|")
        For x As Integer = 0 To s.GetUpperBound(0)
            validated = False
            For Each itm As String In aTypes
                If s(x) = itm.Trim Then validated = True : Exit For
            Next
            If Not validated Then Exit For
        Next

        Return validated
    End Function

    ''' <summary>
    ''' Same matching rule as ValidateUnitType, applied to the location list.
    ''' </summary>
    Private Shared Function ValidateLocation(ByVal location As String) As Boolean
        Dim locations As Collection
        Dim validated As Boolean

        locations = GetLocations()

        For Each loc As String In locations
            If location = loc.Trim Then validated = True : Exit For
        Next

        Return validated
    End Function

    ''' <summary>
    ''' Requires a site number, a site type and a standard occupancy of at least 1. The first rule
    ''' broken throws ValidationException with the matching Site message; otherwise the method
    ''' returns True.
    ''' </summary>
    Public Shared Function ValidateSite(ByVal site As BO.BusinessObjects.Site) As Boolean
        Dim success As Boolean

        If String.IsNullOrEmpty(site.SiteNumber) Then Throw New ValidationException(BLL.BusinessLogic.Vocab.Validation.Site.SiteNumberRequired)

        If String.IsNullOrEmpty(site.SiteType) Then Throw New ValidationException(BLL.BusinessLogic.Vocab.Validation.Site.SiteTypeRequired)

        If site.StandardOccupancy < 1 Then Throw New ValidationException(BLL.BusinessLogic.Vocab.Validation.Site.StdOccupancyRequired)

        success = True

        Return success
    End Function

    Private Function BuildAvailibilityQuery(ByVal searchCriteria As BO.BusinessObjects.SearchCriteria) As String
        Dim SQL As String = ""
        Dim usesAccess As Boolean = searchCriteria.Acccessability.UsesAccessability
        Dim usesHookups As Boolean = searchCriteria.HookUps.HookupsUsed
        Dim isSpaceType As Boolean = Not String.IsNullOrEmpty(searchCriteria.SpaceType)
        Dim isLocation As Boolean = Not String.IsNullOrEmpty(searchCriteria.Location)
        Dim siteQuery As String = Globals.ReservationTools.GetSiteQuery(usesHookups, usesAccess, isSpaceType, isLocation)

        Return SQL
    End Function

End Class
