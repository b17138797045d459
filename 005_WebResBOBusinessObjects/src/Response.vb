''' <summary>
''' Outcome of a web request, serialized to JSON for the caller: Status is "Success" or
''' "Failure", Message says why.
''' </summary>
Public Class Response
    Public Property Status As String
    Public Property Message As String
End Class

''' <summary>
''' A post to the web host: the customer ID and the (encrypted) data it sends, serialized as
''' {"CID":..,"Data":".."} like the connection test post.
''' </summary>
Public Class GenericResponse
    Public Sub New(ByVal custID As Integer, ByVal data As String)
        Me.CID = custID
        Me.Data = data
    End Sub
    Public Property CID As Integer
    Public Property Data As String
End Class

''' <summary>
''' The yyyy-MM-dd dates a site is booked on, with the site they belong to.
''' </summary>
Public Class ReservedDateList
    Public Property ReservedDates As List(Of String)
    Public Property SiteDetail As Site
End Class
