''' <summary>
''' Records one guest stay by reservation, dates and site, derives its length in days, and exposes
''' its stored values as named database parameters; StayHistoryList is a serializable list of stays.
''' </summary>
Public Class StayHistory
    Public Property GuestID As Integer
    Public Property ReservationNumber As Integer
    Public Property CheckInDate As Date
    Public Property CheckOutDate As Date
    Public ReadOnly Property StayLength As Integer
        Get
            ' Counts whole days between the two dates: a check-in on the 1st and a check-out on
            ' the 4th gives 3, and reversed dates give a negative length.
            Return DateDiff(DateInterval.Day, CheckInDate, CheckOutDate)
        End Get
    End Property

    Public Property SpaceID As String
    Public ReadOnly Property DBParams As DBParamList
        Get
            ' Maps properties to differently named columns (ResNum, CheckIn, CheckOut, SiteNum);
            ' StayLength is derived, so it is not sent.
            Return New DBParamList From {
                New ColumnNameValuePair("GuestID", GuestID),
                New ColumnNameValuePair("ResNum", ReservationNumber),
                New ColumnNameValuePair("CheckIn", CheckInDate),
                New ColumnNameValuePair("CheckOut", CheckOutDate),
                New ColumnNameValuePair("SiteNum", SpaceID)
            }
        End Get
    End Property
End Class
<Serializable>
Public Class StayHistoryList
    Inherits List(Of StayHistory)
End Class
