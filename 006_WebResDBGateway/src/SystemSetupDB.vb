' Loads the site's configuration into one SystemSetup object from a single row that combines
' SystemTbl, SystemTbl2 and WebResSetup. GetItem runs the query and hands the reader to the fill
' method, which copies columns into properties. Along the way it turns some values into Booleans
' and splits pipe-delimited lists into arrays. The schema version column is read before the fields
' that exist only in later versions, and those fields are read or given fallbacks according to it.
' Each call makes its own DataAccess, so nothing is shared between calls.
Imports System.Data.Common
Imports WebRes.DB.Database
Imports WebRes.BO.BusinessObjects
''' <summary>
''' Database access for the system setup.
''' </summary>
Public Class SystemSetupDB
    Inherits BaseDB

    ''' <summary>
    ''' Returns Nothing when the query yields no row; otherwise it returns the mapped object for
    ''' that row. A new DataAccess is created here on each call rather than kept in a shared field
    ''' as in the other classes.
    ''' </summary>
    Public Shared Function GetItem() As SystemSetup
        Dim _db As DataAccess
        Dim systemSetup As SystemSetup = Nothing

        _db = New DataAccess()
        ' The three tables are listed with no join condition, so every combination of their rows
        ' is produced. Ordering by RTWebResEnabled descending and taking Top 1 picks a combination
        ' with the highest value, for example a row holding 1 over one holding 0.
        Using dr As DbDataReader = _db.GetReader("SELECT Top 1 * FROM  SystemTbl a, SystemTbl2 b, WebResSetup c Order By RTWebResEnabled Desc")
            ' HasRows only guards the loop; with Top 1 the loop body runs at most once.
            If dr.HasRows Then
                While dr.Read
                    systemSetup = FillSystemSetupObject(dr)
                End While
            End If
        End Using

        Return systemSetup
    End Function

    ''' <summary>
    ''' Column names mostly match the property names. Where they differ, such as CWTitle for Title,
    ''' VehicleMinQty for VehicleMinCount, SWKey for SoftwareKey or DBMajorVer for DatabaseVersion,
    ''' the column name used here is what the query must return.
    ''' </summary>
    Private Shared Function FillSystemSetupObject(ByVal DataRecord As IDataRecord) As SystemSetup
        Dim item As New SystemSetup

        item.Title = GetDbString(DataRecord, "CWTitle")
        item.DBType = GetDbString(DataRecord, "DBType")
        item.AdmPassword = GetDbString(DataRecord, "AdmPassword")
        item.Mgr1Password = GetDbString(DataRecord, "Mgr1Password")
        item.Mgr2Password = GetDbString(DataRecord, "Mgr2Password")
        ' Settings like this one keep the integer the column holds. Only DynamicPricing and the
        ' columns read through GetDbBoolean end up as Boolean values.
        item.SysAdmSetup = GetDbInt(DataRecord, "SysAdmSetup")
        item.SiteUnitSetup = GetDbInt(DataRecord, "SiteUnitSetup")
        item.ReservPaymentDelete = GetDbInt(DataRecord, "ReservPaymentDelete")
        item.FinancialRptsGraphs = GetDbInt(DataRecord, "FinancialRptsGraphs")
        item.VoidResPayment = GetDbInt(DataRecord, "VoidResPayment")
        item.GridMoves = GetDbInt(DataRecord, "GridMoves")
        item.NoPasswords = GetDbInt(DataRecord, "NoPasswords")
        item.BackupFreq = GetDbInt(DataRecord, "BackupFreq")
        item.BackupDay = GetDbInt(DataRecord, "BackupDay")
        item.BackupTime = GetDbInt(DataRecord, "BackupTime")
        item.BackupPath = GetDbString(DataRecord, "BackupPath")
        item.ArchiveYears = GetDbInt(DataRecord, "ArchiveYears")
        item.AllowPets = GetDbInt(DataRecord, "AllowPets")
        ' Any nonzero value, such as -1 or 2, sets DynamicPricing to True; only 0 gives False.
        Dim i As Integer = GetDbInt(DataRecord, "DynamicPricing")
        If i = 0 Then
            item.DynamicPricing = False
        Else
            item.DynamicPricing = True
        End If
        item.EnableMonthlyBilling = GetDbInt(DataRecord, "EnableMonthlyBilling")
        item.WeeklyRates = GetDbInt(DataRecord, "WeeklyRates")
        item.SeasonalRates = GetDbInt(DataRecord, "SeasonalRates")
        item.AnnualRates = GetDbInt(DataRecord, "AnnualRates")
        item.EmployeeTracking = GetDbInt(DataRecord, "EmployeeTracking")
        item.RateCodes = GetDbInt(DataRecord, "RateCodes")
        item.SiteNumOnLetter = GetDbInt(DataRecord, "SiteNumOnLetter")
        item.PromptForTrans = GetDbInt(DataRecord, "PromptForTrans")
        item.SiteAssignment = GetDbInt(DataRecord, "SiteAssignment")
        item.CheckOutOption = GetDbInt(DataRecord, "CheckOutOption")
        ' CheckOutTime is read as text, not as a date, so its format is whatever the column
        ' stores.
        item.CheckOutTime = GetDbString(DataRecord, "CheckOutTime")
        item.DefCurrency = GetDbInt(DataRecord, "DefCurrency")
        item.Currency1 = GetDbInt(DataRecord, "Currency1")
        item.Currency2 = GetDbInt(DataRecord, "Currency2")
        item.Currency3 = GetDbInt(DataRecord, "Currency3")
        ' Exchange rates here and the money amounts further down are read as Single.
        item.Currency1Rate = GetDbSingle(DataRecord, "Currency1Rate")
        item.Currency2Rate = GetDbSingle(DataRecord, "Currency2Rate")
        item.Currency3Rate = GetDbSingle(DataRecord, "Currency3Rate")
        item.DefaultTransaction = GetDbInt(DataRecord, "DefaultTransaction")
        item.DepositSetup = GetDbInt(DataRecord, "DepositSetup")
        item.DepositOtherAmount = GetDbSingle(DataRecord, "DepositOtherAmount")
        item.MonthlyXPerson = GetDbInt(DataRecord, "MonthlyXPerson")
        item.MainMessage = GetDbString(DataRecord, "MainMessage")
        item.CancelText = GetDbString(DataRecord, "CancelText")
        item.DepositText = GetDbString(DataRecord, "DepositText")
        item.ConfirmText = GetDbString(DataRecord, "ConfirmText")
        item.ThankYouText = GetDbString(DataRecord, "ThankYouText")
        item.DisclaimerText = GetDbString(DataRecord, "DisclaimerText")
        item.CGName = GetDbString(DataRecord, "CGName")
        item.SubTitle = GetDbString(DataRecord, "SubTitle")
        item.Owners = GetDbString(DataRecord, "Owners")
        item.Address = GetDbString(DataRecord, "Address")
        item.City = GetDbString(DataRecord, "City")
        item.State = GetDbString(DataRecord, "State")
        item.Zip = GetDbString(DataRecord, "Zip")
        item.Phone = GetDbString(DataRecord, "Phone")
        item.Tax1 = GetDbString(DataRecord, "Tax1")
        item.Tax2 = GetDbString(DataRecord, "Tax2")
        item.Tax3 = GetDbString(DataRecord, "Tax3")
        item.NoTaxMonthly = GetDbInt(DataRecord, "NoTaxMonthly")
        ' This read names the column with the prefix a, the alias the query gives SystemTbl, while
        ' the other reads use bare column names.
        item.Discounts = GetDbString(DataRecord, "a.Discounts")
        item.AdditionalCharges = GetDbString(DataRecord, "AdditionalCharges")
        item.AccomodationTypes = GetDbString(DataRecord, "AccomodationTypes")
        ' Pipe-delimited text becomes an array: A|B|C gives three elements, and an empty value
        ' gives one empty element rather than an empty array.
        item.Locations = Split(GetDbString(DataRecord, "Locations"), "|")
        item.HowFoundOut = Split(GetDbString(DataRecord, "HowFoundOut"), "|")
        item.UnitType = GetDbString(DataRecord, "UnitType")
        item.GuestCategories = Split(GetDbString(DataRecord, "GuestCategories"), "|")
        item.GLCategories = GetDbString(DataRecord, "GLCategories")
        item.EmployeeNames = GetDbString(DataRecord, "EmployeeNames")
        item.MonthlyDateOpt = GetDbInt(DataRecord, "MonthlyDateOpt")
        item.MonthlyBillDate = GetDbString(DataRecord, "MonthlyBillDate")
        item.PaymentDateOpt = GetDbInt(DataRecord, "PaymentDateOpt")
        item.DaysAfter = GetDbInt(DataRecord, "DaysAfter")
        item.MonthDay = GetDbInt(DataRecord, "MonthDay")
        item.MonthlyBillMethod = GetDbInt(DataRecord, "MonthlyBillMethod")
        item.ExtraDays = GetDbInt(DataRecord, "ExtraDays")
        item.ProRate = GetDbInt(DataRecord, "ProRate")
        item.CableRate = GetDbSingle(DataRecord, "CableRate")
        item.MeterBaseRate = GetDbSingle(DataRecord, "MeterBaseRate")
        item.KWRate = GetDbSingle(DataRecord, "KWRate")
        item.RollOver = GetDbInt(DataRecord, "RollOver")
        item.AutoChargeDeposit = GetDbInt(DataRecord, "AutoChargeDeposit")
        item.DepositDefAmount = GetDbSingle(DataRecord, "DepositDefAmount")  'Currency
        item.PhoneMonthly = GetDbSingle(DataRecord, "PhoneMonthly")  'Currency
        item.PhoneLD = GetDbSingle(DataRecord, "PhoneLD")  'Currency
        ' The four utility tax settings are split on pipes the same way into four separate arrays.
        item.CableTax = Split(GetDbString(DataRecord, "CableTax"), "|")
        item.ElectricTax = Split(GetDbString(DataRecord, "ElectricTax"), "|")
        item.PhoneBasicTax = Split(GetDbString(DataRecord, "PhoneBasicTax"), "|")
        item.PhoneLDTax = Split(GetDbString(DataRecord, "PhoneLDTax"), "|")
        item.Email = GetDbString(DataRecord, "Email")
        item.Website = GetDbString(DataRecord, "Website")
        item.MeterBilling = GetDbBoolean(DataRecord, "MeterBilling") 'Boolean
        item.SeventhFree = GetDbBoolean(DataRecord, "SeventhFree") 'Boolean
        item.SixthFree = GetDbBoolean(DataRecord, "SixthFree") 'Boolean
        item.MainImage = GetDbString(DataRecord, "MainImage")
        item.MainFont = GetDbString(DataRecord, "MainFont")
        item.MainColor = GetDbInt(DataRecord, "MainColor")
        item.HolidayMinStay = GetDbBoolean(DataRecord, "HolidayMinStay") 'Boolean
        item.HolidayMinStayLength = GetDbInt(DataRecord, "HolidayMinStayLength")
        item.WeekendDays = GetDbString(DataRecord, "WeekendDays")
        ' Accepted card types and end-of-day report names are split on pipes like the lists above.
        item.CreditCardsAccept = Split(GetDbString(DataRecord, "CreditCardsAccept"), "|")
        item.EODReports = Split(GetDbString(DataRecord, "EODReports"), "|")
        item.SystemData = GetDbString(DataRecord, "SystemData")
        item.NetworkData = GetDbString(DataRecord, "NetworkData")
        item.ReceiptOptions = GetDbInt(DataRecord, "ReceiptOptions")
        item.ReceiptNumCopies = GetDbInt(DataRecord, "ReceiptNumCopies")
        item.CreditCardSave = GetDbInt(DataRecord, "CreditCardSave")
        item.SiteSortOrder = GetDbInt(DataRecord, "SiteSortOrder")
        item.WebEnabled = GetDbInt(DataRecord, "WebEnabled")
        item.EnableXCharge = GetDbInt(DataRecord, "EnableXCharge")
        item.CCReadDelay = GetDbInt(DataRecord, "CCReadDelay")
        item.TransFolder = GetDbString(DataRecord, "TransFolder")
        item.AVSCheck = GetDbInt(DataRecord, "AVSCheck")
        item.CVVCheck = GetDbInt(DataRecord, "CVVCheck")
        item.ReservWebHeld = GetDbInt(DataRecord, "ReservWebHeld")
        item.QBFilePath = GetDbString(DataRecord, "QBFilePath")
        item.RentTax = GetDbString(DataRecord, "RentTax")
        item.POSEnabled = GetDbInt(DataRecord, "POSEnabled")
        item.ShowRSNum = GetDbInt(DataRecord, "ShowRSNum")
        item.MonthlyMemo = GetDbString(DataRecord, "MonthlyMemo")
        item.ConfirmEmailBodyText = GetDbString(DataRecord, "ConfirmEmailBodyText")
        item.SplitPay = GetDbInt(DataRecord, "SplitPay")
        item.WeeklyProRate = GetDbInt(DataRecord, "WeeklyProRate")
        item.StatementEmailBody = GetDbString(DataRecord, "StatementEmailBody")
        item.CustID = GetDbInt(DataRecord, "CustID")
        item.WebGroupConfirmText = GetDbString(DataRecord, "WebGroupConfirmText")
        item.RTWebResEnabled = GetDbInt(DataRecord, "RTWebResEnabled")
        item.RTWebResAmountMethod = GetDbInt(DataRecord, "RTWebResAmountMethod")
        ' The column is DefDepositDays, and unlike the other integer reads this one passes 1 as an
        ' extra argument to GetDbInt.
        item.DefaultDepositDays = GetDbInt(DataRecord, "DefDepositDays", 1)
        item.RTWebResAmount = GetDbSingle(DataRecord, "RTWebResAmount")
        item.ResGridUploadEnabled = GetDbInt(DataRecord, "ResGridUploadEnabled")
        item.ResGridUploadFreq = GetDbInt(DataRecord, "ResGridUploadFreq")
        item.TaxDefDeposit = GetDbBoolean(DataRecord, "TaxDefDeposit") 'Boolean
        item.ContactFirstName = GetDbString(DataRecord, "ContactFirstName")
        item.ContactLastName = GetDbString(DataRecord, "ContactLastName")
        item.ContactEmail = GetDbString(DataRecord, "ContactEmail")
        item.LicensePath = GetDbString(DataRecord, "LicensePath")
        item.BookingFeeCharge = GetDbString(DataRecord, "BookingFeeCharge")
        item.BookingURL = GetDbString(DataRecord, "BookingURL")
        item.VehicleCharge = GetDbString(DataRecord, "VehicleCharge")
        item.VehicleMinCount = GetDbInt(DataRecord, "VehicleMinQty")
        item.PPRLastCounted = GetDbDate(DataRecord, "PPRLastCounted")
        item.PPRStartDate = GetDbDate(DataRecord, "PPRStartDate")
        item.WeeklyAmps = GetDbInt(DataRecord, "WeeklyAmps")
        item.UseAmpFilter = GetDbInt(DataRecord, "UseAmpFilter")
        item.SoftwareKey = GetDbString(DataRecord, "SWKey")
        ' DatabaseVersion must be set before the checks below, which use it to decide whether
        ' newer columns are read.
        item.DatabaseVersion = GetDbInt(DataRecord, "DBMajorVer")
        item.ExtraTentCharge = GetDbString(DataRecord, "ExtraTentCharge")

        ' DetailsPopUp is read only from version 22 on; at version 21 the property keeps its
        ' initial value.
        If (item.DatabaseVersion >= 22) Then
            item.DetailsPopUp = GetDbInt(DataRecord, "DetailsPopUp")
        End If

        ' From version 41 on, a stored BackupNotifyEmail is used when present and an empty one
        ' falls back to Email. Version 41 with a blank column and version 40 both end up with the
        ' Email address.
        If (item.DatabaseVersion >= 41) Then
            item.BackupNotifyEmail = GetDbString(DataRecord, "BackupNotifyEmail")
            If (String.IsNullOrEmpty(item.BackupNotifyEmail)) Then
                item.BackupNotifyEmail = item.Email
            End If
        Else
            item.BackupNotifyEmail = item.Email
        End If

        Return item
    End Function


    ''' <summary>
    ''' Builds one Amenity per pipe-separated entry, with the same text as both Name and
    ''' Description. Pool|Spa gives two amenities, and an empty string gives one amenity with empty
    ''' text.
    ''' </summary>
    Private Shared Function GetAmenitiesFromList(ByVal amenities As String) As AmenityList
        Dim x As Integer
        Dim lists() As String
        Dim newObj As Amenity
        Dim newList As New AmenityList

        lists = Split(amenities, "|")
        ' GetUpperBound(0) is the last index, so the loop covers every split element, including
        ' empty ones between adjacent pipes.
        For x = 0 To lists.GetUpperBound(0)
            newObj = New Amenity
            newObj.Name = lists(x)
            newObj.Description = lists(x)
            newList.Add(newObj)
        Next
        Return newList
    End Function
End Class
