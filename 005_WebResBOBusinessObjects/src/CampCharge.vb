''' <summary>
''' One row of CampChargesTbl: the rent for one stretch of a stay with its extra-person and pet
''' charges. Tax rows are kept as charges whose RateCode starts with "Tax".
''' </summary>
Public Class CampCharge
    Public Property ReservationNumber As Integer
    Public Property ChargeDate As Date
    Public Property RateCode As String = ""
    Public Property Rate As Single
    Public Property Subtotal As Single
    Public Property ExtraAdults As Integer
    Public Property ExtraAdultCharge As Single
    Public Property ExtraChildren As Integer
    Public Property ExtraChildCharge As Single
    Public Property Pets As Single
    Public Property DateRange As String = ""
    Public Property SiteNum As String = ""
    Public Property StayLength As Integer
    Public Property DisplayLineID As Integer

    Public ReadOnly Property DBParams As DBParamList
        Get
            Dim p As New DBParamList
            p.Add(New ColumnNameValuePair("ResNum", ReservationNumber))
            p.Add(New ColumnNameValuePair("ChargeDate", ChargeDate))
            p.Add(New ColumnNameValuePair("RateCode", RateCode))
            p.Add(New ColumnNameValuePair("Rate", Rate))
            p.Add(New ColumnNameValuePair("SubTotal", Subtotal))
            p.Add(New ColumnNameValuePair("ExtraAdults", ExtraAdults))
            p.Add(New ColumnNameValuePair("ExtraAdultCharge", ExtraAdultCharge))
            p.Add(New ColumnNameValuePair("ExtraChildren", ExtraChildren))
            p.Add(New ColumnNameValuePair("ExtraChildCharge", ExtraChildCharge))
            p.Add(New ColumnNameValuePair("Pets", Pets))
            p.Add(New ColumnNameValuePair("DateRange", DateRange))
            p.Add(New ColumnNameValuePair("SiteNum", SiteNum))
            p.Add(New ColumnNameValuePair("StayLength", StayLength))
            p.Add(New ColumnNameValuePair("DisplayLineID", DisplayLineID))
            Return p
        End Get
    End Property
End Class

''' <summary>
''' A reservation's camp charges. The totals round to cents the way DebitList does.
''' </summary>
Public Class CampChargeList
    Inherits List(Of CampCharge)

    ''' <summary>
    ''' Sum of every row's Subtotal, tax rows included.
    ''' </summary>
    Public ReadOnly Property Total As Single
        Get
            Dim t As Single = 0
            For Each c As CampCharge In Me
                t += c.Subtotal
            Next
            Return Format(t, "#0.00")
        End Get
    End Property

    ''' <summary>
    ''' Sum of the Subtotal of the tax rows (RateCode starting with "Tax").
    ''' </summary>
    Public ReadOnly Property TotalTaxes As Single
        Get
            Dim t As Single = 0
            For Each c As CampCharge In Me
                If c.RateCode.StartsWith("Tax") Then t += c.Subtotal
            Next
            Return Format(t, "#0.00")
        End Get
    End Property

    ''' <summary>
    ''' Sum of the extra adult and extra child charges.
    ''' </summary>
    Public ReadOnly Property TotalPeopleCharges As Single
        Get
            Dim t As Single = 0
            For Each c As CampCharge In Me
                t += c.ExtraAdultCharge + c.ExtraChildCharge
            Next
            Return Format(t, "#0.00")
        End Get
    End Property

    Public ReadOnly Property TotalPetCharges As Single
        Get
            Dim t As Single = 0
            For Each c As CampCharge In Me
                t += c.Pets
            Next
            Return Format(t, "#0.00")
        End Get
    End Property
End Class
