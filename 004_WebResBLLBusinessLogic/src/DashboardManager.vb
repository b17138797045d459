' Builds the DataTables behind a dashboard of reservation counts, occupancy, guest load, stay
' length, booking window, sales, receipts and revenue per occupied night. The "Get…Data" methods
' query the reservation database (and, for store figures, a second DataAccess opened on
' GetPOSPath) for an inclusive date range and return raw rows. The "…ByTime" and "By…" methods
' take such a table and regroup it in memory with LINQ; GetGroupKey turns each row's date into a
' day, month or year bucket. Several of them then pivot the result into one Date column plus one
' column per category or site type. GetOccupancyData and GetRevPOSData both empty and refill the
' database's DateTable before joining against it, so its contents always reflect the most recent
' of those calls.
Imports WebRes.DB
Imports WebRes.Util
Imports WebRes.BO

''' <summary>
''' All members are Shared and keep no state between calls; each query method creates its own
''' DataAccess objects.
''' </summary>
Public Class DashboardManager
	''' <summary>
	''' Chooses the bucket GetGroupKey builds for a row's date; None maps every row to the same key
	''' (Nothing), so a grouping method returns one overall group.
	''' </summary>
	Public Enum GroupBy
		Monthly
		Daily
		Yearly
		None
	End Enum
	Private Enum ChargeType
		Cancellations
		BookingFees
		GuaranteedSiteFees
		CreditCardSurcharge
	End Enum
	''' <summary>
	''' Get transactions grouped by transaction date
	''' </summary>
	''' <returns>datatable of datacolumns</returns>
	Public Shared Function GetRentCharges(ByVal GroupBY As GroupBy, ByVal DateStart As Date, ByVal DateEnd As Date) As DataTable
		Dim dt As DataTable

		Dim db As New Database.DataAccess
		Dim sql As String

		' Only Monthly, Daily and Yearly build a query here. Each one sums CampChargesTbl.SubTotal
		' over the inclusive range, and the dates are spliced in as Access #…# literals using the
		' Date's default string form.
		Select Case GroupBY
			Case groupBy.Monthly
				' Monthly rows are labelled with day 15 of their month, the same key GetGroupKey
				' uses. For example, charges on the 3rd and the 28th of one month both add into
				' that month's 15th.
				sql = "Select DateSerial(Year(ChargeDate),Month(ChargeDate),15) AS [RentChargeDate], Sum(CampChargesTbl.SubTotal) as Rent " &
				"From CampChargesTbl " &
				"Where ChargeDate >= #" & DateStart & "# AND ChargeDate <= #" & DateEnd & "# " &
				"Group By Year(ChargeDate), Month(ChargeDate)"
			Case groupBy.Daily
				sql = "Select DateValue(ChargeDate) AS [RentChargeDate], Sum(CampChargesTbl.SubTotal) as Rent " &
				"From CampChargesTbl " &
				"Where ChargeDate >= #" & DateStart & "# AND ChargeDate <= #" & DateEnd & "# " &
				"Group By DateValue(ChargeDate)"
			Case groupBy.Yearly
				' Yearly output holds the year number itself rather than a Date, unlike the
				' Monthly and Daily branches.
				sql = "Select Year(ChargeDate) AS [RentChargeDate], Sum(CampChargesTbl.SubTotal) as Rent " &
				"From CampChargesTbl " &
				"Where ChargeDate >= #" & DateStart & "# AND ChargeDate <= #" & DateEnd & "# " &
				"Group By Year(ChargeDate)"
		End Select
		Try
			dt = db.GetTable(sql)
			Return dt
		Catch ex As Exception
			Return New DataTable
		Finally
		End Try

	End Function

	''' <summary>
	''' Group a datatable by datecolumn
	''' </summary>
	Public Shared Function RegroupOpsDataByTime(ByVal GroupBY As GroupBy, ByVal dt As DataTable) As DataTable
		' Expects lower-case column names; DataTable falls back to a case-insensitive lookup, so
		' the "Date", "Std Reservations"… columns built by GetOpsData match. Each count is summed
		' per bucket; for example, Monthly adds the 30 daily rows of a month into a single row
		' keyed to that month's 15th.
		Dim dtResults = (From row In dt
						  Let dateValue = row.Field(Of Date)("date")
						 Group row By key = GetGroupKey(GroupBY, dateValue) Into Group
						 Select theDate = key, stdRes = Group.Sum(Function(r) r.Field(Of Integer)("std reservations")), webRes = Group.Sum(Function(r) r.Field(Of Integer)("web reservations")),
							 cancln = Group.Sum(Function(r) r.Field(Of Integer)("cancellations")), checkIn = Group.Sum(Function(r) r.Field(Of Integer)("check ins")),
							 checkout = Group.Sum(Function(r) r.Field(Of Integer)("check outs")))

		' The output keeps the column names and order that GetOpsData produces, so the regrouped
		' table has the same shape as the daily one.
		Dim dt_Result As New DataTable
		dt_Result.Columns.Add("Date", GetType(Date))
		dt_Result.Columns.Add("Std Reservations", GetType(Integer))
		dt_Result.Columns.Add("Web Reservations", GetType(Integer))
		dt_Result.Columns.Add("Cancellations", GetType(Integer))
		dt_Result.Columns.Add("Check Ins", GetType(Integer))
		dt_Result.Columns.Add("Check Outs", GetType(Integer))

		For Each c In dtResults
			dt_Result.Rows.Add(c.theDate, c.stdRes, c.webRes, c.cancln, c.checkIn, c.checkout)
		Next

		Try
			Return dt_Result
		Catch ex As Exception
			Return New DataTable
		Finally

		End Try
	End Function

	''' <summary>
	''' Returns Object so that None can yield Nothing as a key. Daily strips the time of day, so two
	''' charges at different times of one day share a key. Monthly maps any day to the 15th of its
	''' month, and Yearly maps to the first of January. Values outside the enum throw.
	''' </summary>
	Private Shared Function GetGroupKey(ByVal groupBy As GroupBy, ByVal cDateValue As DateTime) As Object
		Select Case groupBy
			Case GroupBy.Daily
				Return cDateValue.Date
			Case GroupBy.Monthly
				Return New Date(cDateValue.Year, cDateValue.Month, 15)
			Case GroupBy.Yearly
				Return New Date(cDateValue.Year, 1, 1)
			Case GroupBy.None
				Return Nothing
			Case Else
				Throw New InvalidOperationException("Invalid GroupBy value")
		End Select
	End Function

	''' <summary>
	''' Sums "amount" per distinct "category" string, as aliased by GetSalesData and
	''' GetReceiptsData. Rows with a null category form their own group. The output rows follow the
	''' order in which each category first appears.
	''' </summary>
	Public Shared Function GetResultsByCategory(ByVal dt As DataTable) As DataTable
		Dim dtResults = (From row In dt
						 Group row By key = row.Field(Of String)("category") Into Group
						 Select Category = key, Amount = (Group.Sum(Function(r) r.Field(Of Decimal)("amount"))))

		Dim dt_Result As New DataTable
		dt_Result.Columns.Add("Category", GetType(String))
		dt_Result.Columns.Add("Amount", GetType(Decimal))

		For Each c In dtResults
			dt_Result.Rows.Add(c.Category, c.Amount)
		Next

		Try
			Return dt_Result
		Catch ex As Exception
			Return New DataTable
		Finally

		End Try
	End Function

	''' <summary>
	''' Rows whose category text contains "Cash" (a case-sensitive test) go to "Cash"; every other
	''' row goes to "Credit". For example, "Res-Cash" and "Store-Cash" from GetReceiptsData both
	''' land in "Cash", so the result has at most two rows.
	''' </summary>
	Public Shared Function GetReceiptsByCashCredit(ByVal dt As DataTable) As DataTable
		Dim dtResults = (From row In dt
						 Let categoryType = If(row.Field(Of String)("Category").Contains("Cash"), "Cash", "Credit")
						 Group row By categoryType Into Group
						 Select Category = categoryType, Amount = Group.Sum(Function(r) r.Field(Of Decimal)("Amount")))

		Dim dt_Result As New DataTable
		dt_Result.Columns.Add("Category", GetType(String))
		dt_Result.Columns.Add("Amount", GetType(Decimal))

		For Each c In dtResults
			dt_Result.Rows.Add(c.Category, c.Amount)
		Next

		Try
			Return dt_Result
		Catch ex As Exception
			Return New DataTable
		Finally

		End Try
	End Function

	''' <summary>
	''' Groups only by subcategory, so the same subcategory under two categories merges. For
	''' example, "Discount" amounts from different categories are added together.
	''' </summary>
	Public Shared Function GetResultsBySubCategory(ByVal dt As DataTable) As DataTable
		Dim dtResults = (From row In dt
						 Group row By key = row.Field(Of String)("subcategory") Into Group
						 Select SubCategory = key, Amount = (Group.Sum(Function(r) r.Field(Of Decimal)("amount"))))

		Dim dt_Result As New DataTable
		dt_Result.Columns.Add("SubCategory", GetType(String))
		dt_Result.Columns.Add("Amount", GetType(Decimal))

		For Each c In dtResults
			dt_Result.Rows.Add(c.SubCategory, c.Amount)
		Next

		Try
			Return dt_Result
		Catch ex As Exception
			Return New DataTable
		Finally

		End Try
	End Function

	''' <summary>
	''' Groups on the (category, subcategory) pair, giving one row per distinct combination with its
	''' summed amount.
	''' </summary>
	Public Shared Function GetResultsByCategorySubCat(ByVal dt As DataTable) As DataTable
		Dim dtResults = (From row In dt
						 Group row By Category = row.Field(Of String)("category"), SubCategory = row.Field(Of String)("subcategory") Into Group
						 Select Category, SubCategory, Amount = (Group.Sum(Function(r) r.Field(Of Decimal)("amount"))))

		Dim dt_Result As New DataTable
		dt_Result.Columns.Add("Category", GetType(String))
		dt_Result.Columns.Add("SubCategory", GetType(String))
		dt_Result.Columns.Add("Amount", GetType(Decimal))

		For Each c In dtResults
			dt_Result.Rows.Add(c.Category, c.SubCategory, c.Amount)
		Next

		Try
			Return dt_Result
		Catch ex As Exception
			Return New DataTable
		Finally

		End Try
	End Function

	''' <summary>
	''' Works in two stages. First it sums "amount" per (period key, category). Then it pivots into
	''' one row per period and one Decimal column per category.
	''' </summary>
	Public Shared Function GetCategoryTotalsByTime(ByVal GroupBY As GroupBy, ByVal dt As DataTable) As DataTable
		Dim dtResults = (From row In dt
						 Let dateValue = row.Field(Of Date)("date")
						 Group row By GroupKey = GetGroupKey(GroupBY, dateValue), Category = row.Field(Of String)("category") Into Group
						 Select [Date] = GroupKey, Category, TotalAmount = Group.Sum(Function(r) r.Field(Of Decimal)("amount")))
		' This intermediate long-form table is the source for both the pivot's column list and its
		' cell values.
		Dim dt_Result As New DataTable
		dt_Result.Columns.Add("Date", GetType(Date))
		dt_Result.Columns.Add("Category", GetType(String))
		dt_Result.Columns.Add("TotalAmount", GetType(Decimal))

		For Each c In dtResults
			dt_Result.Rows.Add(c.Date, c.Category, c.TotalAmount)
		Next

		' `categories` is a deferred query: it is enumerated once to create the columns and again
		' inside the row loop, so each time it yields the same names in the same order.
		Dim query = From row In dt_Result
					Select row.Field(Of String)("category")
		Dim categories = query.Distinct

		Dim dt_Results2 = New DataTable
		dt_Results2.Columns.Add("Date", GetType(Date))
		' A null category still gets a column, but the loop below never fills it, so that column
		' stays DBNull.
		For Each category In categories
			dt_Results2.Columns.Add(category, GetType(Decimal))
		Next

		Dim query2 = From row In dt_Result
					 Select row.Field(Of Date)("date")
		Dim dates = query2.Distinct

		' One pivot row is built per distinct period, in order of first appearance in dt_Result.
		For Each [cDate] In dates
			Dim drNew = dt_Results2.NewRow
			drNew.Item("Date") = [cDate]

			For Each category In categories
				If category IsNot Nothing Then
					' This rescans dt_Result for every date × category cell. Sum over no matching
					' rows returns 0. For example, if period P has Store rows of 10 and 5, the
					' first stage gives 15, and any category with no rows in P gets 0 rather than
					' DBNull.
					Dim total = (From row In dt_Result Where row.Field(Of Date)("date") = [cDate] AndAlso row.Field(Of String)("category") = category Select row.Field(Of Decimal)("Totalamount")).Sum
					drNew.Item(category) = total
				Else
					' ignore
				End If
			Next
			dt_Results2.Rows.Add(drNew)
		Next


		Try
			Return dt_Results2
		Catch ex As Exception
			Return New DataTable
		Finally
		End Try
	End Function

	''' <summary>
	''' Stacks several queries into one long table with columns Date, Category, SubCategory and
	''' Amount, one row per day and label. The first query fixes dtSales' schema, and the later rows
	''' are added into it.
	''' </summary>
	Public Shared Function GetSalesData(ByVal DateStart As Date, ByVal DateEnd As Date) As DataTable
		Dim db As New WebRes.DB.Database.DataAccess
		Dim sql As String = ""
		Dim dtSales As New DataTable
		Dim dtOther As New DataTable

		'Get Rent charges
		sql = "SELECT DateValue(CampChargesTbl.ChargeDate) as [Date], ReservTbl.ResType AS Category, SiteTbl.UnitType AS SubCategory, SUM(SubTotal) as Amount " &
			"From (CampChargesTbl Left Join ReservTbl on CampChargesTbl.Resnum = ReservTbl.Resnum) " &
			"LEFT JOIN SiteTbl on (ReservTbl.ResType = SiteTbl.SiteType And ReservTbl.Sitenum = SiteTbl.Sitenum) " &
			"Where datevalue(ChargeDate) >= #" & DateStart.Date & "# " &
			"And datevalue(ChargeDate) <= #" & DateEnd.Date & "# " &
			"AND Not (campchargestbl.Ratecode = 'Tax1' or campchargestbl.Ratecode = 'Tax2' or campchargestbl.Ratecode = 'Tax3') " &
			"AND not(saledate is null) " &
			"AND not (Status = 'Cancelled') " &
			"Group By datevalue(ChargeDate),Reservtbl.ResType, SiteTbl.UnitType"

		dtSales = db.GetTable(sql)

		' Misc Discount debits are labelled the same way as rent, by reservation type and unit
		' type, and handed to AppendTable along with dtSales.
		sql = "SELECT DateValue(ChargeDate) as [Date], ReservTbl.ResType AS Category, SiteTbl.UnitType as SubCategory, SUM(SubTotal) as Amount " &
				"From (DebitsTbl " &
				"Left Join ReservTbl on DebitsTbl.Resnum = ReservTbl.Resnum) " &
				"LEFT JOIN SiteTbl on (ReservTbl.ResType = SiteTbl.SiteType And ReservTbl.Sitenum = SiteTbl.Sitenum) " &
				"Where datevalue(ChargeDate) >= #" & DateStart.Date & "# " &
				"And datevalue(ChargeDate) <= #" & DateEnd.Date & "# " &
				"And Category = 'Misc Discount' " &
				"Group By datevalue(ChargeDate), Reservtbl.ResType, SiteTbl.UnitType"
		dtSales = db.AppendTable(dtSales, sql)

		'GET DISCOUNTS
		sql = "SELECT DateValue(ChargeDate) as [Date], " &
				"SUM(SubTotal) as Amount " &
				"From DebitsTbl " &
				"Where datevalue(ChargeDate) >= #" & DateStart.Date & "# " &
				"And datevalue(ChargeDate) <= #" & DateEnd.Date & "# " &
				"AND Category = 'Misc Discount' " &
				"And Not(AccountNum Is null) " &
				"Group By datevalue(ChargeDate)"
		dtOther = db.GetTable(sql)

		' The label columns must exist before ImportRow. ImportRow copies values by column name,
		' so the differing column order from this query does not matter.
		dtOther.Columns.Add("Category", GetType(String))
		dtOther.Columns.Add("SubCategory", GetType(String))

		For Each dr As DataRow In dtOther.Rows
			dr("Category") = "Charge Account"
			dr("SubCategory") = "Discount"
			dtSales.ImportRow(dr)
		Next

		'Get Store charges
		Dim db_Pos As New WebRes.DB.Database.DataAccess(WebRes.Util.Globals.Tools.GetPOSPath(), True)
		sql = "SELECT DateValue(DateTime) as [Date], Categories.CategoryName as SubCategory, " &
					"IIf(IsNull(SUM(Total)), 0,Sum(Total)) as Amount " &
					"From Categories " &
					"Left Join ReceiptTbl on Categories.CategoryName = ReceiptTbl.Category " &
					"Where datevalue(DateTime) >= #" & DateStart.Date & "# " &
					"And datevalue(DateTime) <= #" & DateEnd.Date & "# " &
					"And Voided = False " &
					"Group By datevalue(DateTime), CategoryName"
		dtOther = db_Pos.GetTable(sql)
		dtOther.Columns.Add("Category", GetType(String))

		For Each dr As DataRow In dtOther.Rows
			dr("Category") = "Store"
			dtSales.ImportRow(dr)
		Next

		'Get Phone/Cable Utility Fees
		sql = "Select DateValue(ChargeDate) as [Date], SUM(SubTotal) As Amount From DebitsTbl Left Join ReservTbl On DebitsTbl.Resnum = ReservTbl.Resnum " &
				"Where datevalue(ChargeDate) >= #" & DateStart.Date & "# " &
				"And datevalue(ChargeDate) <= #" & DateEnd.Date & "# " &
				"AND Category = 'Phone/Cable Charges' " &
				"AND not(saledate is null) " &
				"Group By datevalue(ChargeDate)"
		FillSalesDT(dtSales, sql, "Utility Fees", "Phone/Cable")

		'Get Electric Meter Fees
		sql = "Select DateValue(ChargeDate) as [Date], SUM(SubTotal) As Amount From DebitsTbl Left Join ReservTbl On DebitsTbl.Resnum = ReservTbl.Resnum " &
				"Where datevalue(ChargeDate) >= #" & DateStart.Date & "# " &
				"And datevalue(ChargeDate) <= #" & DateEnd.Date & "# " &
				"AND Category = 'Electric Meter Charges' " &
				"AND not(saledate is null) " &
				"Group By datevalue(ChargeDate)"
		FillSalesDT(dtSales, sql, "Utility Fees", "Electric Meter")

		'Get Online Booking Fees
		sql = "SELECT DateValue(ChargeDate) as [Date], Sum(SubTotal) as Amount " &
				"FROM DebitsTbl " &
				"WHERE Category ='Misc Additional Charges' AND SubCategory = 'Online Booking Fee' " &
				"And datevalue(ChargeDate) >= #" & DateStart.Date & "# " &
				"And datevalue(ChargeDate) <= #" & DateEnd.Date & "# " &
				"Group By datevalue(ChargeDate)"
		FillSalesDT(dtSales, sql, "Service Fees", "Online Booking Fees")

		'Get Std Booking Fees
		sql = "SELECT DateValue(ChargeDate) as [Date], " &
				"SUM(SubTotal) as Amount " &
				"From DebitsTbl " &
				"Where Category = 'Misc Additional Charges' AND  " &
				"SubCategory = 'Std Booking Fee' AND " &
				"datevalue(ChargeDate) >= #" & DateStart.Date & "# " &
				"And datevalue(ChargeDate) <= #" & DateEnd.Date & "# " &
				"Group By datevalue(ChargeDate)"
		FillSalesDT(dtSales, sql, "Service Fees", "Std Booking Fees")

		'Get Cancellation Fees
		sql = "SELECT DateValue(ChargeDate) as [Date], " &
				"SUM(SubTotal) as Amount " &
				"From DebitsTbl " &
				"Where Category = 'Misc Additional Charges' AND  " &
				"SubCategory = 'Cancellation Fee' AND " &
				"datevalue(ChargeDate) >= #" & DateStart.Date & "# " &
				"And datevalue(ChargeDate) <= #" & DateEnd.Date & "# " &
				"Group By datevalue(ChargeDate)"
		FillSalesDT(dtSales, sql, "Service Fees", "Cancellation Fees")

		'Get Guarantee Space Fees
		sql = "SELECT DateValue(ChargeDate) as [Date], " &
				"SUM(SubTotal) as Amount " &
				"From DebitsTbl " &
				"Where Category = 'Misc Additional Charges' AND  " &
				"SubCategory = 'Guarantee Space Fee' AND " &
				"datevalue(ChargeDate) >= #" & DateStart.Date & "# " &
				"And datevalue(ChargeDate) <= #" & DateEnd.Date & "# " &
				"Group By datevalue(ChargeDate)"
		FillSalesDT(dtSales, sql, "Service Fees", "Guarantee Fees")

		'Get Card Fees
		sql = "SELECT DateValue(ChargeDate) as [Date], " &
				"SUM(SubTotal) as Amount " &
				"From DebitsTbl " &
				"Where Category = 'Misc Additional Charges' AND  " &
				"SubCategory = 'Credit Card Fee' AND " &
				"datevalue(ChargeDate) >= #" & DateStart.Date & "# " &
				"And datevalue(ChargeDate) <= #" & DateEnd.Date & "# " &
				"Group By datevalue(ChargeDate)"
		FillSalesDT(dtSales, sql, "Service Fees", "Surcharge Fees")

		' Catch-all for every other 'Misc Additional Charges' subcategory, so no charge is counted
		' by two of these queries. Because SQL comparisons with NULL are not true, rows whose
		' SubCategory is null match none of the six queries.
		sql = "SELECT DateValue(ChargeDate) as [Date], Sum(SubTotal) as Amount " &
				"FROM DebitsTbl " &
				"WHERE Category ='Misc Additional Charges' AND  " &
				"SubCategory <> 'Online Booking Fee' AND  " &
				"SubCategory <> 'Std Booking Fee' AND  " &
				"SubCategory <> 'Cancellation Fee' AND  " &
				"SubCategory <> 'Guarantee Space Fee' AND  " &
				"SubCategory <> 'Credit Card Fee' " &
				"And datevalue(ChargeDate) >= #" & DateStart.Date & "# " &
				"And datevalue(ChargeDate) <= #" & DateEnd.Date & "# " &
				"Group By datevalue(ChargeDate)"
		FillSalesDT(dtSales, sql, "Misc Fees", "Other Fees")

		' Rows stay per day and per label; totals by category, subcategory or period are produced
		' afterwards by the By… methods.
		Return dtSales
	End Function

	''' <summary>
	''' Combines payments from both databases into Date, Category, SubCategory and Amount rows.
	''' Reservation payments are applied credits other than 'Account Credit'. Store payments are
	''' non-voided credits other than 'Charge Account'.
	''' </summary>
	Public Shared Function GetReceiptsData(ByVal DateStart As Date, ByVal DateEnd As Date) As DataTable
		Dim db As New WebRes.DB.Database.DataAccess
		Dim sql As String = ""
		Dim dtReceipts As New DataTable
		Dim dtOther As New DataTable

		sql = "SELECT DateValue(CreditsTbl.Date) as [Date], CurrencyCategory AS Category, CurrencyType AS SubCategory, SUM(AmountApplied) as Amount " &
				"From CreditsTbl " &
				"Where datevalue(Date) >= #" & DateStart.Date & "# " &
				"And datevalue(Date) <= #" & DateEnd.Date & "# " &
				"AND Status = 'Applied' AND CurrencyType <> 'Account Credit' " &
				"Group By datevalue(Date),CurrencyCategory, CurrencyType"

		dtReceipts = db.GetTable(sql)
		' The "Res-" prefix keeps reservation currency categories apart from store ones with the
		' same name. For example, "Cash" becomes "Res-Cash".
		For Each dr As DataRow In dtReceipts.Rows
			dr("Category") = "Res-" & dr("Category")
		Next

		Dim db_Pos As New WebRes.DB.Database.DataAccess(WebRes.Util.Globals.Tools.GetPOSPath(), True)
		sql = "SELECT DateValue(Credits.DateTime) as [Date], CurrencyCategory AS Category, PaymentType AS SubCategory, SUM(PaymentAmount) as Amount " &
					"From Credits " &
					"Where datevalue(DateTime) >= #" & DateStart.Date & "# " &
					"And datevalue(DateTime) <= #" & DateEnd.Date & "# " &
					"AND Voided = False AND PaymentType <> 'Charge Account' " &
					"Group By datevalue(DateTime),CurrencyCategory, PaymentType"
		dtOther = db_Pos.GetTable(sql)

		' The "Store-" prefix is written before the rows are imported, so the copies in dtReceipts
		' carry it.
		For Each dr As DataRow In dtOther.Rows
			dr("Category") = "Store-" & dr("Category")
		Next

		For Each dr As DataRow In dtOther.Rows
			dtReceipts.ImportRow(dr)
		Next

		Return dtReceipts
	End Function

	''' <summary>
	''' Runs qry on a new default DataAccess (the reservation database, not the store one). The
	''' query must return Date and Amount columns. The method stamps fixed labels on every row and
	''' imports them into dt, mutating it in place; the returned table is that same dt.
	''' </summary>
	Private Shared Function FillSalesDT(ByVal dt As DataTable, ByVal qry As String, ByVal Category As String, ByVal SubCategory As String) As DataTable
		Dim ops As New WebRes.DB.Database.DataAccess
		Dim dt1 As DataTable = ops.GetTable(qry)
		dt1.Columns.Add("Category", GetType(String))
		dt1.Columns.Add("SubCategory", GetType(String))

		For Each dr As DataRow In dt1.Rows
			dr("Category") = Category
			dr("SubCategory") = SubCategory
			dt.ImportRow(dr)
		Next

		Return dt

	End Function
	''' <summary>
	''' Gets Occupancy by reservation. If a reservation goes past midnight, each day gets credit
	''' </summary>
	Public Shared Function GetOccupancyData(ByVal DateStart As Date, ByVal DateEnd As Date) As DataTable
		Dim db As New WebRes.DB.Database.DataAccess
		Dim sql As String = ""
		Dim dtOps As New DataTable
		Dim dtTemp As New DataTable
		Dim [cDate] As Date

		' Equal dates are allowed and produce a single day.
		If DateStart > DateEnd Then
			Throw New ArgumentException("Start Date must be before End Date")
		End If

		' Rebuilds DateTable with exactly one row per calendar day in the range; the transaction
		' commits the delete and all inserts together. For example, a three-day range leaves three
		' rows.
		db.BeginTransaction()

		sql = "Delete From DateTable"
		db.ExecuteNonQuery(sql)

		sql = "Insert Into DateTable ([Date]) Values (#" & DateStart.Date & "#)"
		db.ExecuteNonQuery(sql)

		[cDate] = DateStart.Date.AddDays(1)
		Do Until [cDate] > DateEnd.Date
			sql = "Insert Into DateTable ([Date]) Values (#" & [cDate] & "#)"
			db.ExecuteNonQuery(sql)
			[cDate] = [cDate].AddDays(1)
		Loop

		db.CommitTransaction()

		' The LEFT JOIN from DateTable keeps days with no reservation as rows with null
		' ResType/UnitType, and "Status Is NULL" lets those rows through. A reservation covers
		' each night from check-in up to, but not including, check-out. For example, a stay from
		' day 1 to day 3 counts on days 1 and 2. Rented counts guests with GuestID above 0 or
		' equal to -2, and Maint counts GuestID 0.
		sql = "SELECT DateTable.Date,ResType as sType, UnitType AS SubType, " &
				"Count(IIF(resnum IS NOT NULL AND (GuestID > 0 OR GuestID = -2), 1, NULL)) AS Rented, " &
				"Count(IIF(resnum IS NOT NULL AND GuestID = 0, 1, NULL)) AS Maint, " &
				"(Sum(Adults)) As TotalAdults, " &
				"Sum(Children) as TotalChildren, " &
				"Sum(FreeChildren) as TotalFreeChildren, " &
				"Sum(Pets) as TotalPets " &
				"FROM (DateTable " &
				"LEFT JOIN Reservtbl ON ReservTbl.checkin <= DateTable.Date And ReservTbl.checkout > DateTable.Date) " &
				"LEFT JOIN SiteTbl ON ReservTbl.ResType = SiteTbl.SiteType And ReservTbl.SiteNum = SiteTbl.SiteNum " &
				"WHERE (Status Is NULL Or Not status = 'Cancelled') " &
				"GROUP BY ResType, UnitType, DateTable.Date " &
				"ORDER BY DateTable.Date;"

		dtOps = db.GetTable(sql)
		dtOps.Columns.Add("TotalUnits", GetType(Integer))
		dtOps.Columns.Add("TotalPeople", GetType(Integer))
		dtOps.Columns.Add("Occupancy", GetType(Decimal))


		' For each distinct site type/unit type pair, every row is scanned. Only rows matching the
		' pair receive TotalUnits, Occupancy and TotalPeople; rows matching no pair keep DBNull in
		' those columns.
		Dim siteList = Gateway.SiteDB.GetDistictSiteTypes()
		For Each s In siteList
			Dim iResult As Integer
			'get site count for each sitetype/subtype
			iResult = Gateway.SiteDB.GetSiteCount(s.SiteType, s.UnitType)
			For Each dr As DataRow In dtOps.Rows

				'verify no null values
				If IsDBNull(dr("sType")) Then
					dr("sType") = ""
					dr("TotalUnits") = 0
					dr("Occupancy") = 0
					dr("TotalPeople") = 0
					dr("TotalAdults") = 0
					dr("TotalChildren") = 0
					dr("TotalFreeChildren") = 0
					dr("TotalPets") = 0
				Else
					' A blank SubType only matches a site pair whose UnitType is also blank.
					If IsDBNull(dr("SubType")) Then
						dr("SubType") = ""
					End If
					If dr("sType") = s.SiteType And dr("SubType") = s.UnitType Then
						dr("TotalUnits") = iResult
						' Occupancy is a percentage of the pair's site count. For example, 6
						' rented out of 20 sites gives 30.
						dr("Occupancy") = (dr("Rented") / iResult) * 100
						dr("TotalPeople") = dr("TotalAdults") + dr("TotalChildren") + dr("TotalFreeChildren")
					End If
				End If
			Next
		Next

		Return dtOps
	End Function


	''' <summary>
	''' Builds one row per day of the range, then adds one count column per query. AddColumnToDT
	''' matches each count to its day and fills 0 where a day has none. The resulting column names
	''' ("Std Reservations", "Check Ins", "Repeat"…) are what RegroupOpsDataByTime and
	''' GetGuestTypeByTime read.
	''' </summary>
	Public Shared Function GetOpsData(ByVal DateStart As Date, ByVal DateEnd As Date) As DataTable
		Dim db As New WebRes.DB.Database.DataAccess
		Dim sql As String = ""
		Dim dtTemp As New DataTable
		Dim dtResults As New DataTable
		Dim dtStdResults As New DataTable
		Dim [cDate] As Date

		If DateStart > DateEnd Then
			Throw New ArgumentException("Start Date must be before End Date")
		End If
		dtResults.Columns.Add("Date", GetType(Date))
		[cDate] = DateStart.Date
		Do Until [cDate] > DateEnd.Date
			' The single-element array sets only the Date column of the new row.
			dtResults.Rows.Add({[cDate]})
			[cDate] = [cDate].AddDays(1)
		Loop

		'get std reservations by reservation date
		sql = "SELECT DateMade as [Date], Count(Resnum) as [Std Reservations] from ReservTbl " &
				"WHERE WebOrderNumber =0 and (GuestID>0 OR GuestID =-2)AND DateMade >= #" & DateStart.Date & "# " &
				"AND DateMade <= #" & DateEnd.Date & "# " &
				"Group By DateMade"
		dtTemp = db.GetTable(sql)
		dtResults = AddColumnToDT(dtResults, dtTemp)
		dtTemp.Dispose()

		'get web reservations by reservation date
		sql = "SELECT DateMade as [Date], Count(Resnum) as [Web Reservations] from ReservTbl " &
				"WHERE WebOrderNumber <> 0 AND DateMade >= #" & DateStart.Date & "# " &
				"AND DateMade <= #" & DateEnd.Date & "# " &
				"Group By DateMade"
		dtTemp = db.GetTable(sql)
		dtResults = AddColumnToDT(dtResults, dtTemp)
		dtTemp.Dispose()

		'get cancellations
		sql = "SELECT DateValue(Date) as [Date], Count(Resnum) as [Cancellations] from CancelTbl " &
				"WHERE CancelType = 'Cancel' AND DateValue(Date) >= #" & DateStart.Date & "# " &
				"AND DateValue(Date) <= #" & DateEnd.Date & "# " &
				"Group By DateValue(Date)"
		dtTemp = db.GetTable(sql)
		dtResults = AddColumnToDT(dtResults, dtTemp)
		dtTemp.Dispose()

		'get checkins/checkouts
		sql = "SELECT CheckIn as [Date], Count(Resnum) as [Check Ins] from ReservTbl " &
				"WHERE (GuestID>0 OR GuestID =-2) and not Status = 'Cancelled' AND CheckIn >= #" & DateStart.Date & "# " &
				"AND CheckIn <= #" & DateEnd.Date & "# " &
				"Group By CheckIn"
		dtTemp = db.GetTable(sql)
		dtResults = AddColumnToDT(dtResults, dtTemp)
		dtTemp.Dispose()

		sql = "SELECT CheckOut as [Date], Count(Resnum) as [Check Outs] from ReservTbl " &
				"WHERE (GuestID>0 OR GuestID =-2) and not Status = 'Cancelled' AND CheckOut >= #" & DateStart.Date & "# " &
				"AND CheckOut <= #" & DateEnd.Date & "# " &
				"Group By CheckOut"
		dtTemp = db.GetTable(sql)
		dtResults = AddColumnToDT(dtResults, dtTemp)
		dtTemp.Dispose()

		' A check-in counts as Repeat when the same guest has an earlier check-in, either in
		' reservtbl or in the guest history archive.
		sql = "Select r.checkin as [Date], " &
				  "Count(IIF(resnum IS NOT NULL AND GuestID > 0, 1, NULL)) As Repeat " &
				  "From reservtbl As r " &
				  "Where r.checkIn >= #" & DateStart.Date & "# And r.checkIn < #" & DateEnd.Date & "# And r.status <> 'Cancelled' AND (r.guestID IN (SELECT guestID FROM reservtbl WHERE checkIn < r.checkin) OR r.guestID IN (SELECT guestID FROM guesthistoryarchivetbl WHERE checkIn < r.checkin)) Group By r.checkin Order By r.checkin;"
		dtTemp = db.GetTable(sql)
		dtResults = AddColumnToDT(dtResults, dtTemp)
		dtTemp.Dispose()

		Return dtResults
	End Function

	''' <summary>
	''' Late-bound helper that appends source column 1 (name and type) to dt_Result. For each row it
	''' looks up source rows with an equal "Date" and copies the first match's value, or 0 if there
	''' is none. For example, a three-day skeleton and a source holding only day 2 with a count of 4
	''' gives 0, 4, 0.
	''' </summary>
	Private Shared Function AddColumnToDT(ByVal dt_Result As Object, ByVal dt As Object) As DataTable
		dt_Result.columns.add(dt.columns(1).columnname, dt.columns(1).datatype)

		For Each dr As DataRow In dt_Result.rows
			Dim selectedDate As Date = dr("Date")
			Dim drs() As DataRow
			' The filter embeds the date's string form as a #…# literal, so the match is on the
			' exact date value.
			drs = dt.Select("Date = #" & selectedDate & "#")
			If drs.Length > 0 Then
				dr.Item(dt.columns(1).columnname) = drs(0).Item(dt.columns(1).columnname)
			Else
				dr.Item(dt.columns(1).columnname) = 0
			End If

		Next

		Return dt_Result
	End Function

	''' <summary>
	''' Groups by period and site type, merging unit subtypes. Daily sums units, rented and
	''' maintenance across the subtypes. Monthly and Yearly average them over every row in the group
	''' (days × subtypes) instead.
	''' </summary>
	Public Shared Function GetOccupancyByTypeByTime(ByVal GroupBY As GroupBy, ByVal dt As DataTable) As DataTable

		Dim dtResults = (From row In dt
						 Let dateValue = row.Field(Of Date)("date")
						 Group row By GroupKey = GetGroupKey(GroupBY, dateValue), sType = row.Field(Of String)("sType") Into Group
						 Let TotalUnits = If(GroupBY <> GroupBy.Daily, Group.Average(Function(r) r.Field(Of Integer)("TotalUnits")), Group.Sum(Function(r) r.Field(Of Integer)("TotalUnits"))),
						  Rented = If(GroupBY <> GroupBy.Daily, Group.Average(Function(r) r.Field(Of Integer)("Rented")), Group.Sum(Function(r) r.Field(Of Integer)("Rented"))),
						  Maint = If(GroupBY <> GroupBy.Daily, Group.Average(Function(r) r.Field(Of Integer)("Maint")), Group.Sum(Function(r) r.Field(Of Integer)("Maint")))
						 Select [Date] = GroupKey, sType, TotalUnits, Rented, Maint,
						  TotalOccupancy = IIf(TotalUnits - Maint = 0, 0, Rented / (TotalUnits - Maint) * 100))

		Dim dt_Result As New DataTable
		dt_Result.Columns.Add("Date", GetType(Date))
		dt_Result.Columns.Add("sType", GetType(String))
		dt_Result.Columns.Add("Occupancy", GetType(Decimal))

		For Each c In dtResults
			dt_Result.Rows.Add(c.Date, c.sType, c.TotalOccupancy)
		Next

		Dim query = From row In dt_Result
					Select row.Field(Of String)("sType")
		Dim types = query.Distinct

		Dim dt_Results2 = New DataTable
		dt_Results2.Columns.Add("Date", GetType(Date))
		'add the sitetypes as columns
		For Each category In types
			' A blank site type, such as the "" written for empty days, still gets a column, but
			' the loop below leaves it unfilled.
			dt_Results2.Columns.Add(category, GetType(Decimal))
		Next

		Dim query2 = From row In dt_Result
					 Select row.Field(Of Date)("date")
		Dim dates = query2.Distinct

		For Each [cDate] In dates
			Dim drNew = dt_Results2.NewRow
			'add date as first column
			drNew.Item("Date") = [cDate]

			'for each type, calculate the overall occupancy percentage
			For Each category In types
				If String.IsNullOrEmpty(category) Then
					'ignore blanks
				Else
					Dim total = (From row In dt_Result Where row.Field(Of Date)("date") = [cDate] AndAlso row.Field(Of String)("stype") = category Select row.Field(Of Decimal)("Occupancy")).Sum
					drNew.Item(category) = total
				End If
			Next
			dt_Results2.Rows.Add(drNew)
		Next

		Try
			Return dt_Results2
		Catch ex As Exception
			Return New DataTable
		Finally
		End Try
	End Function

	''' <summary>
	''' Groups by period only, across all site types. Daily reports plain sums. Other groupings
	''' divide each sum by the number of distinct days in the bucket to give an average daily load.
	''' For example, 600 adults over 30 days gives 20.
	''' </summary>
	Public Shared Function GetGuestLoadByTime(ByVal GroupBY As GroupBy, ByVal dt As DataTable) As DataTable

		Dim dtResults = (From row In dt
						 Let dateValue = row.Field(Of Date)("date")
						 Group row By GroupKey = GetGroupKey(GroupBY, dateValue) Into Group
						 Select [Date] = GroupKey,
						 TotalAdults = If(GroupBY <> GroupBy.Daily, Group.Sum(Function(r) r.Field(Of Double)("TotalAdults")) / Group.Select(Function(r) r.Field(Of Date)("date")).Distinct.Count, Group.Sum(Function(r) r.Field(Of Double)("TotalAdults"))),
						 TotalChildren = If(GroupBY <> GroupBy.Daily, Group.Sum(Function(r) r.Field(Of Double)("TotalChildren")) / Group.Select(Function(r) r.Field(Of Date)("date")).Distinct.Count, Group.Sum(Function(r) r.Field(Of Double)("TotalChildren"))),
						 TotalFreeChildren = If(GroupBY <> GroupBy.Daily, Group.Sum(Function(r) r.Field(Of Double)("TotalFreeChildren")) / Group.Select(Function(r) r.Field(Of Date)("date")).Distinct.Count, Group.Sum(Function(r) r.Field(Of Double)("TotalFreeChildren"))),
						 TotalPets = If(GroupBY <> GroupBy.Daily, Group.Sum(Function(r) r.Field(Of Double)("TotalPets")) / Group.Select(Function(r) r.Field(Of Date)("date")).Distinct.Count, Group.Sum(Function(r) r.Field(Of Double)("TotalPets"))))

		Dim dt_Result As New DataTable
		dt_Result.Columns.Add("Date", GetType(Date))
		dt_Result.Columns.Add("Adults", GetType(Decimal))
		dt_Result.Columns.Add("Children", GetType(Decimal))
		dt_Result.Columns.Add("Free Children", GetType(Decimal))
		dt_Result.Columns.Add("Pets", GetType(Decimal))

		For Each c In dtResults
			dt_Result.Rows.Add(c.Date, c.TotalAdults, c.TotalChildren, c.TotalFreeChildren, c.TotalPets)
		Next

		Return dt_Result
	End Function

	''' <summary>
	''' Builds one row per day, adds average stay length and the count of check-ins, then derives
	''' first-time guests and repeat share from "TotalReservations" and "Repeat".
	''' </summary>
	Public Shared Function GetReservationData(ByVal DateStart As Date, ByVal DateEnd As Date) As DataTable
		Dim db As New WebRes.DB.Database.DataAccess
		Dim sql As String = ""
		Dim dtTemp As New DataTable
		Dim dtResults As New DataTable
		Dim [cDate] As Date

		If DateStart > DateEnd Then
			Throw New ArgumentException("Start Date must be before End Date")
		End If

		dtResults.Columns.Add("Date", GetType(Date))
		[cDate] = DateStart.Date
		Do Until [cDate] > DateEnd.Date
			dtResults.Rows.Add({[cDate]})
			[cDate] = [cDate].AddDays(1)
		Loop

		sql = "SELECT ResType as sType, Avg(DateDiff('d',CheckIn,CheckOut)) as [Stay Length] FROM ReservTbl " &
				"LEFT JOIN SiteTbl ON ReservTbl.ResType = SiteTbl.SiteType And ReservTbl.SiteNum = SiteTbl.SiteNum " &
				"WHERE (Status Is NULL Or Not status = 'Cancelled') and (GuestID >0 OR GuestID=-2) " &
				"AND CheckIn >= #" & DateStart.Date & "# AND CheckIn<=#" & DateEnd.Date & "# " &
				"GROUP BY ResType, ReservTbl.CheckIn " &
				"ORDER BY ReservTbl.CheckIn;"
		dtTemp = db.GetTable(sql)
		dtResults = AddColumnToDT(dtResults, dtTemp)
		dtTemp.Dispose()

		sql = "Select r.checkin As [Date], " &
				  "Count(IIF(resnum Is Not NULL And GuestID > 0, 1, NULL)) As TotalReservations " &
				  "From reservtbl As r WHERE r.checkIn >= #" & DateStart.Date & "# And r.checkIn < #" & DateEnd.Date & "# And r.status <> 'Cancelled' " &
				  "Group By r.CheckIn Order By r.CheckIn"
		dtTemp = db.GetTable(sql)
		dtResults = AddColumnToDT(dtResults, dtTemp)
		dtTemp.Dispose()

		dtResults.Columns.Add("1st Time", GetType(Integer))
		dtResults.Columns.Add("Percent Repeat", GetType(Decimal))

		For Each dr As DataRow In dtResults.Rows
			' First-time is the total minus repeats. For example, 12 reservations with 3 repeats
			' gives 9.
			dr.Item("1st Time") = dr.Item("TotalReservations") - dr.Item("Repeat")
			' A zero total is reported as 0% instead of dividing; otherwise 3 repeats of 12 gives
			' 25.
			If dr.Item("TotalReservations") = 0 Then
				dr.Item("Percent Repeat") = 0
			Else
				dr.Item("Percent Repeat") = (dr.Item("Repeat") / dr.Item("TotalReservations") * 100)
			End If
		Next

		Return dtResults

	End Function

	''' <summary>
	''' Reads the "Repeat" and "Check Ins" columns produced by GetOpsData and sums both per period
	''' before deriving the rest. For example, 5 repeats among 20 check-ins gives 15 first-time
	''' guests and 25%. A period with no check-ins reports 0%.
	''' </summary>
	Public Shared Function GetGuestTypeByTime(ByVal GroupBY As GroupBy, ByVal dt As DataTable) As DataTable

		Dim dtResults = (From row In dt
						 Let dateValue = row.Field(Of Date)("date")
						 Group row By GroupKey = GetGroupKey(GroupBY, dateValue) Into Group
						 Let TotalRepeat = Group.Sum(Function(r) r.Field(Of Integer)("Repeat")), TotalReservations = Group.Sum(Function(r) r.Field(Of Integer)("Check Ins"))
						 Select [Date] = GroupKey, TotalRepeat, TotalReservations,
						  Total1stTime = TotalReservations - TotalRepeat,
						  PercentRepeat = IIf(TotalReservations = 0, 0, TotalRepeat / TotalReservations * 100))

		Dim dt_Result As New DataTable
		dt_Result.Columns.Add("Date", GetType(Date))
		dt_Result.Columns.Add("Repeat", GetType(Integer))
		dt_Result.Columns.Add("1st Time", GetType(Integer))
		dt_Result.Columns.Add("Total Reservations", GetType(Integer))
		dt_Result.Columns.Add("Percent Repeat", GetType(Decimal))

		For Each c In dtResults
			dt_Result.Rows.Add(c.Date, c.TotalRepeat, c.Total1stTime, c.TotalReservations, c.PercentRepeat)
		Next

		Try
			Return dt_Result
		Catch ex As Exception
			Return New DataTable
		Finally
		End Try
	End Function

	''' <summary>
	''' Returns one row per non-cancelled guest reservation checking in within the range, keyed by
	''' its check-in date and reservation type. Stay Length is the whole-day difference, so a
	''' check-in on day 1 with check-out on day 4 gives 3.
	''' </summary>
	Public Shared Function GetStayLengthData(ByVal DateStart As Date, ByVal DateEnd As Date) As DataTable
		Dim db As New WebRes.DB.Database.DataAccess
		Dim sql As String = ""
		Dim dtOps As New DataTable

		If DateStart > DateEnd Then
			Throw New ArgumentException("Start Date must be before End Date")
		End If


		sql = "SELECT CheckIn as [Date], ResType as sType, DateDiff('d',CheckIn,CheckOut) as [Stay Length] FROM ReservTbl " &
				"LEFT JOIN SiteTbl ON ReservTbl.ResType = SiteTbl.SiteType And ReservTbl.SiteNum = SiteTbl.SiteNum " &
				"WHERE (Status Is NULL Or Not status = 'Cancelled') and (GuestID >0 OR GuestID=-2) " &
				"AND CheckIn >= #" & DateStart.Date & "# AND CheckIn<=#" & DateEnd.Date & "# " &
				"ORDER BY ReservTbl.CheckIn;"
		dtOps = db.GetTable(sql)

		Return dtOps

	End Function

	''' <summary>
	''' Returns one row per non-cancelled guest reservation made within the range, keyed by the date
	''' it was made. Booking Window is the number of days from booking to check-in; booking 10 days
	''' ahead gives 10.
	''' </summary>
	Public Shared Function GetBookingWindowData(ByVal DateStart As Date, ByVal DateEnd As Date) As DataTable

		Dim db As New WebRes.DB.Database.DataAccess
		Dim sql As String = ""
		Dim dtOps As New DataTable

		If DateStart > DateEnd Then
			Throw New ArgumentException("Start Date must be before End Date")
		End If

		sql = "SELECT DateMade as [Date], ResType as sType, DateDiff('d',DateMade,CheckIn) as [Booking Window] FROM ReservTbl " &
				"LEFT JOIN SiteTbl ON ReservTbl.ResType = SiteTbl.SiteType And ReservTbl.SiteNum = SiteTbl.SiteNum " &
				"WHERE (Status Is NULL Or Not status = 'Cancelled') and (GuestID >0 OR GuestID=-2) " &
				"AND DateMade >= #" & DateStart.Date & "# AND DateMade<=#" & DateEnd.Date & "# " &
				"ORDER BY ReservTbl.DateMade;"
		dtOps = db.GetTable(sql)

		Return dtOps

	End Function

	''' <summary>
	''' Averages Stay Length per (period, site type), then pivots to one column per type. Each
	''' date/type cell has at most one source row, so the Sum below just copies that average. A type
	''' with no stays in a period shows 0.
	''' </summary>
	Public Shared Function GetStayLengthByTime(ByVal GroupBY As GroupBy, ByVal dt As DataTable) As DataTable
		Dim dtResults = (From row In dt
						 Let dateValue = row.Field(Of Date)("date")
						 Group row By GroupKey = GetGroupKey(GroupBY, dateValue), sType = row.Field(Of String)("sType") Into Group
						 Select [Date] = GroupKey, sType, StayLength = Group.Average(Function(r) r.Field(Of Integer)("Stay Length")))

		Dim dt_Result As New DataTable
		dt_Result.Columns.Add("Date", GetType(Date))
		dt_Result.Columns.Add("sType", GetType(String))
		dt_Result.Columns.Add("Stay Length", GetType(Decimal))

		For Each c In dtResults
			dt_Result.Rows.Add(c.Date, c.sType, c.StayLength)
		Next

		Dim query = From row In dt_Result
					Select row.Field(Of String)("sType")
		Dim types = query.Distinct

		Dim dt_Results2 = New DataTable
		dt_Results2.Columns.Add("Date", GetType(Date))
		'add the sitetypes as columns
		For Each category In types
			dt_Results2.Columns.Add(category, GetType(Decimal))
		Next

		Dim query2 = From row In dt_Result
					 Select row.Field(Of Date)("date")
		Dim dates = query2.Distinct

		For Each [cDate] In dates
			Dim drNew = dt_Results2.NewRow
			'add date as first column
			drNew.Item("Date") = [cDate]

			For Each category In types
				If category IsNot Nothing Then
					Dim total = (From row In dt_Result Where row.Field(Of Date)("date") = [cDate] AndAlso row.Field(Of String)("stype") = category Select row.Field(Of Decimal)("Stay Length")).Sum
					drNew.Item(category) = total
				Else
					' ignore
				End If
			Next
			dt_Results2.Rows.Add(drNew)
		Next
		Try
			Return dt_Results2
		Catch ex As Exception
			Return New DataTable
		Finally
		End Try
	End Function

	''' <summary>
	''' Same averaging and pivot as GetStayLengthByTime, applied to the Booking Window column from
	''' GetBookingWindowData.
	''' </summary>
	Public Shared Function GetBookingWindowByTime(ByVal GroupBY As GroupBy, ByVal dt As DataTable) As DataTable
		Dim dtResults = (From row In dt
						 Let dateValue = row.Field(Of Date)("date")
						 Group row By GroupKey = GetGroupKey(GroupBY, dateValue), sType = row.Field(Of String)("sType") Into Group
						 Select [Date] = GroupKey, sType, BookingWindow = Group.Average(Function(r) r.Field(Of Integer)("Booking Window")))

		Dim dt_Result As New DataTable
		dt_Result.Columns.Add("Date", GetType(Date))
		dt_Result.Columns.Add("sType", GetType(String))
		dt_Result.Columns.Add("Booking Window", GetType(Decimal))

		For Each c In dtResults
			dt_Result.Rows.Add(c.Date, c.sType, c.BookingWindow)
		Next

		Dim query = From row In dt_Result
					Select row.Field(Of String)("sType")
		Dim types = query.Distinct

		Dim dt_Results2 = New DataTable
		dt_Results2.Columns.Add("Date", GetType(Date))
		'add the sitetypes as columns
		For Each category In types
			dt_Results2.Columns.Add(category, GetType(Decimal))
		Next

		Dim query2 = From row In dt_Result
					 Select row.Field(Of Date)("date")
		Dim dates = query2.Distinct

		For Each [cDate] In dates
			Dim drNew = dt_Results2.NewRow
			'add date as first column
			drNew.Item("Date") = [cDate]

			For Each category In types
				If category IsNot Nothing Then
					Dim total = (From row In dt_Result Where row.Field(Of Date)("date") = [cDate] AndAlso row.Field(Of String)("stype") = category Select row.Field(Of Decimal)("Booking Window")).Sum
					drNew.Item(category) = total
				Else
					' ignore
				End If
			Next
			dt_Results2.Rows.Add(drNew)
		Next

		Try
			Return dt_Results2
		Catch ex As Exception
			Return New DataTable
		Finally
		End Try
	End Function

	Public Shared Function GetRevPOSData(ByVal DateStart As Date, ByVal DateEnd As Date) As DataTable
		Dim db As New WebRes.DB.Database.DataAccess
		Dim sql As String = ""
		Dim dtResults As New DataTable
		Dim dtTemp As New DataTable
		Dim [cDate] As Date

		If DateStart > DateEnd Then
			Throw New ArgumentException("Start Date must be before End Date")
		End If

		' Rebuilds DateTable over the range, as GetOccupancyData does, so each reservation can be
		' joined once for every night it occupies.
		db.BeginTransaction()
		sql = "Delete From DateTable"
		db.ExecuteNonQuery(sql)
		sql = "Insert Into DateTable ([Date]) Values (#" & DateStart.Date & "#)"
		db.ExecuteNonQuery(sql)
		[cDate] = DateStart.Date.AddDays(1)
		Do Until [cDate] > DateEnd.Date
			sql = "Insert Into DateTable ([Date]) Values (#" & [cDate] & "#)"
			db.ExecuteNonQuery(sql)
			[cDate] = [cDate].AddDays(1)
		Loop
		db.CommitTransaction()

		' The INNER JOIN keeps only dates with an occupying reservation; check-out night is
		' excluded. Payments are summed per reservation and spread evenly over its nights. For
		' example, 300 paid for a 3-night stay gives RevPerDay 100 on each of those three dates. A
		' reservation with no CreditsTbl rows gets null payments and a null RevPerDay.
		sql = "SELECT DateTable.Date AS [Date], ReservTbl.Resnum, ReservTbl.SiteNum, SiteTbl.SiteType as sType, UnitType AS SubType, ReservTbl.CheckIn AS CheckInDate, ReservTbl.CheckOut AS CheckOutDate, SUM(CreditsTbl.AmountApplied) AS TotalPayments, " &
				"DateDiff('d', ReservTbl.CheckIn, ReservTbl.CheckOut) AS StayLength, SUM(CreditsTbl.AmountApplied) / DateDiff('d', ReservTbl.CheckIn, ReservTbl.CheckOut) AS RevPerDay " &
				"FROM ((DateTable INNER JOIN ReservTbl ON DateTable.Date >= ReservTbl.CheckIn AND DateTable.Date < ReservTbl.CheckOut) LEFT JOIN  SiteTbl ON ReservTbl.Sitenum = SiteTbl.SiteNum And ReservTbl.ResType = SiteTbl.SiteType) " &
				"LEFT JOIN CreditsTbl ON ReservTbl.Resnum = CreditsTbl.Resnum " &
				"GROUP BY DateTable.Date, ReservTbl.Resnum, ReservTbl.SiteNum, SiteTbl.SiteType,  SiteTbl.UnitType, ReservTbl.CheckIn, ReservTbl.CheckOut ORDER BY DateTable.Date, ReservTbl.Resnum;"
		dtResults = db.GetTable(sql)

		Return dtResults

	End Function

	''' <summary>
	''' Averages RevPerDay per (period, site type) and ignores null values; a group with no non-null
	''' value reports 0. For example, one day with type X values of 100, 50 and null gives 75. The
	''' result is then pivoted like the other …ByTime methods.
	''' </summary>
	Public Shared Function GetRevPOSByTime(ByVal GroupBY As GroupBy, ByVal dt As DataTable) As DataTable
		Dim dtResults = (From row In dt
						 Let dateValue = row.Field(Of Date)("date")
						 Group row By GroupKey = GetGroupKey(GroupBY, dateValue), sType = row.Field(Of String)("sType") Into Group
						 Select [Date] = GroupKey, sType, RevPerDay = If((Group.Any(Function(r) Not IsDBNull(r.Item("RevPerDay")))) = False, 0, Group.Where(Function(r) Not IsDBNull(r.Item("RevPerDay"))).Average(Function(r) r.Field(Of Double)("RevPerDay"))))

		Dim dt_Result As New DataTable
		dt_Result.Columns.Add("Date", GetType(Date))
		dt_Result.Columns.Add("sType", GetType(String))
		dt_Result.Columns.Add("RevPerDay", GetType(Decimal))

		For Each c In dtResults
			dt_Result.Rows.Add(c.Date, c.sType, c.RevPerDay)
		Next

		Dim query = From row In dt_Result
					Select row.Field(Of String)("sType")
		Dim types = query.Distinct

		Dim dt_Results2 = New DataTable
		dt_Results2.Columns.Add("Date", GetType(Date))
		'add the sitetypes as columns
		For Each category In types
			dt_Results2.Columns.Add(category, GetType(Decimal))
		Next

		Dim query2 = From row In dt_Result
					 Select row.Field(Of Date)("date")
		Dim dates = query2.Distinct

		For Each [cDate] In dates
			Dim drNew = dt_Results2.NewRow
			'add date as first column
			drNew.Item("Date") = [cDate]

			'for each category, calculate the total dollars for that category on that day
			For Each category In types
				If category IsNot Nothing Then
					' Each date/type cell has at most one row, so this Sum returns the per-type
					' average computed above, or 0 where the type had no rows for that date.
					Dim total = (From row In dt_Result Where row.Field(Of Date)("date") = [cDate] AndAlso row.Field(Of String)("stype") = category Select row.Field(Of Decimal)("RevPerDay")).Sum
					drNew.Item(category) = total
				Else
					' ignore
				End If
			Next
			dt_Results2.Rows.Add(drNew)
		Next

		Try
			Return dt_Results2
		Catch ex As Exception
			Return New DataTable
		Finally
		End Try
	End Function

End Class
