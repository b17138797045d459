' Data record for a rate code, holding base, adult, child, pet and length rates, three tax flags
' and a recurring charge date kept as text. DBParams maps it to column/value pairs for
' persistence, and RateCodeList collects instances.
Imports System.Collections.Generic
Imports WebRes.Util

Public Class RateCode
    Public Property ID As Integer
    Public Property Name As String
    Public Property Rate As Single
    Public Property TimeFrame As String
    Public Property ApplyTo As String
    Public Property Deleted As Boolean
    Public Property AdultRate As Single
    Public Property ChildRate As Single
    Public Property PetRate As Single
    Public Property Tax1 As Boolean
    Public Property Tax2 As Boolean
    Public Property Tax3 As Boolean
    Public Property LengthRate As Single
    Public Property RecurringChargeDate As String


    ''' <summary>
    ''' Built fresh on each read, in a fixed order. Several column names differ from the property
    ''' names: ID is sent as RCID, AdultRate as Adult, ChildRate as Child and PetRate as Pet.
    ''' </summary>
    Public ReadOnly Property DBParams As DBParamList
        Get
            Dim lParams As New DBParamList
            lParams.Add(New ColumnNameValuePair("RCID", ID))
            lParams.Add(New ColumnNameValuePair("Name", Name))
            lParams.Add(New ColumnNameValuePair("Rate", Rate))
            lParams.Add(New ColumnNameValuePair("TimeFrame", TimeFrame))
            lParams.Add(New ColumnNameValuePair("ApplyTo", ApplyTo))
            lParams.Add(New ColumnNameValuePair("Deleted", Deleted))
            lParams.Add(New ColumnNameValuePair("Adult", AdultRate))
            lParams.Add(New ColumnNameValuePair("Child", ChildRate))
            lParams.Add(New ColumnNameValuePair("Pet", PetRate))
            lParams.Add(New ColumnNameValuePair("Tax1", Tax1))
            lParams.Add(New ColumnNameValuePair("Tax2", Tax2))
            lParams.Add(New ColumnNameValuePair("Tax3", Tax3))
            lParams.Add(New ColumnNameValuePair("LengthRate", LengthRate))
            ' RecurringChargeDate is sent as its raw string, and nothing here parses it as a date.
            lParams.Add(New ColumnNameValuePair("RecurChargeDate", RecurringChargeDate))

            Return lParams
        End Get
    End Property

End Class

Public Class RateCodeList
    Inherits List(Of RateCode)
End Class
