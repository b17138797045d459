' Plain data classes for campsite reservation costs, payments and account balances. CostObject
' carries one cost breakdown and can be duplicated through Clone. CostSummary holds a
' reservation's charge, debit and credit lists and derives its balance from their totals, with
' CreditList supplying the credit side by summing applied amounts. Credit holds one payment,
' cutting string values to fixed widths as they are assigned so that its DBParams list fits the
' payment columns it names.
Imports System.Web

<Serializable> _
Public Class CostObject
    Implements ICloneable

    Public Property ReservationNumber() As Integer
    Public Property ID() As Integer
    Public Property StartDate() As Date
    Public Property BillingReservationNumber() As Integer
    Public Property SiteNumber() As String
    Public Property DateRange() As String
    Public Property DayCount() As String
    Public Property SiteCost() As Single
    Public Property LastCode() As String

    Public Property ExtraAdults() As Integer
    Public Property ExtraAdultCost() As Single

    Public Property ExtraChildren() As Integer
    Public Property ExtraChildrenCost() As Single

    Public Property PetCharges() As Single
    Public Property DayCost() As Single

    Public Property Tax1() As Single
    Public Property Tax2() As Single
    Public Property Tax3() As Single

    ''' <summary>
    ''' Nothing means no charge period has been set; the two dates stay unset until assigned.
    ''' </summary>
    Public Property ChargeStartDate() As Nullable(Of DateTime) = Nothing
    Public Property ChargeEndDate() As Nullable(Of DateTime) = Nothing

    Public Function Clone() As Object Implements System.ICloneable.Clone
        'all members are value types or immutable strings, so a member-wise copy is a full copy
        Return Me.MemberwiseClone()
    End Function
End Class

''' <summary>
''' A named List(Of CostObject) with no members of its own, so it behaves exactly like the generic
''' list.
''' </summary>
Public Class CostObjectList
    Inherits List(Of CostObject)

End Class

Public Class CostSummary
    Public Property RequestStatus() As String
    Public Property ReservationNumber() As Integer
    Public Property CheckInDate() As String
    Public Property CheckOutDate() As String
    Public Property Adults() As Integer
    Public Property Children() As Integer
    Public Property FreeChildren() As Integer
    Public Property Pets() As Integer
    Public Property SpaceType() As String
    Public Property Status() As String
    Public Property RigType() As String
    Public Property RigLength() As String
    Public Property RigWidth() As String
    Public Property RigAmps() As String
    Public Property Guest() As Guest

    ''' <summary>
    ''' Returns 0 when Charges has not been assigned, so Balance can be read on a summary whose
    ''' lists are only partly loaded.
    ''' </summary>
    Public ReadOnly Property ChargesTotal() As Single
        Get
            If Charges Is Nothing Then Return 0
            Return Charges.Total
        End Get
    End Property

    Public ReadOnly Property DebitsTotal() As Single
        Get
            If Debits Is Nothing Then Return 0
            Return Debits.Total
        End Get
    End Property

    Public ReadOnly Property CreditsTotal() As Single
        Get
            If Credits Is Nothing Then Return 0
            Return Credits.Total
        End Get
    End Property

    ''' <summary>
    ''' Charges plus debits minus credits, passed through a two-decimal format string and converted
    ''' back to Single. For example, 100 + 12.5 - 50 gives "62.50", which becomes 62.5. The rounding
    ''' removes float noise from summing Single values.
    ''' </summary>
    Public ReadOnly Property Balance() As Single
        Get
            Return Format(ChargesTotal + DebitsTotal - CreditsTotal, "#0.00")
        End Get
    End Property

    Public Property Charges() As CampChargeList
    Public Property Credits() As CreditList
    Public Property Debits() As DebitList
    Public Property NeedsAttention() As Integer
    Public Property Notes() As String

End Class

