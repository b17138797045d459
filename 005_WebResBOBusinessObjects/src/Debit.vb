' Models one line on a reservation's bill (a charge, discount or deposit) with its amounts, three
' tax fields and meter readings, and flattens it into a DBParamList. DebitList groups those lines
' by the ChargeType and Category strings to produce totals for charges, discounts, their tax, and
' utility deposits versus utility charges. Each total is rounded to two decimals through a string.
' Members marked ScriptIgnore are left out when JavaScriptSerializer turns an object into JSON.
' The raw ChargeDate is one of them, but ChargeDateText still exposes it as text.
Imports System.DateTime
Imports System.Web
Imports WebRes.Util
Imports WebRes.Util.DBLib

Public Class Debit
    ''' <summary>
    ''' RowID defaults to -1. Unlike CreditCard.DBParams, this DBParams always sends RowID, even
    ''' while it is -1.
    ''' </summary>
    Private _RowID As Integer = -1
    Public Property RowID() As Integer
        Get
            Return _RowID
        End Get
        Set(ByVal value As Integer)
            _RowID = value
        End Set
    End Property

    Public Property ReservationNumber As Integer
    ''' <summary>
    ''' Kept out of JSON output; ChargeDateText supplies the date as a string instead.
    ''' </summary>
    <Script.Serialization.ScriptIgnore> _
    Public Property ChargeDate As Date
    Private _SiteNumber As String = ""
    Public Property SiteNumber() As String
        Get
            Return _SiteNumber
        End Get
        Set(ByVal value As String)
            _SiteNumber = value
        End Set
    End Property
    Public Property Number As Integer
    Public Property Order As Integer
    Private _Letter As String = ""
    Public Property Letter() As String
        Get
            Return _Letter
        End Get
        Set(ByVal value As String)
            _Letter = value
        End Set
    End Property
    Public Property CIndex As Integer
    Public Property Daily As Boolean
    Public Property DiscountPercentage As Single
    Public Property ItemCode As String = ""
    Public Property ChargeType As String
    Public Property Category As String
    Public Property Description As String
    Public Property ChargeAmount As Single
    Public Property Quantity As Integer
    Public Property SubTotal As Single
    Public Property IsTaxable As Boolean
    Public Property Tax1 As Single
    Public Property Tax2 As Single
    Public Property Tax3 As Single
    Public Property Total As Single
    Public Property ApplyDiscounts As Single
    Public Property NewReading As Integer
    Public Property AmountUsed As Integer
    Public Property BaseCharge As Single
    Public Property Rate As Single

    ''' <summary>
    ''' Declared without a type, so it is Object. The value is ChargeDate in the current culture's
    ''' short date pattern.
    ''' </summary>
    Public ReadOnly Property ChargeDateText
        Get
            Return ChargeDate.ToShortDateString
        End Get
    End Property
    <Script.Serialization.ScriptIgnore> _
    Public ReadOnly Property TotalItemTax As Single
        Get
            ' Adds the three tax fields together. DBParams does not use this sum; it stores Tax1
            ' through Tax3 separately.
            Return Tax1 + Tax2 + Tax3
        End Get
    End Property
    <Script.Serialization.ScriptIgnore> _
    Public ReadOnly Property DBParams As DBParamList
        Get
            Dim p As DBParamList
            p = New DBParamList
            p.Add(New ColumnNameValuePair("RowID", RowID))
            ' Some column names differ from the property names: ReservationNumber goes to ResNum,
            ' SiteNumber to SiteNum and Number to Num.
            p.Add(New ColumnNameValuePair("ResNum", ReservationNumber))
            ' ChargeDate is sent as a string via ToString, so its format follows the current
            ' culture.
            p.Add(New ColumnNameValuePair("ChargeDate", ChargeDate.ToString))
            p.Add(New ColumnNameValuePair("ChargeType", ChargeType))
            p.Add(New ColumnNameValuePair("Category", Category))
            p.Add(New ColumnNameValuePair("Description", Description))
            p.Add(New ColumnNameValuePair("ChargeAmount", ChargeAmount))
            p.Add(New ColumnNameValuePair("Quantity", Quantity))
            p.Add(New ColumnNameValuePair("SubTotal", SubTotal))
            p.Add(New ColumnNameValuePair("IsTaxable", IsTaxable))
            p.Add(New ColumnNameValuePair("Tax1", Tax1))
            p.Add(New ColumnNameValuePair("Tax2", Tax2))
            p.Add(New ColumnNameValuePair("Tax3", Tax3))
            p.Add(New ColumnNameValuePair("Total", Total))
            p.Add(New ColumnNameValuePair("ApplyDiscounts", ApplyDiscounts))
            p.Add(New ColumnNameValuePair("NewReading", NewReading))
            p.Add(New ColumnNameValuePair("AmountUsed", AmountUsed))
            p.Add(New ColumnNameValuePair("BaseCharge", BaseCharge))
            p.Add(New ColumnNameValuePair("Rate", Rate))
            p.Add(New ColumnNameValuePair("SiteNum", SiteNumber))
            p.Add(New ColumnNameValuePair("Num", Number))
            p.Add(New ColumnNameValuePair("Order", Order))
            p.Add(New ColumnNameValuePair("Letter", Letter))
            p.Add(New ColumnNameValuePair("CIndex", CIndex))
            p.Add(New ColumnNameValuePair("Daily", Daily))
            p.Add(New ColumnNameValuePair("DiscountPercentage", DiscountPercentage))
            p.Add(New ColumnNameValuePair("ItemCode", ItemCode))
            Return p
        End Get
    End Property

    Public Sub New()

    End Sub


End Class

Public Class DebitList
    Inherits Generic.List(Of Debit)

   
    ''' <summary>
    ''' Sums Total over every line whatever its ChargeType, so discounts and deposits count with
    ''' whatever sign they are stored with.
    ''' </summary>
    Public ReadOnly Property Total As Single
        Get
            Dim t As Single = 0
            For Each c As Debit In Me
                t += c.Total
            Next
            ' Format produces a string rounded to two places, which is then converted back to
            ' Single. For example, 12.346 becomes "12.35" and then 12.35.
            Return Format(t, "#0.00")
        End Get
    End Property

    <Script.Serialization.ScriptIgnore> _
    Public ReadOnly Property DiscountNames As String
        Get
            ' Collects the description of each "Disc" line followed by ", ". For example, "Senior"
            ' and "Club" give "Senior, Club, "; Trim removes the last space and TrimEnd the last
            ' comma, leaving "Senior, Club". With no discount lines the result is "".
            Dim discounts As String = ""
            For Each c As Debit In Me
                If c.ChargeType = "Disc" Then
                    discounts &= c.Description & ", "
                End If
            Next
            discounts = discounts.Trim
            discounts = discounts.TrimEnd(",".ToCharArray)
            Return discounts
        End Get
    End Property

    <Script.Serialization.ScriptIgnore> _
       Public ReadOnly Property UtilityDeposits As Single
        Get
            Dim t As Single = 0
            For Each c As Debit In Me
                ' Counts only deposit-type lines in the two utility categories, and sums
                ' ChargeAmount rather than SubTotal or Total, so quantity and tax are not
                ' included.
                If (c.ChargeType = "Deposit" Or c.ChargeType = "Deposit Credit") And (c.Category = "Electric Meter Charges" Or c.Category = "Phone/Cable Charges") Then
                    t = t + c.ChargeAmount
                End If
            Next
            Return Format(t, "#0.00")
        End Get
    End Property

    <Script.Serialization.ScriptIgnore> _
    Public ReadOnly Property UtilityCharges As Single
        Get
            Dim t As Single = 0
            For Each c As Debit In Me
                ' Takes the same two categories but the opposite ChargeType test, so each utility
                ' line falls into exactly one of UtilityDeposits or UtilityCharges.
                If (c.ChargeType <> "Deposit" And c.ChargeType <> "Deposit Credit") And (c.Category = "Electric Meter Charges" Or c.Category = "Phone/Cable Charges") Then
                    t = t + c.ChargeAmount
                End If
            Next

            Return Format(t, "#0.00")
        End Get
    End Property
   

    <Script.Serialization.ScriptIgnore> _
    Public ReadOnly Property TotalCharges As Single
        Get
            Dim t As Single = 0
            For Each c As Debit In Me
                ' Only "Charge" lines count, and SubTotal is the amount before tax.
                If c.ChargeType = "Charge" Then
                    t += c.SubTotal
                End If
            Next
            Return Format(t, "#0.00")
        End Get
    End Property

    <Script.Serialization.ScriptIgnore> _
    Public ReadOnly Property TotalChargeTax As Single
        Get
            Dim t As Single = 0
            For Each c As Debit In Me
                If c.ChargeType = "Charge" Then
                    ' Tax is taken as Total minus SubTotal rather than from Tax1 through Tax3. For
                    ' example, SubTotal 20 and Total 21.6 add 1.6.
                    t += c.Total - c.SubTotal
                End If
            Next
            Return Format(t, "#0.00")
        End Get
    End Property

    <Script.Serialization.ScriptIgnore> _
    Public ReadOnly Property TotalDiscounts As Single
        Get
            Dim t As Single = 0
            For Each c As Debit In Me
                ' Uses the same "Disc" match as DiscountNames, so the names and this sum cover the
                ' same lines.
                If c.ChargeType = "Disc" Then
                    t = t + c.SubTotal
                End If
            Next
            Return Format(t, "#0.00")
        End Get
    End Property

    <Script.Serialization.ScriptIgnore> _
    Public ReadOnly Property TotalDiscountsTax As Single
        Get
            Dim t As Single = 0
            For Each c As Debit In Me
                If c.ChargeType = "Disc" Then
                    ' Discount tax, worked out the same way as TotalChargeTax: Total minus
                    ' SubTotal for each "Disc" line.
                    t += c.Total - c.SubTotal
                End If
            Next
            Return Format(t, "#0.00")
        End Get
    End Property
End Class
