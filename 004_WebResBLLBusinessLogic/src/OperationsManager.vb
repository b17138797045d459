' Assembles the daily figures for one charge date: receipts, occupancy, operational counts and a
' sales breakdown, each returned as a list of row objects. Receipts, operations and sales start
' from the reservation data and append store (POS) figures only when the caller passes the POS
' flag. Sales are built by first creating zero-valued rows for every known category and then
' filling in amounts from queries, so categories with no activity that day still appear. The ad
' hoc charge totals are SQL sums over DebitsTbl, with DateLiteral turning the date string into a
' #MM/dd/yyyy# literal that is compared against datevalue(ChargeDate).
Imports System.Collections.Generic
Imports System.Globalization
Imports WebRes.DB.Gateway
Imports WebRes.DB.Database
Imports WebRes.BO.BusinessObjects
Imports WebRes.Util
Imports WebRes.Util.Globals

Public Class OperationsManager

#Region " Enums "

    ''' <summary>
    ''' Selects which service-fee query GetOtherRerservationCharges runs. Each value maps to one
    ''' Service Fees row in the sales list, and each is also subtracted from the Misc Charge Other
    ''' total.
    ''' </summary>
    Private Enum ChargeType
        Cancellations
        BookingFees
        GuaranteedSiteFees
        CreditCardSurcharge
    End Enum

#End Region

#Region " Methods "

    ''' <summary>
    ''' Reservation receipts come first and POS receipts are appended after them, so consumers see
    ''' them in that order. The POS query runs only when posEnabled is True.
    ''' </summary>
    Public Shared Function GetTotalReceiptData(ByVal chargeDate As String, ByVal posEnabled As Boolean) As List(Of CWReceipt)
        Dim receipts As List(Of CWReceipt) = OperationsDB.GetReceiptData(chargeDate)

        If posEnabled Then
            Dim POSreceipts As List(Of CWReceipt) = POSOperationsDB.GetPOSReceiptData(chargeDate)

            If POSreceipts.Count > 0 Then
                receipts.AddRange(POSreceipts)
            End If
        End If

        Return receipts
    End Function

    Public Shared Function GetOccupancyData(ByVal chargeDate As String) As List(Of CWOccupancy)
        Return ReservationDB.GetOccupancy(chargeDate)
    End Function

    ''' <summary>
    ''' Builds the counts in a fixed order: check-ins, check-outs, cancellations, standard
    ''' reservations, online reservations, then store transactions when POS is enabled, giving five
    ''' or six rows. The range-based counts receive chargeDate as both start and end, so they cover
    ''' that single day.
    ''' </summary>
    Public Shared Function GetOperationsData(ByVal chargeDate As String, ByVal POSEnabled As Boolean) As List(Of CWOperations)
        Dim operationals As New List(Of CWOperations)

        operationals.Add(New CWOperations(chargeDate, "Check Ins", ReservationDB.CountCheckins(chargeDate, chargeDate)))
        operationals.Add(New CWOperations(chargeDate, "Check Outs", ReservationDB.CountCheckOuts(chargeDate, chargeDate)))
        operationals.Add(New CWOperations(chargeDate, "Cancellations", ReservationDB.CountCancellations(chargeDate)))
        operationals.Add(New CWOperations(chargeDate, "New Std Reservations", ReservationDB.CountReservations(chargeDate, chargeDate)))
        operationals.Add(New CWOperations(chargeDate, "New Online Reservations", ReservationDB.CountWebReservations(chargeDate, chargeDate)))

        If POSEnabled Then
            operationals.Add(New CWOperations(chargeDate, "Store Transactions", POSOperationsDB.GetPOSTransactionCount(chargeDate)))
        End If

        Return operationals
    End Function

    ''' <summary>
    ''' Rows come in this order: site-type sales, taxes, store categories (only when POS is on),
    ''' then the fixed discount, misc and service-fee rows. The fixed rows are formatted with
    ''' "#0.00", so 0 becomes "0.00" and 1234.5 becomes "1234.50".
    ''' </summary>
    Public Shared Function GetTotalSalesData(chargeDate As String, taxList As TaxList, posEnabled As Boolean) As List(Of CWSale)
        Dim sales As List(Of CWSale) = GetSalesData(chargeDate)

        sales.AddRange(GetTaxData(chargeDate, taxList))
		If posEnabled Then sales.AddRange(GetPOSSalesData(chargeDate))

		sales.Add(New CWSale(chargeDate, Format(GetNonResDiscounts(chargeDate), "#0.00"), "Charge Account", "Discount"))
		sales.Add(New CWSale(chargeDate, Format(GetPhoneElecData(chargeDate), "#0.00"), "Misc Charge", "Phone/Cable"))
		sales.Add(New CWSale(chargeDate, Format(GetElectricMeterData(chargeDate), "#0.00"), "Misc Charge", "Electric Meter"))
        sales.Add(New CWSale(chargeDate, Format(GetOtherMiscChargesData(chargeDate), "#0.00"), "Misc Charge", "Other"))

        ' The four service fees are reported here on their own. GetOtherMiscChargesData subtracts
        ' the same four amounts, so they are not also counted under Misc Charge Other.
        sales.Add(New CWSale(chargeDate, Format(GetOtherRerservationCharges(ChargeType.BookingFees, chargeDate), "#0.00"), "Service Fees", "Booking Fees"))
        sales.Add(New CWSale(chargeDate, Format(GetOtherRerservationCharges(ChargeType.Cancellations, chargeDate), "#0.00"), "Service Fees", "Cancellation Fees"))
        sales.Add(New CWSale(chargeDate, Format(GetOtherRerservationCharges(ChargeType.GuaranteedSiteFees, chargeDate), "#0.00"), "Service Fees", "Guarantee Fees"))
        sales.Add(New CWSale(chargeDate, Format(GetOtherRerservationCharges(ChargeType.CreditCardSurcharge, chargeDate), "#0.00"), "Service Fees", "Surcharge Fees"))

        Return sales
    End Function

    ''' <summary>
    ''' Starts from the full store category list at zero and copies each POS sale's amount onto the
    ''' row with the same SubCategory. The amount is assigned to the first matching row, and a POS
    ''' sale whose subcategory is not in the category list is left out of the result.
    ''' </summary>
    Private Shared Function GetPOSSalesData(chargeDate As String) As List(Of CWSale)
        ' CType parses the date string with the current culture, and a value it cannot parse
        ' throws here.
        Dim saleList As List(Of CWSale) = LoadPOSCatList(CType(chargeDate, Date))
        Dim posSales As List(Of CWSale) = POSOperationsDB.GetPOSSalesData(chargeDate)


        For Each sale As CWSale In posSales
            Dim dummyItem As CWSale
            For Each dummyItem In saleList

                If dummyItem.SubCategory = sale.SubCategory Then
                    dummyItem.Amount = sale.Amount
                    Exit For
                End If
            Next
        Next

        Return saleList
    End Function

    ''' <summary>
    ''' Reads the distinct category names from the POS data source and creates one Store row per
    ''' name with Amount 0, so each category appears even when it had no sales that day.
    ''' </summary>
    Private Shared Function LoadPOSCatList(chargeDate As Date) As List(Of CWSale)
        Dim pos As New DataAccess(WebRes.Util.Globals.Tools.GetPOSPath, True)
        Dim posSaleList As New List(Of CWSale)
        Dim dt As DataTable = pos.GetTable("SELECT Distinct CategoryName FROM Categories")

        For Each dr As DataRow In dt.Rows

            Dim sale As New CWSale(chargeDate) With {.Category = "Store", .SubCategory = dr("CategoryName").ToString, .Amount = 0}
            posSaleList.Add(sale)
        Next

        Return posSaleList
    End Function
    ''' <summary>
    ''' Starts from every SiteType/UnitType pair at zero and assigns each database sale amount to
    ''' the first row whose pair matches. It then adds at most one matching discount amount to each
    ''' row. Example: sales of 500 and a matching discount amount of 20 give 520, so the sign stored
    ''' on the discount decides whether it lowers the total.
    ''' </summary>
    Private Shared Function GetSalesData(ByVal chargeDate As String) As List(Of CWSale)
        Dim saleList As List(Of CWSale) = LoadSaleList(CType(chargeDate, Date))
        Dim saleListFromDb As List(Of genericTSTA) = OperationsDB.GetSalesData(chargeDate)

        For Each sale As genericTSTA In saleListFromDb
            Dim dummyItem As CWSale
            For Each dummyItem In saleList

                ' A match needs Category to equal Type and SubCategory to equal SubType. A
                ' database row with no matching pair is ignored.
                If dummyItem.Category = sale.Type And dummyItem.SubCategory = sale.SubType Then
                    dummyItem.Amount = sale.Amount
                    Exit For
                End If
            Next 'Finished with current list
        Next 'Finished with list from database


        'Going to handle Discounts individually here to take into account 'REV' & 'NRCA'

        Dim discounts As List(Of genericTSTA) = OperationsDB.GetDiscountData(chargeDate)
        For Each sale In saleList

            For Each dis As genericTSTA In discounts

                If dis.type = sale.Category And dis.subtype = sale.SubCategory Then
                    sale.Amount += dis.Amount
                    Exit For
                End If

            Next 'Found Correct type and subtype

        Next 'Looking for matching Sales

        Return saleList
    End Function

    ''' <summary>
    ''' Produces one Taxes row per tax ID, whose amount is the reservation tax subtotal plus the
    ''' misc-charge and POS subtotals for the same ID on that date. Example: reservation 12.00, misc
    ''' 1.50 and POS 3.00 give 16.50. POS tax is queried and merged here whether or not the caller's
    ''' posEnabled flag is set.
    ''' </summary>
    Private Shared Function GetTaxData(ByVal chargeDate As String, ByVal taxList As TaxList) As List(Of CWSale)
        Dim dumList As New List(Of CWSale)
        For Each tax As Tax In taxList
            dumList.Add(New CWSale(chargeDate, TaxDB.GetRSTaxSubtotal(tax.ID, chargeDate, chargeDate), "Taxes", tax.ID))
        Next

        Dim posDumList As New List(Of CWSale)
        For Each tax As Tax In taxList
            posDumList.Add(New CWSale(chargeDate, POSOperationsDB.GetaxSubtotal(tax.ID, chargeDate, chargeDate), "Taxes", tax.ID))
        Next

        Dim miscDumList As New List(Of CWSale)
        For Each mtax As Tax In taxList
            miscDumList.Add(New CWSale(chargeDate, TaxDB.GetMiscTaxSubtotal(mtax.ID, chargeDate, chargeDate), "Taxes", mtax.ID))
        Next

        ' Each of the three lists holds one row per tax, in taxList order, with Category "Taxes"
        ' and SubCategory set to the tax ID. Each match therefore pairs the same tax across the
        ' three sources.
        For Each item In dumList
            For Each sale In miscDumList
                If sale.Category = item.Category And sale.SubCategory = item.SubCategory Then
                    item.Amount += sale.Amount
                    Exit For
                End If

            Next
            For Each sale In posDumList
                If sale.Category = item.Category And sale.SubCategory = item.SubCategory Then
                    item.Amount += sale.Amount
                    Exit For
                End If

            Next

        Next
        Return dumList


    End Function

    ''' <summary>
    ''' Totals Misc Discount debits that carry an account number; these are reported under Charge
    ''' Account. The decimal result is narrowed to Single on return.
    ''' </summary>
    Private Shared Function GetNonResDiscounts(ByVal chargeDate As String) As Single
        Dim dbase As New DatabaseDB
        Dim sqlString As String

        sqlString = "SELECT SUM(SubTotal) as Amount From DebitsTbl Where datevalue(ChargeDate) = " & DateLiteral(chargeDate) & " AND Category = 'Misc Discount' And Not(AccountNum Is null)"

        Return dbase.GetDecimalValue(sqlString, "Amount")
    End Function

    Private Shared Function GetPhoneElecData(ByVal chargeDate As String) As Single
        Dim dbase As New DatabaseDB
        Dim sqlString As String

        ' The left join keeps debits that have no reservation match, but the saledate filter then
        ' keeps only rows where saledate has a value.
        sqlString = "SELECT SUM(SubTotal) as Amount From DebitsTbl Left Join ReservTbl on DebitsTbl.Resnum = ReservTbl.Resnum Where Category = 'Phone/Cable Charges' AND datevalue(ChargeDate) = " & DateLiteral(chargeDate) & " AND not(saledate is null)"
        Return dbase.GetDecimalValue(sqlString, "Amount")
    End Function

    Private Shared Function GetElectricMeterData(ByVal chargeDate As String) As Single
        Dim dbase As New DatabaseDB
        Dim sqlString As String

        sqlString = "SELECT SUM(SubTotal) as Amount From DebitsTbl Left Join ReservTbl on DebitsTbl.Resnum = ReservTbl.Resnum Where Category = 'Electric Meter Charges' AND datevalue(ChargeDate) = " & DateLiteral(chargeDate) & " And Not(saledate Is null)"
        Return dbase.GetDecimalValue(sqlString, "Amount")
    End Function

    ''' <summary>
    ''' Each case sums SubTotal over Misc Additional Charges debits for the date. Fees are picked
    ''' either by description text or by the Apply value of the charge item whose description
    ''' matches. The final Return 0 is reached only for a value outside the four cases.
    ''' </summary>
    Private Shared Function GetOtherRerservationCharges(ByVal ChargeType As ChargeType, ByVal chargeDate As String) As Single
        Dim dbase As New DatabaseDB
        Dim sqlString As String

        Select Case ChargeType
            Case ChargeType.Cancellations
                sqlString = "SELECT SUM(SubTotal) as Amount From DebitsTbl Where Category = 'Misc Additional Charges' AND (Description Like '%Cancellation%') AND datevalue(ChargeDate) = " & DateLiteral(chargeDate)
                Return dbase.GetDecimalValue(sqlString, "Amount")
            Case ChargeType.BookingFees
                'This will get the old original Booking fee charge
                sqlString = "SELECT SUM(SubTotal) as Amount From DebitsTbl INNER JOIN ChargeDiscItemsTbl on DebitsTbl.Description = ChargeDiscItemsTbl.Description Where DebitsTbl.Category = 'Misc Additional Charges' AND ChargeDiscItemsTbl.Apply='ResFee' AND datevalue(DebitsTbl.ChargeDate) = " & DateLiteral(chargeDate)
                Dim dbAmt As Single = dbase.GetDecimalValue(sqlString, "Amount")

                'This will get any new Booking fees as they will be coded to the charge on the Setup ChargeTab
                sqlString = "SELECT Sum(SubTotal) as Amount FROM (ChargeDiscItemsTbl a INNER JOIN WebResSetup ON a.ItemCode = WebResSetup.BookingFeeCharge) INNER JOIN DebitsTbl on a.Description = DebitsTbl.Description WHERE (((DebitsTbl.[Category])='Misc Additional Charges')) AND datevalue(DebitsTbl.ChargeDate) = " & DateLiteral(chargeDate)

                ' Booking fees are the two sums added together. For example, 15.00 from the ResFee
                ' items and 10.00 from the setup booking charge return 25.00.
                Return dbAmt + dbase.GetDecimalValue(sqlString, "Amount")
            Case ChargeType.GuaranteedSiteFees
                sqlString = "SELECT SUM(SubTotal) as Amount From DebitsTbl INNER JOIN ChargeDiscItemsTbl on DebitsTbl.Description = ChargeDiscItemsTbl.Description Where Category = 'Misc Additional Charges' AND ChargeDiscItemsTbl.Apply='GuaranteeSpace' AND datevalue(ChargeDate) = " & DateLiteral(chargeDate)
                Return dbase.GetDecimalValue(sqlString, "Amount")
            Case ChargeType.CreditCardSurcharge
                sqlString = "SELECT SUM(SubTotal) as Amount From DebitsTbl INNER JOIN ChargeDiscItemsTbl on DebitsTbl.Description = ChargeDiscItemsTbl.Description Where Category = 'Misc Additional Charges' AND ChargeDiscItemsTbl.Apply='Credit' AND datevalue(ChargeDate) = " & DateLiteral(chargeDate)
                Return dbase.GetDecimalValue(sqlString, "Amount")
        End Select
        Return 0
    End Function

    ''' <summary>
    ''' Computes Other as all Misc Additional Charges for the date minus the four service-fee
    ''' totals. Example: a total of 100.00 with cancellations 10, booking 5, surcharge 3 and
    ''' guarantee 2 leaves 80.00.
    ''' </summary>
    Private Shared Function GetOtherMiscChargesData(ByVal chargeDate As String) As Single
        Dim dbase As New DatabaseDB
        Dim sqlString As String

        ' ItemCode Is null is tested explicitly because in SQL a null never satisfies <> 'POS
        ' Charge'. Without that test, charges with no item code would be excluded, while store
        ' charges are meant to be left out.
        sqlString = "SELECT SUM(SubTotal) as Amount From DebitsTbl Where Category = 'Misc Additional Charges' AND (ItemCode Is null Or itemcode <> 'POS Charge') AND datevalue(ChargeDate) = " & DateLiteral(chargeDate)

        Dim nonReservationCharges As Single = dbase.GetDecimalValue(sqlString, "Amount")

        'Need to take out Cancel,Booking,CCsurcharge, and GuaranteeFees
        nonReservationCharges -= GetOtherRerservationCharges(ChargeType.Cancellations, chargeDate)
        nonReservationCharges -= GetOtherRerservationCharges(ChargeType.BookingFees, chargeDate)
        nonReservationCharges -= GetOtherRerservationCharges(ChargeType.CreditCardSurcharge, chargeDate)
        nonReservationCharges -= GetOtherRerservationCharges(ChargeType.GuaranteedSiteFees, chargeDate)

        Return nonReservationCharges
    End Function

    ''' <summary>
    ''' Builds one zero-amount row per distinct SiteType/UnitType pair in SiteTbl, taking Category
    ''' from SiteType and SubCategory from UnitType. GetSalesData then fills in the amounts.
    ''' </summary>
    Private Shared Function LoadSaleList(ByVal chargeDate As Date) As List(Of CWSale)
        Dim dba As New DataAccess
        Dim saleList As New List(Of CWSale)
        Dim dt As DataTable = dba.GetTable("SELECT Distinct SiteType, UnitType FROM SiteTbl")

        For Each dr As DataRow In dt.Rows

            Dim sale As New CWSale(chargeDate) With {.Category = dr("SiteType").ToString, .SubCategory = dr("UnitType").ToString, .Amount = 0}
            saleList.Add(sale)
        Next

        Return saleList
    End Function

    ''' <summary>
    ''' CDate parses the string under the current culture, and the date is then written with the
    ''' invariant culture as month/day/year between # signs. The escaped slashes stay literal
    ''' slashes whatever the date separator. Example: month 3, day 5 gives #03/05/ followed by the
    ''' four-digit year and #.
    ''' </summary>
    Private Shared Function DateLiteral(ByVal chargeDate As String) As String
        Return "#" & CDate(chargeDate).ToString("MM\/dd\/yyyy", CultureInfo.InvariantCulture) & "#"
    End Function

    Private Shared Function LoadReceiptList() As List(Of CWReceipt)

    End Function

#End Region

End Class
