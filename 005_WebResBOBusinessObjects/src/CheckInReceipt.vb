''' <summary>
''' Records one check-in receipt: the reservation, the employee, the vehicle and camper, and the
''' money charged and tendered. DBParams turns these into a DBParamList for database calls.
''' ReceiptNum starts at -1, which marks it as not yet assigned, and it is added to the parameters
''' only once it holds another value. CheckInReceiptList is a plain list of these receipts.
''' </summary>
Public Class CheckInReceipt
  Public Property ReservationNumber As Integer
  Public Property [DateTime] As Date
  Public Property Employee As String = ""
  Public Property VehYearMake As String = ""
  Public Property VehicleColor As String = ""
  Public Property LicPlateNum As String = ""
  Public Property VehState As String = ""
  Public Property CamperType As String = ""
  Public Property CamperLength2 As String = ""
  ''' <summary>
  ''' All the money amounts are Single, so values such as 0.1 are not exact, and sums of them can
  ''' drift by small fractions.
  ''' </summary>
  Public Property Tax As Single
  Public Property Tendered As Single
  Public Property CurrencyType As String = ""
  Public Property XtraPerson As Single
  Public Property Discounts As Single
  Public Property Hookups As String = ""
  Public Property TotalPaid As Single
  Public Property Rate As Single
  Public Property DiscountName As String = ""
  Public Property AdditionalCharge As Single
  Public Property UtilityDeposit As Single
  Public Property UtilityCharges As Single
  ''' <summary>
  ''' The -1 default acts as the "no number yet" marker that DBParams checks.
  ''' </summary>
  Public Property ReceiptNum As Integer = -1
  Public Property Pets As Single

  Public ReadOnly Property DBParams() As DBParamList
    Get
      Dim params As DBParamList = New DBParamList
      ' ReservationNumber goes to the column "ResNum".
      params.Add(New ColumnNameValuePair("ResNum", Me.ReservationNumber))
      ' Only the date is sent as text, formatted by ToString with the current culture, so the
      ' stored string depends on the server's regional settings.
      params.Add(New ColumnNameValuePair("DateTime", Me.DateTime.ToString))
      params.Add(New ColumnNameValuePair("Employee", Me.Employee))
      params.Add(New ColumnNameValuePair("VehYearMake", Me.VehYearMake))
      params.Add(New ColumnNameValuePair("VehicleColor", Me.VehicleColor))
      params.Add(New ColumnNameValuePair("LicPlateNum", Me.LicPlateNum))
      params.Add(New ColumnNameValuePair("VehState", Me.VehState))
      params.Add(New ColumnNameValuePair("CamperType", Me.CamperType))
      params.Add(New ColumnNameValuePair("CamperLength2", Me.CamperLength2))
      params.Add(New ColumnNameValuePair("Tax", Me.Tax))
      params.Add(New ColumnNameValuePair("Tendered", Me.Tendered))
      params.Add(New ColumnNameValuePair("CurrencyType", Me.CurrencyType))
      params.Add(New ColumnNameValuePair("XtraPerson", Me.XtraPerson))
      params.Add(New ColumnNameValuePair("Discounts", Me.Discounts))
      params.Add(New ColumnNameValuePair("Hookups", Me.Hookups))
      params.Add(New ColumnNameValuePair("TotalPaid", Me.TotalPaid))
      params.Add(New ColumnNameValuePair("Rate", Me.Rate))
      params.Add(New ColumnNameValuePair("DiscountName", Me.DiscountName))
      params.Add(New ColumnNameValuePair("AdditionalCharge", Me.AdditionalCharge))
      params.Add(New ColumnNameValuePair("UtilityDeposit", Me.UtilityDeposit))
      params.Add(New ColumnNameValuePair("UtilityCharges", Me.UtilityCharges))
      params.Add(New ColumnNameValuePair("Pets", Me.Pets))
      ' A receipt whose number is still -1 yields 22 pairs, and a numbered one yields 23.
      If Me.ReceiptNum <> -1 Then params.Add(New ColumnNameValuePair("ReceiptNum", Me.ReceiptNum))
      Return params
    End Get
  End Property

End Class

Public Class CheckInReceiptList
  Inherits List(Of CheckInReceipt)

  Public Sub New()
  End Sub

End Class
