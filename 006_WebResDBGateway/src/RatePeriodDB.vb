Imports System.Data.Common
Imports WebRes.BO.BusinessObjects
Imports WebRes.DB.Database

''' <summary>
''' Gateway for RatePeriods: named date ranges (Start to End, both days included) per rental
''' space type (ResType) and rate type, to which the rates in the Rates table belong by RPID.
''' </summary>
Public Class RatePeriodDB
    Inherits BaseDB

    ''' <summary>
    ''' Nothing when no period has this ID.
    ''' </summary>
    Public Shared Function GetItemByID(ByVal ID As Integer) As RatePeriod
        Return GetFirstItem("RPID", ID)
    End Function

    Public Shared Function GetItemByName(ByVal ratePeriodName As String) As RatePeriod
        Return GetFirstItem("Name", ratePeriodName)
    End Function

    ''' <summary>
    ''' The period of this space type and rate type whose Start to End range holds the date's
    ''' day; Nothing when none does.
    ''' </summary>
    Public Shared Function GetItem(ByVal siteType As String, ByVal inDate As Date, ByVal rateType As String) As RatePeriod
        For Each rp As RatePeriod In GetItemsByType(siteType, rateType)
            If rp.StartDate.Date <= inDate.Date And rp.EndDate.Date >= inDate.Date Then Return rp
        Next
        Return Nothing
    End Function

    Public Shared Function GetAllItems() As RatePeriodList
        Dim retList As New RatePeriodList
        Dim dataAccess As New DataAccess
        Using dbReader As DbDataReader = dataAccess.GetReader("SELECT * FROM RatePeriods ORDER BY [Start]")
            While dbReader.Read
                retList.Add(FillRatePeriodObject(dbReader))
            End While
        End Using
        Return retList
    End Function

    ''' <summary>
    ''' The periods of this space type and rate type that have not ended before today.
    ''' </summary>
    Public Shared Function GetFutureItems(ByVal siteType As String, ByVal rateType As String) As RatePeriodList
        Dim retList As New RatePeriodList
        For Each rp As RatePeriod In GetItemsByType(siteType, rateType)
            If rp.EndDate.Date >= Today Then retList.Add(rp)
        Next
        Return retList
    End Function

    ''' <summary>
    ''' One Standard period per night of the stay, check-in night first (the check-out day is not
    ''' a night). A night no period covers gets Nothing in its place.
    ''' </summary>
    Public Shared Function GetItemsDaily(ByVal reservation As WebReservation) As RatePeriodList
        Return GetItemsByStep(reservation, 1)
    End Function

    ''' <summary>
    ''' One Standard period per week of the stay, taken on the week's first night; a remainder
    ''' of less than a week gets the period of its first night too.
    ''' </summary>
    Public Shared Function GetItemsWeekly(ByVal reservation As WebReservation) As RatePeriodList
        Return GetItemsByStep(reservation, 7)
    End Function

    Private Shared Function GetItemsByStep(ByVal reservation As WebReservation, ByVal daysPerStep As Integer) As RatePeriodList
        Dim retList As New RatePeriodList
        Dim periods As RatePeriodList = GetItemsByType(reservation.RentalSpace.SiteType, "Standard")
        Dim night As Date = reservation.CheckInDate.Date
        While night < reservation.CheckOutDate.Date
            Dim found As RatePeriod = Nothing
            For Each rp As RatePeriod In periods
                If rp.StartDate.Date <= night And rp.EndDate.Date >= night Then
                    found = rp
                    Exit For
                End If
            Next
            retList.Add(found)
            night = night.AddDays(daysPerStep)
        End While
        Return retList
    End Function

    Private Shared Function GetItemsByType(ByVal siteType As String, ByVal rateType As String) As RatePeriodList
        Dim retList As New RatePeriodList
        Dim dataAccess As New DataAccess
        Using dbReader As DbDataReader = dataAccess.GetReader("RatePeriods", "ResType", siteType)
            While dbReader.Read
                If GetDbString(dbReader, "RateType") = rateType Then retList.Add(FillRatePeriodObject(dbReader))
            End While
        End Using
        Return retList
    End Function

    Private Shared Function GetFirstItem(ByVal columnName As String, ByVal value As Object) As RatePeriod
        Dim retItem As RatePeriod = Nothing
        Dim dataAccess As New DataAccess
        Using dbReader As DbDataReader = dataAccess.GetReader("RatePeriods", columnName, value)
            If dbReader.Read Then retItem = FillRatePeriodObject(dbReader)
        End Using
        Return retItem
    End Function

    Private Shared Function FillRatePeriodObject(ByVal DataRecord As IDataRecord) As RatePeriod
        Dim retObject As New RatePeriod
        retObject.ID = GetDbInt(DataRecord, "RPID")
        retObject.Name = GetDbString(DataRecord, "Name")
        retObject.StartDate = GetDbDate(DataRecord, "Start")
        retObject.EndDate = GetDbDate(DataRecord, "End")
        retObject.ReservationType = GetDbString(DataRecord, "ResType")
        retObject.RateType = GetDbString(DataRecord, "RateType")
        retObject.SixthDayFree = GetDbBoolean(DataRecord, "6thFree")
        retObject.SeventhDayFree = GetDbBoolean(DataRecord, "7thFree")
        Return retObject
    End Function

End Class
