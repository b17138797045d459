''' <summary>
''' Holds one receipt with a new GUID string as its ID, plus an amount, category and currency
''' details. The amount, category and currency fields are set only by the five-argument constructor.
''' Date returns yyyy-MM-dd text.
''' </summary>
Public Class CWReceipt

    Private _Date As Date = Date.MinValue
    Public Sub New()
        ID = System.Guid.NewGuid.ToString
    End Sub
    Public Sub New(ByVal chargeDate As Date)
        ID = System.Guid.NewGuid.ToString
        _Date = chargeDate
    End Sub
    Public Sub New(ByVal chargeDate As Date, ByVal amount As Single, ByVal swCategory As String, ByVal currencyType As String, ByVal currency As String)
        ID = System.Guid.NewGuid.ToString
        Me.Amount = amount
        Me.SWCategory = swCategory
        Me.CurrencyType = currencyType
        Me.Currency = currency
        _Date = chargeDate
    End Sub

    Public Property ID As String
    Public ReadOnly Property [Date]() As String
        Get
            ' Date.MinValue means no date was given. A receipt built without a date reports the
            ' current day each time Date is read, so the value is not fixed at construction.
            If _Date = Date.MinValue Then
                Return Format(Now, "yyyy-MM-dd").ToString
            Else
                Return Format(_Date, "yyyy-MM-dd").ToString
            End If
        End Get
    End Property
    Public Property Amount As Single
    Public Property SWCategory As String
    Public Property CurrencyType As String
    Public Property Currency As String
End Class