Public Class Credit
    ''' <summary>
    ''' The backing fields start as empty strings, so these properties read as "" rather than
    ''' Nothing until set.
    ''' </summary>
    Private _employee As String = String.Empty
    Private _payCredType As String = String.Empty
    Private _currencyType As String = String.Empty
    Private _payDocNumber As String = String.Empty
    Private _ccExpireDate As String = String.Empty
    Private _status As String = String.Empty
    Private _xcTransID As String = String.Empty
    Private _xcToken As String = String.Empty

    Public Property PaymentNumber() As Integer
    Public Property ReservationNumber() As Integer
    ''' <summary>
    ''' ScriptIgnore leaves this property out when the object is serialized with
    ''' JavaScriptSerializer.
    ''' </summary>
    <Script.Serialization.ScriptIgnore()>
    Public Property NameOnCard() As String
    <Script.Serialization.ScriptIgnore()>
    Public Property PayDate() As DateTime
    Public Property AmountTendered() As Single
    Public Property AmountApplied() As Single
    Public Property ChangeGiven() As Single
    Public Property AppliedTo() As String = ""
    Public Property Employee() As String
        Get
            Return _employee
        End Get
        Set(ByVal value As String)
            ' Nothing or empty values pass through unchanged, so Employee can hold Nothing. Longer
            ' names are cut to their first 40 characters.
            If Not String.IsNullOrEmpty(value) Then
                If (value.Length > 40) Then
                    value = value.Substring(0, 40)
                End If
            End If
            _employee = value
        End Set

    End Property
    Public Property PayCredType() As String
        Get
            Return _payCredType
        End Get
        Set(ByVal value As String)
            ' Reads value.Length without a null check, so the value must not be Nothing. The same
            ' holds for CurrencyType, PayDocNumber, CCExpireDate, Status, XCTransID and XCToken,
            ' which each cut to their own width.
            If value.Length > 50 Then value = value.Substring(0, 50)
            _payCredType = value
        End Set
    End Property
    Public Property CurrencyType() As String
        Get
            Return _currencyType
        End Get
        Set(ByVal value As String)
            If value.Length > 20 Then value = value.Substring(0, 20)
            _currencyType = value
        End Set
    End Property
    Public Property PayDocNumber() As String
        Get
            Return _payDocNumber
        End Get
        Set(ByVal value As String)
            If value.Length > 30 Then value = value.Substring(0, 30)
            _payDocNumber = value
        End Set
    End Property
    Public Property CCExpireDate() As String
        Get
            Return _ccExpireDate
        End Get
        Set(ByVal value As String)
            ' Only the first 8 characters are kept; anything longer is dropped without an error.
            If value.Length > 8 Then value = value.Substring((0), 8)
            _ccExpireDate = value
        End Set
    End Property
    Public Property CCIDNumber() As Integer
    Public Property Status() As String
        Get
            Return _status
        End Get
        Set(ByVal value As String)
            If value.Length > 20 Then value = value.Substring((0), 20)
            _status = value
        End Set
    End Property
    Public Property GroupResNum() As Integer
    Public Property Notes() As String = "" 'part of multi-credit card form
    Public Property XCTransID() As String
        Get
            Return _xcTransID
        End Get
        Set(ByVal value As String)
            If value.Length > 50 Then value = value.Substring((0), 50)
            _xcTransID = value
        End Set
    End Property
    Public Property XCToken() As String
        Get
            Return _xcToken
        End Get
        Set(ByVal value As String)
            ' The token can be up to 255 characters, but it is not written to DBParams.
            If value.Length > 255 Then value = value.Substring((0), 255)
            _xcToken = value
        End Set
    End Property

    'Not in Reservation tables, used for internal communication
    Public Property SplitPay() As Boolean

    Public Property CCSurcharge() As Single = 0
    ''' <summary>
    ''' Formats the date with the current culture's short date pattern.
    ''' </summary>
    Public ReadOnly Property PayDateText() As String
        Get
            Return PayDate.ToShortDateString
        End Get
    End Property

    Public Property IsDebit() As Integer 'used for Quality

    Public Property ProfileID() As String 'for ProfileID in CC form

    Public Property ACHStatus() As String = ""
    ''' <summary>
    ''' Builds a fresh list of column/value pairs on each read, so changes to the Credit show up the
    ''' next time it is read. NameOnCard, XCToken, SplitPay, CCSurcharge, IsDebit and ProfileID are
    ''' not included.
    ''' </summary>
    <Script.Serialization.ScriptIgnore()>
    Public Overloads ReadOnly Property DBParams() As DBParamList
        Get

            Dim p As DBParamList = New DBParamList
            p.Add(New ColumnNameValuePair("PaymentNumber", Me.PaymentNumber))
            ' The column is named ResNum, not ReservationNumber.
            p.Add(New ColumnNameValuePair("ResNum", Me.ReservationNumber))
            ' The date is passed as text in the current culture's format, not as a DateTime.
            p.Add(New ColumnNameValuePair("Date", Me.PayDate.ToString))
            p.Add(New ColumnNameValuePair("AmountTendered", Me.AmountTendered))
            p.Add(New ColumnNameValuePair("AmountApplied", Me.AmountApplied))
            p.Add(New ColumnNameValuePair("ChangeGiven", Me.ChangeGiven))
            p.Add(New ColumnNameValuePair("AppliedTo", Me.AppliedTo))
            p.Add(New ColumnNameValuePair("Employee", Me.Employee))
            p.Add(New ColumnNameValuePair("PayCredType", Me.PayCredType))
            p.Add(New ColumnNameValuePair("CurrencyType", Me.CurrencyType))
            p.Add(New ColumnNameValuePair("PayDocNumber", Me.PayDocNumber))
            p.Add(New ColumnNameValuePair("CCExpireDate", Me.CCExpireDate))
            p.Add(New ColumnNameValuePair("CCIDNumber", Me.CCIDNumber))
            p.Add(New ColumnNameValuePair("Status", Me.Status))
            p.Add(New ColumnNameValuePair("GroupResNum", Me.GroupResNum))
            p.Add(New ColumnNameValuePair("Notes", Me.Notes))
            p.Add(New ColumnNameValuePair("XCTransID", Me.XCTransID))
            p.Add(New ColumnNameValuePair("CWOrderID", "")) 'unsupported
            p.Add(New ColumnNameValuePair("ACHStatus", Me.ACHStatus))
            Return p

        End Get
    End Property
End Class

''' <summary>
''' A list of credits that adds a rounded total of the amounts actually applied.
''' </summary>
Public Class CreditList
    Inherits List(Of Credit)

    Public ReadOnly Property Total() As Single
        Get
            Dim tot As Single = 0
            ' Sums AmountApplied, not AmountTendered. For example, a payment of 60 tendered with
            ' 10 change given and 50 applied adds 50. An empty list gives 0.
            For Each c As Credit In Me
                tot += c.AmountApplied
            Next
            ' Rounds to two decimals through a format string and converts back to Single, the same
            ' way CostSummary.Balance does.
            Return Format(tot, "#0.00")
        End Get
    End Property


End Class
