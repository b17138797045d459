''' <summary>
''' Holds one metric reading with a new GUID string as its ID, a metric name and a single-precision
''' value. Date reports the stored date as yyyy-MM-dd text, or today's date when none was given.
''' </summary>
Public Class CWOperations
    Private _Date As Date = Date.MinValue
    Public Sub New()
        ID = System.Guid.NewGuid.ToString
    End Sub
    Public Sub New(ByVal chargeDate As Date)
        ID = System.Guid.NewGuid.ToString
        _Date = chargeDate
    End Sub
    Public Sub New(ByVal chargeDate As Date, ByVal metric As String, ByVal value As String)
        ID = System.Guid.NewGuid.ToString
        Me.Metric = metric
        ' CSng parses the text using the current culture and throws InvalidCastException when it
        ' is not numeric, so a bad value aborts construction.
        Me.Value = CSng(value)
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
    Public Property Metric As String
    Public Property Value As Single
End Class
