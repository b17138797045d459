''' <summary>
''' Holds occupancy counts for one date, space type and subtype, and derives an occupancy percentage
''' from them. Each constructor assigns a fresh GUID string to ID. The date is kept privately and
''' exposed only as formatted text.
''' </summary>
Public Class CWOccupancy

    Private _Date As Date = Nothing
    Public Sub New()
        ID = System.Guid.NewGuid.ToString
    End Sub

    Public Sub New(chargeDate As Date)
        ID = System.Guid.NewGuid.ToString
        _Date = chargeDate
    End Sub

    Public Sub New(chargeDate As Date, spaceType As String, subType As String, TotalUnits As Integer, maintenance As Integer, rented As Integer, totalPeople As Integer)
        ID = System.Guid.NewGuid.ToString
        Me.SpaceType = spaceType
        Me.SubType = subType
        Me.TotalUnits = TotalUnits
        Me.Maintenance = maintenance
        Me.Rented = rented
        Me.TotalPeople = totalPeople
        _Date = chargeDate
    End Sub

    Public Property ID As String
    Public ReadOnly Property [Date] As String
        Get
            ' The parameterless constructor leaves the date at its default value, so this returns
            ' today's date, taken again on every read.
            If _Date = Nothing Then
                Return Format(Now, "yyyy-MM-dd").ToString
            Else
                Return Format(_Date, "yyyy-MM-dd").ToString
            End If

        End Get
    End Property

    Public Property SpaceType As String
    Public Property SubType As String
    Public Property TotalUnits As Integer
    Public Property Maintenance As Integer
    Public Property Rented As Integer

    Public ReadOnly Property OccupancyPercent As Single
        Get
            If TotalUnits = 0 Then Return 0
            ' Units under maintenance are left out of the base. For example, 20 units with 4 in
            ' maintenance and 12 rented give 12 / 16 * 100 = 75. That value is formatted as
            ' "75.00" to round to two places and then converted back to Single.
            If TotalUnits - Maintenance <= 0 Or Rented = 0 Then
                Return 0
            End If
            Return CSng(Format((Rented / (TotalUnits - Maintenance) * 100), "#0.00"))
        End Get
    End Property

    Public Property TotalPeople As Integer
End Class
