''' <summary>
''' Describes one portion of a payment applied to a reservation and turns its fields into a named
''' parameter list for a database call; SplitPayList only collects these portions.
''' </summary>
Public Class SplitPay
    Public Property ReservationNumber As Integer
    Public Property PaymentNumber As Integer
    Public Property ApplyTo As String
    Public Property Amount As Single
    Public Property Status As String
    Public Property AccountingCategory As String


    ''' <summary>
    ''' Builds a new list on every read, so changing the returned list does not alter this object;
    ''' column names differ from property names, for example ApplyTo is sent as AppliedTo.
    ''' </summary>
    Public ReadOnly Property DBParams() As DBParamList
        Get
            Dim SP_Params As New DBParamList
            SP_Params.Add(New ColumnNameValuePair("ResNum", Me.ReservationNumber))
            SP_Params.Add(New ColumnNameValuePair("PayNum", Me.PaymentNumber))
            SP_Params.Add(New ColumnNameValuePair("AppliedTo", Me.ApplyTo))
            SP_Params.Add(New ColumnNameValuePair("Amount", Me.Amount))
            SP_Params.Add(New ColumnNameValuePair("Status", Me.Status))
            SP_Params.Add(New ColumnNameValuePair("AccountingCategory", Me.AccountingCategory))
            Return SP_Params
        End Get
    End Property

End Class
Public Class SplitPayList
    Inherits List(Of SplitPay)
End Class
