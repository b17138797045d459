' Represents one web reservation, with its guest, site, camping unit, dates, party size, rate,
' group and payment details, and flattens the stored fields into database parameters. Setting
' ReservationNumber also creates the note object if it is absent and copies the number into it, so
' that number should be assigned before notes are used. Clone makes a deep copy through a binary
' serialization round trip, which is why the class is marked Serializable.
Imports WebRes.Util

''' <summary>
''' BinaryFormatter in Clone throws a SerializationException unless this class and every object it
''' references, such as Guest, Site and ReservationNote, are serializable.
''' </summary>
<Serializable()> _
Public Class WebReservation
    Implements System.ICloneable

#Region "Member Variables"

    ''' <summary>
    ''' These defaults describe a lone reservation: group 1 of 1 with no group name.
    ''' </summary>
    Private _GroupNumber As Integer = 1
    Private _GroupCount As Integer = 1
    Private _GroupName As String = "N/A"
    Private _RateCode As String = ""
    'ResNum - Must set this value to create a new Notes obj
    Private _ReservationNumber As Integer
    Property ReservationNumber As Integer
        Get
            Return _ReservationNumber
        End Get
        Set(ByVal value As Integer)
            ' Notes is created lazily so its reservation number tracks this one; a different Notes
            ' object assigned afterwards does not get the number copied in.
            If Notes Is Nothing Then Notes = New ReservationNote
            Notes.ReservationNumber = value
            _ReservationNumber = value
        End Set
    End Property

    'WebOrderNumber
    Property WebReservationNumber As Integer
    Property Guest As Guest
    'GroupResNum
    Property GroupReservationNumber As Integer
    'GroupNum
    Property GroupNumber As Integer
        Get
            Return _GroupNumber
        End Get
        Set(ByVal value As Integer)
            _GroupNumber = value
        End Set
    End Property

    'GroupResNumTot
    Property GroupCount As Integer
        Get
            Return _GroupCount
        End Get
        Set(ByVal value As Integer)
            _GroupCount = value
        End Set
    End Property
    Property GroupName As String
        Get
            Return _GroupName
        End Get
        Set(ByVal value As String)
            _GroupName = value
        End Set
    End Property
    'SiteNum/ResType
    Property RentalSpace As Site
    Property CampingUnit As CampingUnit
    'CheckIn, CheckOut
    Property CheckInDate As Date
    Property CheckOutDate As Date
    Property DateMade As Date
    Property WebTransDate As Date

    Property Adults As Integer
    Property Children As Integer
    Property FreeChildren As Integer
    Property Pets As Integer
    'ChargeRate (Estimated)
    Property ChargeRate As Util.Globals.ENUMS.ChargeRate
    'RateCode
    Property RateCode As String
        Get
            Return _RateCode
        End Get
        Set(ByVal value As String)
            _RateCode = value
        End Set
    End Property
    'No6thFree 
    Property No6thFree As Integer
    'No7thFree
    Property No7thFree As Integer
    'RequestedSite
    Property RequestedSite As Integer
    'Maintenance
    Property Maintenance As Integer
    'Employee
    Property EmployeeName As String
    'NoTax
    Property NoTax As Integer
    'AttentionRequired
    Property AttentionRequired As Integer
    Property Notes As ReservationNote
#End Region

    Property Payment As Single
    Property CreditCardType As String
    Property CreditCardNumber As String
    Property CreditCardApprovalCode As String
    Property CreditCardTransactionID As String
    Property TestMode As Boolean

    Property WebResCharge As Single
    Property GCID As Integer
    Property VehicleCount As Integer
    Property DiscountName As String
    Property MemberNumber As String
    Property SiteRequestFee As Integer
    Property GuestConfirmDT As Date?

    Property Tow As String = ""
    Property Tents As Integer

    ''' <summary>
    ''' JavaScriptSerializer skips this computed value; it counts adults and children only, not
    ''' FreeChildren or pets.
    ''' </summary>
    <System.Web.Script.Serialization.ScriptIgnore>
    Public ReadOnly Property TotalGuests As Integer
        Get
            Return Adults + Children
        End Get
    End Property

    ''' <summary>
    ''' Building the list reads RentalSpace and Guest, so both must be set or a
    ''' NullReferenceException is thrown. Payment and credit card fields are not included.
    ''' </summary>
    Public ReadOnly Property DBParams As DBParamList
        Get
            Dim params As New DBParamList
            params.Add(New ColumnNameValuePair("ResNum", ReservationNumber))
            params.Add(New ColumnNameValuePair("WebOrderNumber", WebReservationNumber))
            params.Add(New ColumnNameValuePair("SiteNum", RentalSpace.SiteNumber))
            params.Add(New ColumnNameValuePair("GroupResNum", GroupReservationNumber))
            params.Add(New ColumnNameValuePair("GroupNum", GroupNumber))
            params.Add(New ColumnNameValuePair("GroupResNumTot", GroupCount))
            params.Add(New ColumnNameValuePair("GroupName", GroupName))
            params.Add(New ColumnNameValuePair("GuestID", Guest.GuestID))
            ' .Date drops the time of day, so only the calendar day is stored.
            params.Add(New ColumnNameValuePair("CheckIn", CheckInDate.Date))
            params.Add(New ColumnNameValuePair("CheckOut", CheckOutDate.Date))
            params.Add(New ColumnNameValuePair("DateMade", DateMade.Date))
            params.Add(New ColumnNameValuePair("Adults", Adults))
            params.Add(New ColumnNameValuePair("Children", Children))
            params.Add(New ColumnNameValuePair("FreeChildren", FreeChildren))
            params.Add(New ColumnNameValuePair("Pets", Pets))
            params.Add(New ColumnNameValuePair("ChargeRate", ChargeRate))
            params.Add(New ColumnNameValuePair("RateCode", RateCode))
            params.Add(New ColumnNameValuePair("RequestedSite", RequestedSite))
            params.Add(New ColumnNameValuePair("AttentionRequired", AttentionRequired))
            params.Add(New ColumnNameValuePair("Maintenance", Maintenance))
            params.Add(New ColumnNameValuePair("Employee", EmployeeName))
            ' The ResType column is taken from the site's type, not from a property of this class.
            params.Add(New ColumnNameValuePair("ResType", RentalSpace.SiteType))
            params.Add(New ColumnNameValuePair("NoTax", NoTax))
            ' These columns are always written as zero; the No6thFree and No7thFree properties are
            ' not read here.
            params.Add(New ColumnNameValuePair("DepositAmountRequested", 0))
            params.Add(New ColumnNameValuePair("Balance", 0))
            params.Add(New ColumnNameValuePair("No6thFree", 0))
            params.Add(New ColumnNameValuePair("No7thFree", 0))
            ' ToOADate stores the transaction time as a Double count of days from the OLE
            ' Automation epoch, with the time of day as the fraction, so noon adds 0.5.
            params.Add(New ColumnNameValuePair("WebTransDate", WebTransDate.ToOADate))
            params.Add(New ColumnNameValuePair("ChargeEntireStay", 0))
            params.Add(New ColumnNameValuePair("LockRates", 0))
            params.Add(New ColumnNameValuePair("GCID", GCID))

            params.Add(New ColumnNameValuePair("Tow", Tow))

            Return params
        End Get
    End Property

    Public Function StayLength() As Integer
        ' DateDiff counts days from check-in to check-out, so arriving on the 1st and leaving on
        ' the 4th gives 3; a check-out before check-in gives a negative value.
        Return CInt(DateDiff(DateInterval.Day, CheckInDate, CheckOutDate))
    End Function

    ''' <summary>
    ''' Returns an independent deep copy typed as Object, so callers must cast it back to
    ''' WebReservation.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Dim m As New IO.MemoryStream
        Dim b As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
        Try
            Using m
                b.Serialize(m, Me)
                ' The stream is rewound after writing; without this, Deserialize would start at
                ' the end and fail.
                m.Seek(0, IO.SeekOrigin.Begin)
                Return b.Deserialize(m)
            End Using
        Finally
            m.Close()
            b = Nothing
        End Try
    End Function
End Class
