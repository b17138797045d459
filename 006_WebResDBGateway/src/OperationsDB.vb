' Gathers one day's reservation-side totals. Receipts are summed per currency type from applied
' credits, and sales are summed per reservation type and unit type from camp charges.
' Miscellaneous discounts are summed the same way from debits. Each method creates its own
' DataAccess, turns the date string into a query date literal through ToDateLiteral, and maps each
' result row into a CWReceipt or a genericTSTA.
Imports System.Data.Common
Imports System.Globalization
Imports WebRes.BO.BusinessObjects
Imports WebRes.DB.Database

Public Class OperationsDB
    Inherits BaseDB

    'Credit Withdrawal
    Public Shared Function GetReceiptData(chargeDate As String) As List(Of CWReceipt)
        Dim itemReceipts As New List(Of CWReceipt)

        'Get list of Receipt Data - includes payout, received on account, and liability offset
        Dim receiptQuery As String = "SELECT CreditsTbl.CurrencyType, Sum(CreditsTbl.AmountApplied) As SumOfAmountApplied From CreditsTbl Where (((CreditsTbl.[Status]) ='Applied') AND ((DateValue([Date]))=" & ToDateLiteral(chargeDate) & ")) GROUP BY CreditsTbl.CurrencyType;"

        Dim _db = New DataAccess
        ' DateValue drops the stored time, so every credit on that calendar day compares equal to
        ' the date literal, and only rows whose Status is Applied are summed.
        Using dr As DbDataReader = _db.GetReader(receiptQuery)
            If dr.HasRows Then

                While dr.Read

                    Dim info As New CWReceipt(CDate(chargeDate), GetDbSingle(dr, "SumOfAmountApplied"), "Reservations", "", GetDbString(dr, "CurrencyType"))

                    ' Cash and Check both fall into the Cash group and Other stays Other. Any
                    ' other currency name is grouped as Credit.
                    If info.Currency = "Cash" Or info.Currency = "Check" Then
                        info.CurrencyType = "Cash"
                    ElseIf info.Currency = "Other" Then
                        info.CurrencyType = "Other"
                    Else
                        info.CurrencyType = "Credit"
                    End If

                    itemReceipts.Add(info)
                End While
            End If
        End Using

        Return itemReceipts

    End Function

    Public Shared Function GetSalesData(chargeDate As String) As List(Of genericTSTA)
        ' The query leaves out charge lines with rate codes Tax1, Tax2 or Tax3, rows with no sale
        ' date and rows whose Status is Cancelled. The left joins keep charges lacking a matching
        ' reservation or site, which group under null type values.
        Dim itemSales As New List(Of genericTSTA)
        Dim query As String = "SELECT ReservTbl.ResType AS Type, SiteTbl.UnitType AS SubType, SUM(SubTotal) as Amount From (CampChargesTbl Left Join ReservTbl on CampChargesTbl.Resnum = ReservTbl.Resnum) LEFT JOIN SiteTbl on (ReservTbl.ResType = SiteTbl.SiteType And ReservTbl.Sitenum = SiteTbl.Sitenum) Where datevalue(ChargeDate) = " & ToDateLiteral(chargeDate) & " And Not (campchargestbl.Ratecode = 'Tax1' or campchargestbl.Ratecode = 'Tax2' or campchargestbl.Ratecode = 'Tax3') AND not(saledate is null) AND not (Status = 'Cancelled') Group By Reservtbl.ResType, SiteTbl.UnitType"

        Dim _db As New DataAccess
        Using dr As DbDataReader = _db.GetReader(query)
            If dr.HasRows Then
                While dr.Read
                    itemSales.Add(New genericTSTA(GetDbString(dr, "Type"), GetDbString(dr, "SubType"), GetDbSingle(dr, "Amount")))
                End While
            Else
                ' This returns the same empty list the final Return would, so both paths give an
                ' empty list when nothing matches.
                Return itemSales
            End If
        End Using

        Return itemSales
    End Function

    Public Shared Function GetDiscountData(chargeDate As String) As List(Of genericTSTA)
        Dim itemDiscount As New List(Of genericTSTA)
        ' Only debits in the Misc Discount category are summed, grouped by reservation type and
        ' unit type like the sales query.
        Dim query As String = "SELECT ReservTbl.ResType AS Type, SiteTbl.UnitType as SubType, SUM(SubTotal) as Amount From (DebitsTbl Left Join ReservTbl on DebitsTbl.Resnum = ReservTbl.Resnum) LEFT JOIN SiteTbl on (ReservTbl.ResType = SiteTbl.SiteType And ReservTbl.Sitenum = SiteTbl.Sitenum) Where datevalue(ChargeDate) = " & ToDateLiteral(chargeDate) & " And Category = 'Misc Discount' Group By Reservtbl.ResType, SiteTbl.UnitType"

        Dim _db As New DataAccess
        Using dr As DbDataReader = _db.GetReader(query)
            If dr.HasRows Then
                While dr.Read
                    itemDiscount.Add(New genericTSTA(GetDbString(dr, "Type"), GetDbString(dr, "SubType"), GetDbSingle(dr, "Amount")))
                End While
            Else
                Return itemDiscount
            End If
        End Using

        Return itemDiscount
    End Function

    Private Shared Function ToDateLiteral(value As String) As String
        Dim parsed As DateTime = DateTime.Parse(value, CultureInfo.InvariantCulture)
        Return "#" & parsed.ToString("MM'/'dd'/'yyyy HH':'mm':'ss", CultureInfo.InvariantCulture) & "#"
    End Function

End Class
