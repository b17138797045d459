' Totals tax amounts over a date range. One method sums a named tax column in DebitsTbl, and the
' other sums reservation charges under a rate code in CampChargesTbl. Both build SQL with
' #-delimited date literals from ToDateLiteral and read one SUM row through the shared DataAccess.
' Each returns 0 when the reader yields no row.
Imports System.Data.Common
Imports System.Globalization
Imports WebRes.BO
Imports WebRes.DB.Database
Imports WebRes.Util

''' <summary>
''' Database access for Taxes
''' </summary>
Public Class TaxDB
    Inherits BaseDB
    Private Shared ReadOnly _db As New DataAccess()

    Public Shared Function GetMiscTaxSubtotal(ByVal taxName As String, ByVal startDate As String, ByVal endDate As String) As Single
        Dim subtotal As Single = 0.0
        ' datevalue strips the time from ChargeDate, so both bounds include their whole day. Rows
        ' with a null ItemCode are kept; only POS Charge items are excluded.
        Dim sSQL As String = "SELECT SUM(" & QuoteColumnName(taxName) & ") as Amount " & _
            "From DebitsTbl Where datevalue(ChargeDate) >= " & ToDateLiteral(startDate) & " AND datevalue(ChargeDate) <= " & ToDateLiteral(endDate) & _
            " AND (ItemCode is null or itemcode <> 'POS Charge')"

        Using dr As DbDataReader = _db.GetReader(sSQL)
            While dr.Read
                subtotal = GetDbSingle(dr, "Amount")
            End While
        End Using
        Return subtotal
    End Function

    Public Shared Function GetRSTaxSubtotal(ByVal taxName As String, ByVal startDate As String, ByVal endDate As String) As Single
        Dim subtotal As Single = 0.0
        Dim sSQL As String = "SELECT SUM(SubTotal) as Amount " & _
            "From CampChargesTbl Left Join ReservTbl on CampChargesTbl.Resnum = ReservTbl.Resnum " & _
            "Where datevalue(ChargeDate) >= " & ToDateLiteral(startDate) & " AND datevalue(ChargeDate) <= " & ToDateLiteral(endDate) & _
            " AND CampChargesTbl.RateCode = '" & Replace(taxName, "'", "''") & "' AND not(saledate is null)" & _
            " AND not (Status = 'Cancelled')"


        Using dr As DbDataReader = _db.GetReader(sSQL)
            While dr.Read
                subtotal = GetDbSingle(dr, "Amount")
            End While
        End Using
        Return subtotal
    End Function

    ''' <summary>
    ''' Brackets each dot-separated part after trimming: Tax1 becomes [Tax1] and t.Tax 1 becomes
    ''' [t].[Tax 1]. An empty part, as in a..b, or any bracket, quote, semicolon or backtick throws
    ''' ArgumentException before any SQL runs.
    ''' </summary>
    Private Shared Function QuoteColumnName(ByVal name As String) As String
        If String.IsNullOrEmpty(name) Then Throw New ArgumentException("Column name is required.", "name")
        Dim parts() As String = name.Split("."c)
        For i As Integer = 0 To parts.Length - 1
            Dim part As String = parts(i).Trim()
            If part.Length = 0 OrElse part.IndexOfAny(New Char() {"["c, "]"c, "'"c, """"c, ";"c, "`"c}) >= 0 Then
                Throw New ArgumentException("Invalid column name.", "name")
            End If
            parts(i) = "[" & part & "]"
        Next
        Return String.Join(".", parts)
    End Function

    Private Shared Function ToDateLiteral(ByVal value As String) As String
        ' Any # is removed first, so input already in literal form still parses, and text that
        ' cannot be parsed throws. The escaped / and : stay literal, so the output keeps those
        ' separators whatever the current culture.
        Dim d As DateTime = DateTime.Parse(Replace(value, "#", ""), CultureInfo.InvariantCulture)
        Return "#" & d.ToString("MM\/dd\/yyyy HH\:mm\:ss", CultureInfo.InvariantCulture) & "#"
    End Function
End Class
