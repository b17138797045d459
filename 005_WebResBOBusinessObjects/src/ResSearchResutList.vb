''' <summary>
''' Defines result records for guest and reservation searches, each paired with a typed list class
''' that adds no members of its own. GuestSearchResult declares no members, so its list holds
''' objects with no data. ResSearchResult carries one reservation's summary fields and can emit them
''' as database parameters.
''' </summary>
Public Class GuestSearchResult



End Class

Public Class guestSearchResultList
    Inherits List(Of GuestSearchResult)

End Class

#Region "ResSearchResults"

Public Class ResSearchResult

    Public Property ReservationNumber As Integer
    Public Property WebOrderNumber As Integer
    Public Property GuestID As Integer
    Public Property LastName As String
    Public Property FirstName As String
    ''' <summary>
    ''' DateTime properties that are never set hold DateTime.MinValue rather than Nothing, and
    ''' DBParams passes that value on as it is.
    ''' </summary>
    Public Property CheckInDate As DateTime
    Public Property CheckOutDate As DateTime
    Public Property RentalSpaceType As String
    Public Property RentalSpace As String
    Public Property Rig As String
    Public Property GroupName As String
    Public Property DateMade As DateTime
    Public Property MasterResNumber As Integer
    Public Property GuestLists As String

    Public ReadOnly Property DBParams() As DBParamList
        Get
            ' A fresh list is built on each read with fourteen pairs, each named exactly like its
            ' property. String properties that are never set are passed as Nothing.
            Dim p As New DBParamList
            p.Add(New ColumnNameValuePair("ReservationNumber", Me.ReservationNumber))
            p.Add(New ColumnNameValuePair("WebOrderNumber", Me.WebOrderNumber))
            p.Add(New ColumnNameValuePair("GuestID", Me.GuestID))
            p.Add(New ColumnNameValuePair("LastName", Me.LastName))
            p.Add(New ColumnNameValuePair("FirstName", Me.FirstName))
            p.Add(New ColumnNameValuePair("CheckInDate", Me.CheckInDate))
            p.Add(New ColumnNameValuePair("CheckOutDate", Me.CheckOutDate))
            p.Add(New ColumnNameValuePair("RentalSpaceType", Me.RentalSpaceType))
            p.Add(New ColumnNameValuePair("RentalSpace", Me.RentalSpace))
            p.Add(New ColumnNameValuePair("Rig", Me.Rig))
            p.Add(New ColumnNameValuePair("GroupName", Me.GroupName))
            p.Add(New ColumnNameValuePair("DateMade", Me.DateMade))
            p.Add(New ColumnNameValuePair("MasterResNumber", Me.MasterResNumber))
            p.Add(New ColumnNameValuePair("GuestLists", Me.GuestLists))
            Return p
        End Get
    End Property


End Class

Public Class ResSearchResultList
    Inherits List(Of ResSearchResult)

End Class
#End Region
