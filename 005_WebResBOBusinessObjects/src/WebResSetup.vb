''' <summary>
''' Holds real-time web reservation settings and exposes them as database parameters under shorter
''' column names such as RTWebResEnabled.
''' </summary>
Public Class WebResSetup
    Property RealTimeWebResEnabled As Integer
    Property RealTimeWebResAmountMethod As Integer
    Property DefaultDepositDays As Integer
    Property RealTimeWebResAmount As Integer
    Property BookingFeeCharge As String = ""

    ''' <summary>
    ''' Nothing for a Date is its minimum value, so an unset tag is written as that value, not as
    ''' null.
    ''' </summary>
    Property ServiceTag As Date = Nothing

    Public ReadOnly Property DBParams As DBParamList
        Get
            Dim params As New DBParamList
            params.Add(New ColumnNameValuePair("RTWebResEnabled", RealTimeWebResEnabled))
            params.Add(New ColumnNameValuePair("RTWebResAmountMethod", RealTimeWebResAmountMethod))
            params.Add(New ColumnNameValuePair("RTWebResAmount", RealTimeWebResAmount))
            params.Add(New ColumnNameValuePair("BookingFeeCharge", BookingFeeCharge))
            params.Add(New ColumnNameValuePair("ServiceTag", ServiceTag))
            params.Add(New ColumnNameValuePair("DefDepositDays", DefaultDepositDays))
            Return params
        End Get
    End Property

    Public Sub New()
    End Sub

    ''' <summary>
    ''' DefaultDepositDays is not set here and stays zero.
    ''' </summary>
    Public Sub New(Enabled As Integer, AmountMethod As Integer, Amount As Integer, BookingFee As String)
        RealTimeWebResEnabled = Enabled
        RealTimeWebResAmountMethod = AmountMethod
        RealTimeWebResAmount = Amount
        BookingFeeCharge = BookingFee
        ServiceTag = Nothing
    End Sub
End Class
