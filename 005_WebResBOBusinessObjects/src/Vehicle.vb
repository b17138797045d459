''' <summary>
''' Holds one vehicle tied to a reservation and a guest, and turns its fields into named database
''' parameters; VehicleList is a serializable list of vehicles.
''' </summary>
Public Class Vehicle
    ''' <summary>
    ''' A vehicle with no assigned row ID carries -1, and DBParams sends that value as RowID.
    ''' </summary>
    Public Property ID As Integer = -1
    Public Property ReservationNumber As Integer
    Public Property Year As Integer
    Public Property MakeModel As String
    Public Property Color As String
    Public Property License As String
    Public Property State As String
    Public Property GuestID As Integer
    Public Property ShowInProfile As Boolean
    Public ReadOnly Property DBParams As DBParamList
        Get
            ' Built anew on each read, so it reflects current values; MakeModel goes to the single
            ' Make column and License to LicPlate.
            Return New DBParamList From {
                New ColumnNameValuePair("RowID", ID),
                New ColumnNameValuePair("ResNum", ReservationNumber),
                New ColumnNameValuePair("Year", Year),
                New ColumnNameValuePair("Make", MakeModel),
                New ColumnNameValuePair("Color", Color),
                New ColumnNameValuePair("LicPlate", License),
                New ColumnNameValuePair("State", State),
                New ColumnNameValuePair("GuestID", GuestID),
                New ColumnNameValuePair("ShowInProfile", ShowInProfile)
            }
        End Get
    End Property
End Class
<Serializable>
Public Class VehicleList
    Inherits List(Of Vehicle)
End Class
