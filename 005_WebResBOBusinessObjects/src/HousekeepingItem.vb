' Describes one site's housekeeping status and next reservation date as strings. The nullable
' sortableDate is marked ScriptIgnore, so JavaScriptSerializer leaves it out of JSON output.
Imports System.Web.Script.Serialization

Public Class HousekeepingItem

    Sub New()

    End Sub
    Sub New(siteNumber As String, siteType As String, status As String)
        Me.SiteNumber = siteNumber
        Me.SiteType = siteType
        Me.Status = status
    End Sub
    Property SiteType As String
    Property SiteNumber As String
    Property Status As String
    Property NextReservationDate As String
    <ScriptIgnore()>
    Property sortableDate As DateTime?

End Class
