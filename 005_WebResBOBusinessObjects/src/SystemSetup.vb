''' <summary>
''' Holds a flat set of system setup values, from site and rate options to contact details, message
''' texts and list settings, so that other code can read and write them in one object. Apart from
''' FullAddress and CleanKey, each member is an auto-implemented property with no validation, so any
''' value assigned is kept exactly as given. FullAddress builds its text from Address, City, State
''' and Zip each time it is read. CleanKey decodes SoftwareKey each time it is read, so SoftwareKey
''' must hold valid Base64 text before CleanKey is used. No other member depends on another, so
''' properties can be set in any order.
''' </summary>
Public Class SystemSetup
#Region "Properties"
    Public Property Title As String
    Public Property DBType As String
    Public Property AdmPassword As String
    Public Property Mgr1Password As String
    Public Property Mgr2Password As String
    ''' <summary>
    ''' Integer settings such as this one have no range check here, so any Integer is stored and the
    ''' meaning of each value is left to the code that reads it.
    ''' </summary>
    Public Property SysAdmSetup As Integer
    Public Property SiteUnitSetup As Integer
    Public Property ReservPaymentDelete As Integer
    Public Property FinancialRptsGraphs As Integer
    Public Property VoidResPayment As Integer
    Public Property GridMoves As Integer
    Public Property ViewCCNum As Integer
    Public Property NoPasswords As Integer
    Public Property BackupFreq As Integer
    Public Property BackupDay As Integer
    Public Property BackupTime As Integer
    Public Property BackupPath As String
    Public Property ArchiveYears As Integer
    Public Property AllowPets As Integer
    Public Property EnableMonthlyBilling As Integer
    Public Property WeeklyRates As Integer
    Public Property SeasonalRates As Integer
    Public Property AnnualRates As Integer
    Public Property EmployeeTracking As Integer
    Public Property RateCodes As Integer
    Public Property SiteNumOnLetter As Integer
    Public Property PromptForTrans As Integer
    Public Property SiteAssignment As Integer
    Public Property CheckOutOption As Integer
    Public Property CheckOutTime As String
    Public Property DefCurrency As Integer
    Public Property Currency1 As Integer
    Public Property Currency2 As Integer
    Public Property Currency3 As Integer
    Public Property Currency1Rate As Single
    Public Property Currency2Rate As Single
    Public Property Currency3Rate As Single
    Public Property DefaultTransaction As Integer
    Public Property DepositSetup As Integer
    Public Property DepositOtherAmount As Single
    Public Property MonthlyXPerson As Integer
    Public Property MainMessage As String
    Public Property CancelText As String
    Public Property DepositText As String
    Public Property ConfirmText As String
    Public Property ThankYouText As String
    Public Property DisclaimerText As String
    Public Property CGName As String
    Public Property SubTitle As String
    Public Property Owners As String
    Public Property Address As String
    Public Property City As String
    Public Property State As String
    Public Property Zip As String
    Public Property Phone As String
    Public Property Tax1 As String
    Public Property Tax2 As String
    Public Property Tax3 As String
    Public Property NoTaxMonthly As Integer
    Public Property Discounts As String
    Public Property AdditionalCharges As String
    Public Property AccomodationTypes As String
    ''' <summary>
    ''' The empty parentheses after the name are a parameter list, not an array marker, so the type
    ''' is a one-dimensional String array and not an array of arrays.
    ''' </summary>
    Public Property Locations() As String()
    Public Property HowFoundOut() As String()
    Public Property UnitType As String
    Public Property GuestCategories() As String()
    Public Property GLCategories As String
    Public Property EmployeeNames As String
    Public Property MonthlyDateOpt As Integer
    Public Property MonthlyBillDate As String
    Public Property PaymentDateOpt As Integer
    Public Property DaysAfter As Integer
    Public Property MonthDay As Integer
    Public Property MonthlyBillMethod As Integer
    Public Property ExtraDays As Integer
    Public Property ProRate As Integer
    Public Property CableRate As Single
    Public Property MeterBaseRate As Single
    Public Property KWRate As Single
    Public Property RollOver As Integer
    Public Property AutoChargeDeposit As Integer
    Public Property DepositDefAmount As Single
    Public Property PhoneMonthly As Single
    Public Property PhoneLD As Single
    Public Property CableTax() As String()
    Public Property ElectricTax() As String()
    Public Property PhoneBasicTax() As String()
    Public Property PhoneLDTax() As String()
    Public Property Email As String
    Public Property BackupNotifyEmail As String
    Public Property Website As String
    Public Property SiteUnitTypes() As String()
    Public Property SiteTypes() As String()
    ''' <summary>
    ''' Here the parentheses after the name are again an empty parameter list, so this property
    ''' holds a single AmenityList rather than an array of them.
    ''' </summary>
    Public Property SiteAmenities() As AmenityList
    Public Property CabinTypes() As String()
    Public Property CabinAmenities() As String()
    Public Property BoatTypes() As String()
    Public Property BoatAmenities() As String()
    Public Property RoomTypes() As String()
    Public Property RoomAmenities() As String()
    Public Property StorageTypes() As String()
    Public Property MeterBilling As Boolean
    Public Property SeventhFree As Boolean
    Public Property SixthFree As Boolean
    Public Property MainImage As String
    Public Property MainFont As String
    Public Property MainColor As Integer
    Public Property HolidayMinStay As Boolean
    Public Property HolidayMinStayLength As Integer
    Public Property WeekendDays As String
    Public Property CreditCardsAccept() As String()
    Public Property EODReports() As String()
    Public Property SystemData As String
    Public Property NetworkData As String
    Public Property ReceiptOptions As Integer
    Public Property ReceiptNumCopies As Integer
    Public Property CreditCardSave As Integer
    Public Property SiteSortOrder As Integer
    Public Property WebEnabled As Integer
    Public Property EnableXCharge As Integer
    Public Property CCReadDelay As Integer
    Public Property TransFolder As String
    Public Property AVSCheck As Integer
    Public Property CVVCheck As Integer
    Public Property ReservWebHeld As Integer
    Public Property QBFilePath As String
    Public Property RentTax As String
    Public Property POSEnabled As Integer
    Public Property ShowRSNum As Integer
    Public Property MonthlyMemo As String
    Public Property ConfirmEmailBodyText As String
    Public Property SplitPay As Integer
    Public Property WeeklyProRate As Integer
    Public Property StatementEmailBody As String
    Public Property CustID As Integer
    Public Property WebGroupConfirmText As String
    Public Property RTWebResEnabled As Integer
    Public Property RTWebResAmountMethod As Integer
    Public Property DefaultDepositDays As Integer
    Public Property RTWebResAmount As Single
    Public Property ResGridUploadEnabled As Integer
    Public Property ResGridUploadFreq As Integer
    Public Property TaxDefDeposit As Boolean
    Public Property ContactFirstName As String
    Public Property ContactLastName As String
    Public Property ContactEmail As String
    Public Property LicensePath As String
    Public Property BookingFeeCharge As String
    Public Property BookingURL As String
    Public Property VehicleCharge As String
    Public Property VehicleMinCount As Integer
    ''' <summary>
    ''' Being Date?, these two can hold Nothing, which lets a caller tell an unset date apart from
    ''' any real date value.
    ''' </summary>
    Public Property PPRLastCounted As Date?
    Public Property PPRStartDate As Date?
    Public Property WeeklyAmps As Integer
    ''' <summary>
    ''' 1 limits site searches to sites with the requested amps.
    ''' </summary>
    Public Property UseAmpFilter As Integer
    Public Property DynamicPricing As Boolean
