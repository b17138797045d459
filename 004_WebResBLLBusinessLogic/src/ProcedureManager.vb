' Exposes site availability checks and availability tables by passing each call straight to
' ProceduresDB. The overloads of SUCRSAvailable and SUCRSAvailable2 differ only in how many
' identifiers the caller supplies, and any reservation or group number left out is sent as -1.
' SUCRSAvailability and SUCRSAvailabilityUI share one data call and differ only by the extra True
' argument, and the grid builder passes False.
Imports System.Data
Imports WebRes.DB.Gateway
Imports WebRes.BO.BusinessObjects

Public Class ProcedureManager

#Region " Methods "

    Public Shared Function SUCRSAvailable(ByVal siteName As String, _
                                          ByVal siteType As String, _
                                          ByVal startDate As Date, _
                                          ByVal endDate As Date) As Boolean
        ' Sends -1 as the reservation number when the caller does not give one.
        Return ProceduresDB.SUCRSAvailable(siteName, siteType, startDate, endDate, -1)
    End Function

    Public Shared Function SUCRSAvailable(ByVal siteName As String, _
                                         ByVal siteType As String, _
                                         ByVal startDate As Date, _
                                         ByVal endDate As Date, _
                                         ByVal reservationNumber As Integer) As Boolean
        Return ProceduresDB.SUCRSAvailable(siteName, siteType, startDate, endDate, reservationNumber)
    End Function

    Public Shared Function SUCRSAvailable2(ByVal siteName As String, _
                                          ByVal siteType As String, _
                                          ByVal startDate As Date, _
                                          ByVal endDate As Date, _
                                          ByVal reservationNumber As Integer) As Boolean
        ' Keeps the given reservation number and fills the group reservation number with -1.
        Return ProceduresDB.SUCRSAvailable2(siteName, siteType, startDate, endDate, reservationNumber, -1)
    End Function

    Public Shared Function SUCRSAvailable2(ByVal siteName As String, _
                                          ByVal siteType As String, _
                                          ByVal startDate As Date, _
                                          ByVal endDate As Date, _
                                          ByVal reservationNumber As Integer, _
                                          ByVal groupResNumber As Integer) As Boolean
        Return ProceduresDB.SUCRSAvailable2(siteName, siteType, startDate, endDate, reservationNumber, groupResNumber)
    End Function

    Public Shared Function SUCRSAvailability(ByVal searchCriteria As SearchCriteria) As DataTable
        Return ProceduresDB.SUCRSAvailability(searchCriteria)
    End Function

    Public Shared Function SUCRSAvailabilityUI(ByVal searchCriteria As SearchCriteria) As DataTable
        ' Same call as SUCRSAvailability, with True as the second argument.
        Return ProceduresDB.SUCRSAvailability(searchCriteria, True)
    End Function

    Public Shared Function GetdAvailabilityGridDataTable(ByVal spaceType As String) As DataTable
        Return ProceduresDB.BuildAvailabilityGridDataTable(spaceType, False)
    End Function

    ''' <summary>
    ''' Hands the caller's table and image flag through unchanged and returns the table that
    ''' ProceduresDB produces.
    ''' </summary>
    Public Shared Function BuildSiteTypeData(ByVal searchCriteria As SearchCriteria, ByVal dt As DataTable, ByVal includeImageDetails As Boolean) As DataTable
        Return ProceduresDB.BuildSiteTypeData(searchCriteria, dt, includeImageDetails)
    End Function

#End Region

End Class
