' Models a booking that extends WebReservation with charging, letter-note, balance and
' segmentation fields, and turns them into a database column list through DBParams. Clone makes a
' deep copy by round-tripping the whole object graph through binary serialization, so Vehicles,
' RigInfo and every inherited field must be serializable. ReservationList adds date-range queries,
' check-in sorting, and lookup or removal by reservation number on top of a plain generic list.
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary

<Serializable()> Public Class Reservation
    Inherits WebReservation
    Implements ICloneable

    ''' <summary>
    ''' Date.MinValue is the same value as Nothing for a Date, so an unset DateMade goes into
    ''' DBParams as 1/1/0001.
    ''' </summary>
    Private _DateMade As Date = Date.MinValue
    ''' <summary>
    ''' Shadows hides the base member by name, so code that holds the object as a WebReservation
    ''' reads and writes the base DateMade, not this backing field.
    ''' </summary>
    Public Shadows Property DateMade() As Date
        Get
            Return _DateMade
        End Get
        Set(ByVal value As Date)
            _DateMade = value
        End Set
    End Property

    Public Property Vehicles As VehicleList
    Public Property RigInfo As CampingUnit

    ''' <summary>
    ''' Sets every note, season and status string to empty rather than Nothing. DBParams then writes
    ''' these columns with an empty value, and it includes Status unless a caller later sets it to
    ''' Nothing.
    ''' </summary>
    Public Sub New()
        ChargeSeason = ""
        ReservationStatus = ""
        ConfirmationLetterNotes = ""
        DepositLetterNotes = ""
        ThankYouLetterNotes = ""
        CancelationNotes = ""
    End Sub

    Public Property ChargeSeason As String
    Public Property ChargeEntireStay As Boolean
    Public Property ReservationStatus As String
    Public Property ConfirmationLetterNotes As String
    Public Property DepositLetterNotes As String
    Public Property ThankYouLetterNotes As String
    Public Property CancelationNotes As String
    Public Property DepositAmountRequested As Single
    Public Property ConfirmationLetterPrinted As Boolean
    Public Property SaleDate As Date
    Public Property Balance As Single
    Public Property LockRates As Integer
    Public Property ReminderSent As Integer
    Public Property MasterResNumber As Integer
    ''' <summary>
    ''' A master number above zero marks this reservation as one segment of a larger stay, while 0
    ''' or a negative value means it is not segmented.
    ''' </summary>
    Public ReadOnly Property IsSegmented As Boolean
        Get
            Return MasterResNumber > 0
        End Get
    End Property

    ''' <summary>
    ''' Builds a new list on each read, pairing each database column name with the current property
    ''' value. RentalSpace and Guest are dereferenced, so both must be set before this is read.
    ''' Because of Shadows, a WebReservation-typed reference gets the base list instead.
    ''' </summary>
    Public Shadows ReadOnly Property DBParams As WebRes.BO.BusinessObjects.DBParamList
        Get
            Dim list As New DBParamList
            list.Add(New ColumnNameValuePair("ResNum", Me.ReservationNumber))
            list.Add(New ColumnNameValuePair("WebOrderNumber", Me.WebReservationNumber))
            list.Add(New ColumnNameValuePair("SiteNum", Me.RentalSpace.SiteNumber))
            list.Add(New ColumnNameValuePair("GroupResNum", Me.GroupReservationNumber))
            list.Add(New ColumnNameValuePair("GroupNum", Me.GroupNumber))
            list.Add(New ColumnNameValuePair("GroupResNumTot", Me.GroupCount))
            list.Add(New ColumnNameValuePair("GroupName", Me.GroupName))
            list.Add(New ColumnNameValuePair("GuestID", Me.Guest.GuestID))
            list.Add(New ColumnNameValuePair("CheckIn", Me.CheckInDate.Date))
            list.Add(New ColumnNameValuePair("CheckOut", Me.CheckOutDate.Date))
            list.Add(New ColumnNameValuePair("DateMade", Me.DateMade.Date))
            list.Add(New ColumnNameValuePair("Adults", Me.Adults))
            list.Add(New ColumnNameValuePair("Children", Me.Children))
            list.Add(New ColumnNameValuePair("FreeChildren", Me.FreeChildren))
            list.Add(New ColumnNameValuePair("Pets", Me.Pets))
            list.Add(New ColumnNameValuePair("ChargeRate", Me.ChargeRate))
            list.Add(New ColumnNameValuePair("ChargeSeason", Me.ChargeSeason))
            list.Add(New ColumnNameValuePair("RateCode", Me.RateCode))
            list.Add(New ColumnNameValuePair("RequestedSite", Me.RequestedSite))
            list.Add(New ColumnNameValuePair("AttentionRequired", Me.AttentionRequired))
            list.Add(New ColumnNameValuePair("Maintenance", Me.Maintenance))
            list.Add(New ColumnNameValuePair("Employee", Me.EmployeeName))
            list.Add(New ColumnNameValuePair("ResType", Me.RentalSpace.SiteType))
            list.Add(New ColumnNameValuePair("NoTax", Me.NoTax))
            If Me.ReservationStatus IsNot Nothing Then
                list.Add(New ColumnNameValuePair("Status", Me.ReservationStatus))
            End If
            list.Add(New ColumnNameValuePair("ConfLetNotes", Me.ConfirmationLetterNotes))
            list.Add(New ColumnNameValuePair("DepLetNotes", Me.DepositLetterNotes))
            list.Add(New ColumnNameValuePair("ThankLetNotes", Me.ThankYouLetterNotes))
            list.Add(New ColumnNameValuePair("CancelNotes", Me.CancelationNotes))
            list.Add(New ColumnNameValuePair("DepositAmountRequested", Me.DepositAmountRequested))
            list.Add(New ColumnNameValuePair("ConfLetterPrinted", Me.ConfirmationLetterPrinted))
            list.Add(New ColumnNameValuePair("GCID", Me.GCID))
            ' Comparing to Nothing tests for Date.MinValue. A date that is set is sent as an OLE
            ' Automation double, so noon on 1 Jan 1900 becomes 2.5.
            If Me.SaleDate <> Nothing Then
                list.Add(New ColumnNameValuePair("SaleDate", Me.SaleDate.ToOADate))
            End If
            list.Add(New ColumnNameValuePair("Balance", Me.Balance))
            list.Add(New ColumnNameValuePair("No6thFree", Me.No6thFree))
            list.Add(New ColumnNameValuePair("No7thFree", Me.No7thFree))
            If Me.WebTransDate <> Nothing Then
                list.Add(New ColumnNameValuePair("WebTransDate", Me.WebTransDate.ToOADate))
            End If
            list.Add(New ColumnNameValuePair("ChargeEntireStay", Me.ChargeEntireStay))
            list.Add(New ColumnNameValuePair("LockRates", Me.LockRates))
            list.Add(New ColumnNameValuePair("Tow", Me.Tow))
            ' Only the value 1 is written, and 0 or any other number leaves the ReminderSent
            ' column out of the list.
            If Me.ReminderSent = 1 Then
                list.Add(New ColumnNameValuePair("ReminderSent", Me.ReminderSent))
            End If
            ' With MasterResNumber 0, IsSegmented is False and no MasterResNum column is sent.
            If Me.MasterResNumber > 0 Then
                list.Add(New ColumnNameValuePair("MasterResNum", Me.MasterResNumber))
            End If

            Return list
        End Get
    End Property

    ''' <summary>
    ''' The caller gets a new Reservation whose nested objects are separate copies, so edits to the
    ''' clone's Vehicles or RigInfo don't touch the original. Serialize throws a
    ''' SerializationException if any object in the graph isn't marked serializable.
    ''' </summary>
    Public Shadows Function Clone() As Object Implements ICloneable.Clone
        Dim ms As New MemoryStream
        Dim BF As New BinaryFormatter
        Try
            Using (ms)
                BF.Serialize(ms, Me)
                ' After Serialize the stream position sits at the end, so it must be rewound or
                ' Deserialize would find no data.
                ms.Seek(0, SeekOrigin.Begin)
                Return BF.Deserialize(ms)
            End Using
        Finally
            ms.Close()
            BF = Nothing
        End Try
    End Function

End Class

Public Class ReservationList
    Inherits List(Of Reservation)

    Public Function GetEarliestCheckInDate() As DateTime
        ' Min on an empty sequence would throw anyway, and checking first gives a clearer message.
        If Me.Count = 0 Then
            Throw New InvalidOperationException("The reservation list is empty.")
        End If

        Dim earliestDate As DateTime = Me.Min(Function(res) res.CheckInDate)
        Return earliestDate
    End Function

    Public Function GetLatestCheckOutDate() As DateTime
        If Me.Count = 0 Then
            Throw New InvalidOperationException("The reservation list is empty.")
        End If

        Dim latestDate As DateTime = Me.Max(Function(res) res.CheckOutDate)
        Return latestDate
    End Function

    Public Sub SortByCheckInDate()
        ' List.Sort is not stable, so reservations with the same check-in date may end up in any
        ' relative order.
        Me.Sort(Function(x, y) x.CheckInDate.CompareTo(y.CheckInDate))
    End Sub

    Public Function GetReservationByResNumber(reservationNumber As Integer) As Reservation
        ' Returns the first match in list order, or Nothing when no reservation has that number.
        Return Me.FirstOrDefault(Function(res) res.ReservationNumber = reservationNumber)
    End Function

    ''' <summary>
    ''' Removes only the first match, so if the number appears more than once the later entries
    ''' stay. Returns False when nothing matched.
    ''' </summary>
    Public Function RemoveReservationByNumber(reservationNumber As Integer) As Boolean
        Dim reservationToRemove As Reservation = GetReservationByResNumber(reservationNumber)
        If reservationToRemove IsNot Nothing Then
            Me.Remove(reservationToRemove)
            Return True
        End If
        Return False
    End Function


End Class
