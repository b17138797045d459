' Records one web reservation charge event and turns it into database parameters. The constructor
' taking a reservation copies its order and reservation numbers. It marks test reservations as
' Test with no charge and all others as NewOnline with the given fee. The charge setter checks the
' current type, so ResType must be assigned before WebResCharge.
Imports WebRes.Util

Public Class WebResLog

    Property ID As Integer
    Property DateTime As Date
    Property WONum As Integer
    Property ResNum As Integer


    Private _WebResCharge As Single = 0
    Property WebResCharge As Single
        Get
            Return _WebResCharge
        End Get
        Set(value As Single)
            ' Test and exchange types never carry a charge, so any value assigned here is replaced
            ' by zero.
            If _ResType = Globals.ENUMS.ResType.Test Or _ResType = Globals.ENUMS.ResType.ExchangeRes Or _ResType = Globals.ENUMS.ResType.ExchangeWO Then
                _WebResCharge = 0
            Else
                _WebResCharge = value
            End If
        End Set
    End Property
    Property ResType As Globals.ENUMS.ResType

    Public Sub New()
        ID = -1
        DateTime = Now()
    End Sub

    Public Sub New(reservation As WebReservation, webResFee As Single)
        ID = -1
        DateTime = Now()
        WONum = reservation.WebReservationNumber
        ResNum = reservation.ReservationNumber
        If reservation.TestMode = True Then
            ResType = Globals.ENUMS.ResType.Test
            ' The backing field is written directly, so the setter's type check is skipped.
            _WebResCharge = 0
        Else
            ResType = Globals.ENUMS.ResType.NewOnline
            _WebResCharge = webResFee
        End If
    End Sub

    Public ReadOnly Property DBParams As DBParamList
        Get
            Dim params As New DBParamList
            params.Add(New ColumnNameValuePair("DateTime", DateTime.ToString))
            params.Add(New ColumnNameValuePair("WONum", WONum))
            params.Add(New ColumnNameValuePair("ResNum", ResNum))
            params.Add(New ColumnNameValuePair("WebResCharge", WebResCharge))
            params.Add(New ColumnNameValuePair("ResType", Globals.Tools.ResTypeToString(ResType)))

            ' An ID of -1 marks an unsaved entry, so the ID column is sent only once a real ID
            ' exists.
            If ID <> -1 Then params.Add(New ColumnNameValuePair("ID", ID))
            Return params
        End Get
    End Property
End Class
