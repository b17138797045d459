''' <summary>
''' Declares private fields for one charge line but exposes none of them. The fields cover date,
''' space name, date range and span, rate, adult and child counts and costs, and subtotal.
''' </summary>
Public Class ReservationCharges
    Private _ID As Integer
    Private _ChargeDate As Date
    Private _ReservationNumber As Integer
    Private _RentalSpaceName As String
    Private _DateRange As String
    Private _DateRangeSpan As Integer
    Private _Rate As Decimal
    Private _RateCode As String
    Private _Adults As Integer
    Private _AdultCost As Decimal
    Private _Children As Integer
    Private _ChildCost As Decimal
    Private _SubTotal As Decimal
    Public Sub New()

    End Sub
End Class
