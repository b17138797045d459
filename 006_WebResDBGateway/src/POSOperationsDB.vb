' Reads store totals for a day or a date range from the separate point-of-sale database, which the
' Shared DataAccess opens from GetPOSPath. Every query leaves out voided records. Payment totals
' are grouped into Cash, Charge Account or Credit, sales are summed per category, and a chosen tax
' column is summed over a range. Dates reach the SQL through ToDateLiteral and the tax column name
' through ToColumnName.
Imports System.Data.Common
Imports System.Globalization
Imports WebRes.BO.BusinessObjects
Imports WebRes.DB.Database

Public Class POSOperationsDB
    Inherits BaseDB
    Private Shared ReadOnly _db As New DataAccess(Util.Globals.Tools.GetPOSPath, True)

    Public Shared Function GetPOSTransactionCount(chargeDate As String) As Integer
        Dim count As Integer = 0
        ' Counting distinct receipt numbers means a receipt stored across several rows counts
        ' once.
        Dim query As String = "Select Count(receiptNumber) as Total FROM (Select Distinct ReceiptNumber from ReceiptTbl WHERE Voided = False And dateValue(DateTime) = " & ToDateLiteral(chargeDate) & ")"

        Using dr As DbDataReader = _db.GetReader(query)

            If dr.HasRows Then
                While dr.Read
                    count = GetDbSingle(dr, "Total")
                End While
            End If
        End Using

        Return count
    End Function

    Public Shared Function GetaxSubtotal(taxName As String, startDate As String, endDate As String) As Single
        ' Both date bounds are inclusive, and which column is summed is chosen by name at run
        ' time.
        Dim query As String = "SELECT SUM(" & ToColumnName(taxName) & ") as Amount From ReceiptTbl Where datevalue(DateTime) >= " & ToDateLiteral(startDate) & " And datevalue(DateTime) <= " & ToDateLiteral(endDate) & " And Voided = False"
        Dim amount As Single = 0.0
        Using dr As DbDataReader = _db.GetReader(query)

            If dr.HasRows Then
                While dr.Read
                    amount = GetDbSingle(dr, "Amount")
                End While
            End If
        End Using

        Return amount
    End Function

    Public Shared Function GetPOSReceiptData(chargeDate As String) As List(Of CWReceipt)
        Dim itemReceipts As New List(Of CWReceipt)

        'GET POS RECEIPT DATA POS DATABASE
        Dim receiptQuery As String = "SELECT PaymentType, Sum(PaymentAmount) As SumOfPayment From Credits Where DateValue(DateTime) = " & ToDateLiteral(chargeDate) & " AND (NOT PaymentType is Null OR PaymentType <> '') AND (NOT Voided = True) GROUP BY PaymentType;"

        Using dr As DbDataReader = _db.GetReader(receiptQuery)

            If dr.HasRows Then
                While dr.Read
                    Dim info As New CWReceipt(CDate(chargeDate), GetDbSingle(dr, "SumOfPayment"), "Store", "", GetDbString(dr, "PaymentType"))
                    ' Cash and Check merge into Cash and Charge Account stays separate. Every
                    ' other payment type becomes Credit.
                    If info.Currency = "Cash" Or info.Currency = "Check" Then
                        info.CurrencyType = "Cash"
                    ElseIf info.Currency = "Charge Account" Then
                        info.CurrencyType = "Charge Account"
                    Else
                        info.CurrencyType = "Credit"
                    End If

                    itemReceipts.Add(info)
                End While
            End If
        End Using

        Return itemReceipts
    End Function

    Public Shared Function GetPOSSalesData(chargeDate As String) As List(Of CWSale)
        Dim itemSales As New List(Of CWSale)

        ' IIf with IsNull turns a null sum into 0, so the Amount column reads 0 instead of null.
        Dim query As String = "SELECT Categories.CategoryName, IIf(IsNull(SUM(Total)), 0,Sum(Total)) as Amount From Categories Left Join ReceiptTbl on Categories.CategoryName = ReceiptTbl.Category Where datevalue(DateTime) = " & ToDateLiteral(chargeDate) & " And Voided = False Group By CategoryName"
        Using dr As DbDataReader = _db.GetReader(query)

            If dr.HasRows Then
                While dr.Read
                    itemSales.Add(New CWSale(CDate(chargeDate), GetDbSingle(dr, "Amount"), "Store", GetDbString(dr, "CategoryName")))
                End While
            End If
        End Using

        Return itemSales
    End Function

    Private Shared Function ToDateLiteral(value As String) As String
        Dim parsed As DateTime = DateTime.Parse(value, CultureInfo.InvariantCulture)
        ' Uses the same conversion as the other gateways: invariant parsing that throws on
        ' unparseable text, with quoted separators so slashes and colons stay literal.
        Return "#" & parsed.ToString("MM'/'dd'/'yyyy HH':'mm':'ss", CultureInfo.InvariantCulture) & "#"
    End Function

    Private Shared Function ToColumnName(name As String) As String
        ' Rejects blank names and names containing brackets, then wraps the name in brackets, so
        ' Tax1 becomes [Tax1]. Since no bracket can appear inside the name, it cannot end the
        ' bracketed identifier early.
        If String.IsNullOrWhiteSpace(name) OrElse name.IndexOfAny(New Char() {"["c, "]"c}) >= 0 Then
            Throw New ArgumentException("Invalid column name.", NameOf(name))
        End If
        Return "[" & name & "]"
    End Function

End Class