#End Region

#Region "Modif_2_0_4"
    ''' <summary>
    ''' Example: Address "12 Main St", City "Springfield", State "OH" and Zip "44101" give "12 Main
    ''' St, Springfield, OH 44101".
    ''' </summary>
    Public ReadOnly Property FullAddress As String
        Get
            Dim sRet As String = ""
            ' Each part is added only when it is neither Nothing nor empty, so a missing part adds
            ' neither its text nor its separator.
            If Not String.IsNullOrEmpty(Address) Then sRet &= Address & ", "
            If Not String.IsNullOrEmpty(City) Then sRet &= City & ", "
            If Not String.IsNullOrEmpty(State) Then sRet &= State & " "
            If Not String.IsNullOrEmpty(Zip) Then sRet &= Zip
            ' TrimEnd here removes only comma characters at the very end of the text and leaves
            ' spaces in place.
            Return sRet.TrimEnd(","c)
        End Get
    End Property
#End Region
#Region "Modif_2_0_5"
    Public Property SoftwareKey As String
    ''' <summary>
    ''' The key is decoded again on every read and not cached, so a change to SoftwareKey shows up
    ''' on the next read.
    ''' </summary>
    Public ReadOnly Property CleanKey As String
        Get
            ' Convert.FromBase64String throws ArgumentNullException when SoftwareKey is Nothing
            ' and FormatException when it is not valid Base64, and either exception passes up to
            ' the caller.
            Dim bytEncoded() As Byte = Convert.FromBase64String(SoftwareKey)
            ' Encoding.UTF8 replaces byte sequences that are not valid UTF-8 with the replacement
            ' character instead of throwing, so only the Base64 step can fail.
            Return System.Text.Encoding.UTF8.GetString(bytEncoded)
        End Get
    End Property
#End Region
#Region "Modif 011"
    Public Property ExtraTentCharge As String
#End Region

#Region "42254"
    ''' <summary>
    ''' The initializer sets the same 0 that an Integer gets by default, and it runs when each new
    ''' instance is constructed.
    ''' </summary>
    Public Property DatabaseVersion As Integer = 0
#End Region
#Region "1.4.1"
    ''' <summary>
    ''' Like DatabaseVersion, this starts at 0 on each new instance until a caller assigns another
    ''' value.
    ''' </summary>
    Public Property DetailsPopUp As Integer = 0
#End Region
End Class
