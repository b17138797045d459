''' <summary>
''' Holds a check-in status string together with a site type and a site number.
''' </summary>
Public Class GuestCheckInStatus
    Property Status As String
    Property SiteType As String
    Property SiteNum As String
End Class
