''' <summary>
''' Holds one sale with a new GUID string as its ID, an amount, a category and a subcategory. Date
''' returns the given date as yyyy-MM-dd text, or today's date if the sale was built without one.
''' </summary>
Public Class CWSale
    Private _Date As Date = Date.MinValue
    Public Sub New()
        ID = System.Guid.NewGuid.ToString
    End Sub
    Public Sub New(ByVal saleDate As Date)
        ID = System.Guid.NewGuid.ToString
        _Date = saleDate
    End Sub
    ''' <summary>
    ''' Only this constructor sets Amount, Category and SubCategory. The two shorter constructors
    ''' leave them at 0 and Nothing.
    ''' </summary>
    Public Sub New(ByVal chargeDate As Date, ByVal amount As Single, ByVal category As String, ByVal subCategory As String)
        ID = System.Guid.NewGuid.ToString
        Me.Amount = amount
        Me.Category = category
        Me.SubCategory = subCategory
        _Date = chargeDate
    End Sub

    Public Property ID As String
    Public ReadOnly Property [Date]() As String
        Get
            If _Date = Date.MinValue Then
                Return Format(Now, "yyyy-MM-dd").ToString
            Else
                Return Format(_Date, "yyyy-MM-dd").ToString
            End If
        End Get
    End Property
    Public Property Amount As Single
    Public Property Category As String
    Public Property SubCategory As String
End Class
