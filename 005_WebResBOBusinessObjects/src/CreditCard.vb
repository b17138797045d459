' Holds a guest's stored payment card and turns it into a column/value list for the database
' layer. One constructor fills the card from a Credit payment. RowID starts at -1, which acts as a
' marker, and DBParams sends RowID only when it differs from that marker. CreditCardList is a
' plain list of cards with no members of its own.
Imports WebRes.Util
Imports WebRes.Util.DBLib

Public Class CreditCard
    Public Property RowID As Integer = -1
    Public Property GuestID As Integer
    Public Property Name As String = "hidden"
    Public Property Address As String = ""
    Public Property City As String = ""
    Public Property State As String = ""
    Public Property Zip As String = ""
    Public Property Country As String = ""
    Public Property CCType As String
    Public Property CCNumber As String    'regular credit card number
    Public Property XCToken As String 'for authorize 1.x
    Public Property CCDisplay As String
    Public Property CCExpire As Integer
    Public Property HideFromProfile As Boolean
    Public Property Index As Integer
    Public Property Debit As Integer
    Public Property ProfileID As String
    
    Public ReadOnly Property DBParams As DBParamList
        Get
            Dim p As New DBParamList
            p.Add(New ColumnNameValuePair("GuestID", GuestID))
            p.Add(New ColumnNameValuePair("Name", Name))
            p.Add(New ColumnNameValuePair("Address", Address))
            p.Add(New ColumnNameValuePair("City", City))
            p.Add(New ColumnNameValuePair("State", State))
            p.Add(New ColumnNameValuePair("Zip", Zip))
            p.Add(New ColumnNameValuePair("Country", Country))
            p.Add(New ColumnNameValuePair("CCType", CCType))
            p.Add(New ColumnNameValuePair("CCNumber", CCNumber))
            p.Add(New ColumnNameValuePair("XCToken", XCToken))
            p.Add(New ColumnNameValuePair("CCDisplay", CCDisplay))
            p.Add(New ColumnNameValuePair("CCExpire", CCExpire))
            p.Add(New ColumnNameValuePair("HideFromProfile", HideFromProfile))
            p.Add(New ColumnNameValuePair("Index", Index))
            p.Add(New ColumnNameValuePair("Debit", Debit))
            p.Add(New ColumnNameValuePair("ProfileID", ProfileID))
            ' While RowID is still -1 no RowID pair is added. Any other value, including 0, is
            ' sent.
            If RowID <> -1 Then p.Add(New ColumnNameValuePair("RowID", RowID))
            Return p
        End Get
    End Property
    Public Sub New()
    End Sub
    Public Sub New(ByVal payment As Credit, guestID As Integer)
        Me.GuestID = guestID
        CCType = payment.CurrencyType
        CCNumber = payment.PayDocNumber
        ' CCDisplay receives the same PayDocNumber as CCNumber, unchanged.
        CCDisplay = payment.PayDocNumber
        XCToken = payment.XCToken
        ' CCExpire is set only when CCExpireDate passes IsNumeric; otherwise it stays 0. For
        ' example, "0525" becomes 525, so leading zeros are lost.
        If IsNumeric(payment.CCExpireDate) Then CCExpire = CInt(payment.CCExpireDate)
    End Sub
End Class

Public Class CreditCardList
    Inherits Generic.List(Of CreditCard)

End Class
