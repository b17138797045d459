' Static pass-through layer over the rate period gateway. Each lookup forwards its arguments to
' DB.Gateway.RatePeriodDB and returns the result unchanged. The exception is GetRatePeriods, which
' picks the daily or weekly gateway query from the reservation's charge rate.
Imports WebRes.BO.BusinessObjects
Imports WebRes.Util

Public Class RatePeriodManager
    Public Shared Function GetRatePeriodByID(ByVal ID As Integer) As RatePeriod
        Return DB.Gateway.RatePeriodDB.GetItemByID(ID)
    End Function

    Public Shared Function GetRatePeriod(ByVal siteType As String, ByVal inDate As Date, ByVal RateType As String) As RatePeriod
        Return DB.Gateway.RatePeriodDB.GetItem(siteType, inDate, RateType)
    End Function

    ''' <summary>
    ''' No As clause is declared, so callers get the gateway result typed as Object and must cast
    ''' it.
    ''' </summary>
    Public Shared Function GetRatePeriodByName(ByVal ratePeriodName As String)
        Return DB.Gateway.RatePeriodDB.GetItemByName(ratePeriodName)
    End Function

    Public Shared Function GetAllRatePeriods() As RatePeriodList
        Return DB.Gateway.RatePeriodDB.GetAllItems()
    End Function

    Public Shared Function GetFutureRatePeriods(ByVal siteType As String, ByVal RateType As String) As RatePeriodList
        Return DB.Gateway.RatePeriodDB.GetFutureItems(siteType, RateType)
    End Function

    ''' <summary>
    ''' Any ChargeRate other than Daily or Weekly matches no Case, so the method returns Nothing
    ''' rather than an empty list.
    ''' </summary>
    Public Shared Function GetRatePeriods(ByVal reservation As BO.BusinessObjects.WebReservation) As RatePeriodList

        Dim ratePeriods As RatePeriodList = Nothing

        Select Case reservation.ChargeRate
            Case Globals.ENUMS.ChargeRate.Daily
                ratePeriods = DB.Gateway.RatePeriodDB.GetItemsDaily(reservation)
            Case Globals.ENUMS.ChargeRate.Weekly
                ratePeriods = DB.Gateway.RatePeriodDB.GetItemsWeekly(reservation)
        End Select

        Return ratePeriods
    End Function
End Class
